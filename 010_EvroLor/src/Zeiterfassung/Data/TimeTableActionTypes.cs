using EvroLor.Utils;


namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Numbering starts at 1, so 0 is not a valid action type.
    /// </summary>
    public enum TimeTableActionTypes
    {   
        /// <summary>
        /// Automatisch aufgrund eines Voreintrages
        /// </summary>
        NormalEntry = 1,

        /// <summary>
        /// Manuell vom Benutzer
        /// </summary>
        ManualEntry = 2,

        /// <summary>
        /// Automatisch am Ende des Arbeitstages
        /// </summary>
        RestrictedEntry = 3,

        /// <summary>
        /// Correction, deletion and comment take separate tens bands.
        /// </summary>
        Correction = 11,

        Deletion = 21,

        Comment = 31
    }
}
