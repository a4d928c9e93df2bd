using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Sonstiges is 0, so an unset value reads as "other" rather than proportional or full
    /// deduction.
    /// </summary>
    public enum AutoPauseBV
    {
        /// <summary>
        ///  Sonstiges	
        /// </summary>
        Sonstiges = 0,
        /// <summary>
        /// Anteilig	
        /// </summary>
        Anteilig = 1,
        /// <summary>
        /// Vollständig
        /// </summary>
        Vollstaendig = 2,
        // Further names the callers use, each with a value of its own.
        AlleStunden = 3,
        AlleStundenOhneAZ = 4,
    }


}
