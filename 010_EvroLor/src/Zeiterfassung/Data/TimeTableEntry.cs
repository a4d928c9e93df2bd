using System;
using System.Diagnostics;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Ein Zeitstempel mit bereits umgerechneter Zeitzone
	/// </summary>
	[Serializable]
	[DataContract]
	[KnownType(typeof(System.DateTimeOffset))]
	public class TimeTableEntry : IHyperlinkObject {
		/// <summary>
		/// Die DB-ID dieses Entries
		/// </summary>
		[DataMember]
		public long ID { get; set; }

		/// <summary>
		/// Die ID des Users der dieses Zeitbuchung vorgenommen hat
		/// </summary>
		[DataMember]
		public long UserID { get; set; }

		/// <summary>
		/// Welche Zeitbuchungsart wurde vorgenommen?
		/// </summary>
		[DataMember]
		public TimeTableType Type { get; set; }

		/// <summary>
		/// Wann wurde dieser Zeitstempel vorgenommen (sollte mit DBTimeStamp immer synchron sein)
		/// </summary>
		[DataMember]
		public DateTimeOffset TimeStamp { get; set; }

		/// <summary>
		/// Die ID der Zeitbuchungsart
		/// </summary>
		[DataMember]
		public long TimeTableTypeID { get; set; }

		/// <summary>
		/// Wann wurde dieser Zeitstempel vorgenommen (keine Datenbank Zeitzonen)
		/// </summary>
		[XmlIgnore]
		public DateTimeOffset DBTimeStamp {
			get {
				// Truncates to milliseconds and then shifts by a fraction of a millisecond, so
				// that equal timestamps sort by kind and by start or end.
				return TimeStamp.TruncateToMilliseconds().AddTicks(GetSortingDeltaInTicks());
			}
			set {
				// Runde auf Millisekunden
				var fixTs = value.RoundToMilliseconds();
				this.TimeStamp = fixTs;
			}
		}
		/// <summary>
		/// Liefert eine kleine Verschiebung in Ticks, damit gleichzeitige Zeitstempel je nach Art und Start/Ende sortiert werden
		/// </summary>
		private long GetSortingDeltaInTicks() {
			int factor;
			// A check-in start moves earlier by 2000 ticks and a check-in end moves later by 2000
			// ticks. For other types, a start moves later by 1000 ticks and an end moves earlier
			// by 1000 ticks. One millisecond is 10000 ticks.
			if (IsCheckInOut) {
				factor = (IsStart ? -1 : 1) * 5;
			} else {
				factor = (IsStart ? 1 : -1) * 10;
			}

			// The shift stays below one millisecond, so it never changes the truncated millisecond
			// value.
			return (TimeSpan.TicksPerMillisecond) / factor;

		}

		/// <summary>
		/// true, wenn dieser Eintrag einen Zeitstart darstellt
		/// </summary>
		[DataMember]
		public bool IsStart { get; set; }

		/// <summary>
		/// Das Projekt für die CheckIns/Outs
		/// </summary>
		[DataMember]
		public TimeTableProject Project { get; set; }

		/// <summary>
		/// ID des Prozesses für die CheckIns/Outs
		/// </summary>
		[DataMember]
		public int ProcessID { get; set; }

		/// <summary>
		/// true, wenn dieser Zeitstempel verarbeitet wurde - Zeitstempel können nicht manuell geändert werden!
		/// </summary>
		[DataMember]
		public bool IsProcessed { get; set; }

		/// <summary>
		/// true, wenn dieser Zeitstempel von einer anderen Zeiterfassungsinstanz repliziert/synchronisiert wurde
		/// </summary>
		[DataMember]
		public bool IsSynchronized { get; set; }

		/// <summary>
		/// true, wenn dieser Zeitstempel in auf irgendeine Weise gelöscht wurde
		/// </summary>
		[DataMember]
		public bool IsDeleted { get; set; }

		/// <summary>
		/// true, wenn dieser Zeitstempel gültig ist
		/// </summary>
		[DataMember]
		public bool IsValid { get; set; } = true;

		/// <summary>
		/// true, wenn dieser Eintrag an einer Genehmigung hat - Zeitstempel können nicht geändert werden, solange alle Actions nicht in einem Final State sind
		/// </summary>
		[DataMember]
		public bool IsPending { get; set; }

		/// <summary>
		/// Ob für diesen Zeitstempel die maximale Arbeitszeit überschritten wurde
		/// </summary>
		public bool? IsMehrMaxArtbeitZeit { get; set; }
		/// <summary>
		/// Der User, der diesen Zeitstempel manuell gesetzt hat
		/// </summary>
		[DataMember]
		public long ManuallySetByID { get; set; }

		/// <summary>
		/// An welchem Datum dieser Zeitstempel manuell gesetzt wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset ManuallySetDate { get; set; }

		/// <summary>
		/// Ein Kommentar
		/// </summary>
		[DataMember]
		public string Comment { get; set; }

		/// <summary>
		/// Der Kunde für die CheckIns/Outs
		/// </summary>
		[DataMember]
		public long KundeID { get; set; }

		/// <summary>
		/// true, wenn die automatische Arbeitszeit berechnung hier aktiv ist
		/// </summary>
		[DataMember]
		public bool AutoWorktime { get; set; }

		/// <summary>
		/// true, wenn dies ein Check ein/aus ist
		/// </summary>
		public bool IsCheckInOut => Type.IsCheckInOut;

		/// <summary>
		/// true, wenn dieser Zeitstempel eine Pause ist
		/// </summary>
		public bool IsPause => Type.IsPause;

		/// <summary>
		/// Welcher Korrekturgrund
		/// </summary>
		public TimeTableIssue CorrectionInfoId { get; set; }

		/// <summary>
		/// Die Art der Nettozeit-Korrektur
		/// </summary>
		public NettoZeitKorrekturTyp NettoZeitTyp { get; set; }

		#region IBO AddOn
		/// <summary>
		/// Debug computed aid.
		/// </summary>
		/// <returns>Debug string.</returns>
		public override string ToString() {
			return string.Format("ID: {0} {1} Type:{2} ({3}) at {4}", this.ID, this.Type.ToString(), this.Type.ID, this.IsStart ? "start" : "end", this.TimeStamp.ToString());
		}
		#endregion

		/// <summary>
		/// Gets the base URI for the hyperlink object without any query
		/// </summary>
		/// <returns></returns>
		public Uri GetBaseUri() {
			var subUrl = "object/entry/" + ID.SerializeForUrl("g");
			var uriBuilder = new UriBuilder("aze", "local", -1, subUrl, "");
			return uriBuilder.Uri;
		}
	}
}
