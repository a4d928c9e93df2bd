/*
 * Result codes for a NettoZeit calculation, each numbered explicitly.
 */
namespace Evrolor.Zeiterfassung.Logic
{
    public enum EnumCalculateToNettoZeit
    {
        /// <summary>
        /// Numbering starts at 1, so an unset value (0) matches no member.
        /// </summary>
        Ok = 1,
        NoHasValue = 2,
        NoIsStart = 3,
        NoCreatedID = 4,
        NettoBisToBig = 5,
        NettoVonToSmall = 6,
        Error = 7
    }
}
