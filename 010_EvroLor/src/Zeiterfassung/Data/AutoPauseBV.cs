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
        Vollstaendig = 2
    }


}
