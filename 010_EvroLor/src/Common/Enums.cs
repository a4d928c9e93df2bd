using System.ComponentModel;

namespace Evrolor.Common
{
    /// <summary>
    /// The values are set explicitly, so reordering the members keeps their numbers.
    /// </summary>
    public enum NodeTypeSkill
    {
        Skill = 0,
        SkillCategory = 1,
        Root = 2
    }

    /// <summary>
    /// The Description texts repeat the member names.
    /// </summary>
    public enum ExchangeServers
    {
        [Description("Exchange2007_SP1")]
        Exchange2007_SP1,

        [Description("Exchange2010_SP2")]
        Exchange2010_SP2

    }

    /// <summary>
    /// KernTagStatusOfKopo, ist am entsprechenenen Tag die Einstellung.
    /// </summary>
    public enum KernArbeitsZeitStatus : int
    {
        /// <summary>
        /// Hat mit FehlerZuTun oder NichtAbgeschlossenerDatum.
        /// </summary>
        Null = 0,

        /// <summary>
        /// am [verwendeten Datum ist local Sys. verwendet. KOPO] war nicht hier (Home-Office).
        /// </summary>
        NichtHier = 1,

        /// <summary>
        ///am [verwendeten Datum ist local Sys. verwendet. KOPO] gar nicht gekommen.
        /// </summary>
        GarNichtGekommen = 2,

        ///<summary>
        ///am [verwendeten Datum ist local Sys. verwendet. KOPO] später gekommen.
        ///</summary>
        SpaterGekommen = 3,

        /// <summary>
        /// Allewerte = 0
        /// </summary>
        NewSettings = 4,

        /// <summary>
        /// Für Zukunft
        /// </summary>
        Gegangen = 5,
    }

    /// <summary>
    /// Day is the first member and so the default value.
    /// </summary>
    public enum EntryDayTyps
    {
        Day,        //Für den Tag freigebbar.
        Morning,    //Für den Vormittag freigebbar.
        Afternoon   //Für den Nachmittag freigebbar.
    };

    /// <summary>
    /// HeadingRow is the first member and so the default value.
    /// </summary>
    public enum EntryPropertyRowTyp
    {
        HeadingRow, //Überschirft Kalender Eintrag.
        PropertyRow //Eigenschaften Kalender Eintrag.
    };
}

namespace EvroLor.Common
{
    /// <summary>
    /// Null is the last member, so the default value is KlickNode.
    /// </summary>
    public enum ClickStatusEnum
    {
        KlickNode,
        UeberKlickNode,
        UnterKlickNode,
        Null
    }
}
