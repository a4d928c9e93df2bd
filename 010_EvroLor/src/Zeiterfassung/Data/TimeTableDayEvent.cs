using System;
using EvroLor.Utils.Data.BL;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data {
	/// <summary>
	/// Ein einzelner Termin (Abwesenheitstermin oder Feiertag) auf einem speziellen Tag
	/// </summary>
	[Serializable]
	[DataContract]
	public class TimeTableDayEvent {
		public TimeTableDayEvent() {
		}

		/// <summary>
		/// Ein kurzer beschreibender Name für diesen Termin
		/// </summary>
		[DataMember]
		public string Caption { get; set; }

		/// <summary>
		/// ob dies Arbeitszeit ist
		/// </summary>
		[DataMember]
		public bool IsWorkTime { get; set; } = false;

		/// <summary>
		/// Die Zeittype für diesen Termin
		/// </summary>
		[DataMember]
		public EventTimeTypes TimeType { get; set; }

		/// <summary>
		/// Die Klasse für diesen Termin
		/// </summary>
		[DataMember]
		public EventClass Class { get; set; }

		/// <summary>
		/// Die Soll Zeit für die Absenz, z.B. bei "halber Tag Urlaub"
		/// </summary>
		[DataMember]
		public TimeSpan? SollZeit { get; set; }

		/// <summary>
		/// Die Startzeit für diesen Termin, falls TimeType = EventTimeTypes.StartEnd
		/// </summary>
		[DataMember]
		public DateTimeOffset? StartTime { get; set; }

		/// <summary>
		/// Die Endzeit für diesen Termin, falls TimeType = EventTimeTypes.StartEnd
		/// </summary>
		[DataMember]
		public DateTimeOffset? EndTime { get; set; }

		/// <summary>
		/// Die Dauer für diesen Termin, falls TimeType = EventTimeTypes.LengthInTimeUnits
		/// </summary>
		[DataMember]
		public TimeSpan? FixedLength { get; set; }

		/// <summary>
		/// Die Schriftfarbe (RGB) für diesen Termin, "null" = Standardwert
		/// </summary>
		[DataMember]
		public int? ForeColor { get; set; }

		/// <summary>
		/// Die Hintergrundfarbe (RGB) für diesen Termin, "null" = Standardwert
		/// </summary>
		[DataMember]
		public int? BackColor { get; set; }

		/// <summary>
		/// Ein Kommentar
		/// </summary>
		[DataMember]
		public string Comment { get; set; }
	}
}
