using System.ComponentModel;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// Undefiniert is 0, so an unset field or a default value reads as undefined rather than
    /// active.
    /// </summary>
    public enum ZeitprofilStatus
    {
        /// <summary>
        /// Zeitprofil Undefined
        /// </summary>
        [Description("ZeitprofilUndefiniert")]
        Undefiniert = 0,

        /// <summary>
        /// Zeitprofil Active
        /// </summary>
        [Description("ZeitprofilAktiv")]
        Aktiv = 1,

        /// <summary>
        /// Zeitprofil not active
        /// </summary>
        [Description("ZeitprofilInaktiv")]
        Inaktiv = 2
    }


}
