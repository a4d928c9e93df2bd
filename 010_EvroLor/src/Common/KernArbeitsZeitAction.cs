using System;

namespace Evrolor.Common
{
    /// <summary>
    /// Viewmodelobjekt für KernArbeitszeitAction-Tabelle
    /// </summary>
    public class KernArbeitsZeitAction
    {
        /// <summary>
        /// Values are assigned through the properties after construction.
        /// </summary>
        public KernArbeitsZeitAction()
        { }

        public ulong Id { get; set; }
        public ulong UserId { get; set; }
        
        /// <summary>
        /// Moment, wann die Aktion ausgeführt wurde
        /// </summary>
        public DateTimeOffset TimeStamp { get; set; }

        /// <summary>
        /// Status der Aktion
        /// </summary>
        public KernArbeitsZeitStatus Status { get; set; }
    }
}
