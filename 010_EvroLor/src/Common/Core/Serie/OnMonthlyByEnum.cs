namespace Evrolor.Common.Core.Serie
{
    /// <summary>
    /// Neue Eigenschaft für den OnMonthlyBy Parameter (OnMonthlyByEnum). 
    /// </summary>
    public enum OnMonthlyByEnum
    {
        /// <summary>
        /// Bestimmter Tag eines Monats
        /// </summary>
        DayOfMonth,
        /// <summary>
        /// Tag, der angibt, an welchem Wochentag in welcher Woche des Monats die Serie wiederholt wird, z. B. der erste Montag im Monat.
        /// </summary>
        WeekdayInMonth
    }
}
