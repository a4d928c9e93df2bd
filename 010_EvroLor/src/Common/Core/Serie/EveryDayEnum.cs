namespace Evrolor.Common.Core.Serie
{
    /// <summary>
    /// Neue Eigenschaft (EveryDayEnum) für den OnDailyBy Parameter.
    /// </summary>
    public enum EveryDayEnum
    {
        /// <summary>
        /// Jeden wöchentlichen Tag jede Woche wiederholen
        /// </summary>
        Every,
        /// <summary>
        /// Jeden Wochentag wiederholen
        /// </summary>
        EveryWorkDay
    }
}
