using System.ComponentModel;

namespace Evrolor.Common.PersonalAkte
{

    /// <summary>
    /// Vollzugriff is 0, so a default value grants full access; set the level explicitly when
    /// creating records.
    /// </summary>
    public enum Berechtigungen
    {
        /// <summary>
        /// Stands for all rights at once; the lowest value, so that it comes last when the rights
        /// are walked in descending order.
        /// </summary>
        Ohne = -1,
        [Description("BerechtigungenVollzugriff")]
        Vollzugriff = 0,
        [Description("BerechtigungenHinzufugen")]
        Hinzufugen = 1,
        [Description("BerechtigungenLesen")]
        Lesen = 2,
        [Description("BerechtigungenAndern")]
        Andern = 3,
        [Description("BerechtigungenLoschen")]
        Loschen = 4
    }
}
