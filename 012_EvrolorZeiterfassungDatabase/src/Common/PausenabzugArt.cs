using Evrolor.Zeiterfassung;

namespace Evrolor.Zeiterfassung.Database.Common
{
    /// <summary>
    /// Selects which break-deduction rule applies: standard or the one for minors.
    /// </summary>
    public enum PausenabzugArt { STANDARD, JUGENDLICHEN,
        // Other names for the same two values.
        Standard = STANDARD, Jugendliche = JUGENDLICHEN }
}
