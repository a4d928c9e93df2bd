/*
 * Holds a user's worked-time figures for display. It also holds default HTML colours for each
 * figure and builds inline styles from them.
 */
using System;

namespace Evrolor.Zeiterfassung.Data
{
    public class UserAccountStats
    {
		public string htmlArbeitsZeitForeground = "#A99A00";
		public string htmlGeleistetZeitForeground = "red";
		public string htmlNochZeitForeground = "blue";
		public string htmlGesamtSaldoForeground = "green";
		public string htmlRestUtlaubForeground = "#A99A00";

		public TimeSpan TodayPlannedWorkTime { get; set; }
        public TimeSpan TodayActualWorkTime { get; set; }
        /// <summary>
        /// Example: planned 8:00 and actual 6:30 give -1:30 for today. With an accumulated balance
        /// of +5:00 the current balance is +3:30.
        /// </summary>
        public TimeSpan TodayWorkTimeBalance
            => TodayActualWorkTime - TodayPlannedWorkTime;
        public TimeSpan AccumulatedWorkTimeBalance { get; set; }
        public TimeSpan CurrentWorkTimeBalance
            => TodayWorkTimeBalance + AccumulatedWorkTimeBalance;

		public decimal? RemainingLeaveInDays { get; set; }
		/// <summary>
		/// A null, empty or blank colour falls back to black. The font size is always 21px.
		/// </summary>
		public string GetHTMLSyle(string htmlColor)
		{
			if (string.IsNullOrWhiteSpace(htmlColor))
			{
				return "font-size: 21px; color: black";
			}
			return "font-size: 21px; color: " + htmlColor;
		}
    }
}
