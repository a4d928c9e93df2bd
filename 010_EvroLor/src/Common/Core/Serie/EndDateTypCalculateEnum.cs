namespace Evrolor.Common.Core.Serie
{
    /// <summary>
    /// Neue Eigenschaft zur automatischen Berechnung des Ende-Typs beim Serienbrief
    /// </summary>
    public enum EndDateTypCalculateEnum
    {
        /// <summary>
        /// Endet nach
        /// </summary>
        EndsAfter,
        /// <summary>
        /// Endet am
        /// </summary>
        EndsOn
    }
}
