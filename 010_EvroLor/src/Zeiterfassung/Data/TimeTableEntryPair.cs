using System;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Ein Buchungspaar
	/// </summary>
	public class TimeTableEntryPair
	{
		/// <summary>
		/// Ein Buchungsanfang
		/// </summary>
		public TimeTableEntry StartEntry { get; set; }
		/// <summary>
		/// Ein Buchungsende
		/// </summary>
		public TimeTableEntry EndEntry { get; set; }
		/// <summary>
		/// Neue Gehen-Zeit
		/// </summary>
		public DateTimeOffset? NewGehenTime;
		/// <summary>
		/// ForDelete
		/// </summary>
		public bool ForDelete;
	}
}
