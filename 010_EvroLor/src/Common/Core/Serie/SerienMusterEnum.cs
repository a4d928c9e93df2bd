namespace Evrolor.Common.Core.Serie
{
    /// <summary>
    /// Neue Eigenschaft zur auswahl des Serienmusters  (SerienMusterEnum)
    /// </summary>
    public enum SerienMusterEnum
    {
        /// <summary>
        /// No explicit values are given, so the stored numbers depend on this order; insert new
        /// patterns only at the end.
        /// </summary>
        EveryDay,
        Weekly,
        Monthly
    }
}
