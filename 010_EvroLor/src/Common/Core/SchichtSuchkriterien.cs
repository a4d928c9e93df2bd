/*
 * Search filter for shifts: text, scope, validity range, member count and status.
 */
using System;

namespace Evrolor.Common.Core
{
    public class SchichtSuchkriterien
    {
        public string Text { get; set; }
        public bool NurInBezeichnung { get; set; }
        /// <summary>
        /// Both bounds are nullable, so either can be left open.
        /// </summary>
        public DateTime? VonGueltig { get; set; }
        public DateTime? BisGueltig { get; set; }
        public int AnzahlMitarbeiter { get; set; }
        public SchichtStatus Status { get;  set; }
    }
}
