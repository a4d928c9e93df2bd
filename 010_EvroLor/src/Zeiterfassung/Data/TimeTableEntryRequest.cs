using System;
using System.Runtime.Serialization;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Ein neuer Zeitstempel, der per Web Service transportiert wird.
	/// </summary>
	[Serializable]
	[DataContract]
	public class TimeTableEntryRequest
	{
		/// <summary>
		/// Die ID des Users der dieses Zeitbuchung vorgenommen hat
		/// </summary>
		[DataMember]
		public long UserID { get; set; }

		/// <summary>
		/// Die IDs der Type, die in der DB gespeichert ist.
		/// </summary>
		[DataMember]
		public int TypeID { get; set; }

		/// <summary>
		/// Wann wurde dieser Zeitstempel vorgenommen (sollte mit DBTimeStamp immer synchron sein)
		/// </summary>
		[DataMember]
		public DateTimeOffset TimeStamp { get; set; }

		/// <summary>
		/// Wann wurde dieser Zeitstempel vorgenommen (keine Datenbank Zeitzonen)
		/// </summary>
		public DateTimeOffset DBTimeStamp {
			get {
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
			// Type ID 0 gets the check-in/out shift, unlike TimeTableEntry, which decides through
			// Type.IsCheckInOut.
			if (this.TypeID == TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE) {
				factor = (IsStart ? -1 : 1) * 5;
			} else {
				factor = (IsStart ? 1 : -1) * 10;
			}

			// Start moves by -2000 or +1000 ticks and end by +2000 or -1000 ticks, depending on
			// the branch; always less than one millisecond.
			return (TimeSpan.TicksPerMillisecond) / factor;

		}

		/// <summary>
		/// true, wenn dieser Eintrag einen Zeitstart darstellt
		/// </summary>
		[DataMember]
		public bool IsStart { get; set; }


		/// <summary>
		/// Ein Kommentar
		/// </summary>
		[DataMember]
		public string Comment { get; set; }

		/// <summary>
		/// Die ID des Projekts für die CheckIns/Outs
		/// </summary>
		[DataMember]
		public int ProjectID { get; set; }

		/// <summary>
		/// true, wenn dieser Eintrag an einer Genehmigung hat - Zeitstempel können nicht geändert werden, solange alle Actions nicht in einem Final State sind
		/// </summary>
		[DataMember]
		public bool IsPending { get; set; }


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
		/// true, wenn dies von einem Finger System stammt
		/// </summary>
		public bool isFingerEntry { get; set; }
	}
}
