using System;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// The employee and month a monthly report or account history is made for.
    /// </summary>
    public class AuswertungMonatsberichtParameter
    {
        public DateTime Monat { get; set; }
        public DateTime StartDay { get; set; }
        public DateTime EndDay { get; set; }
        public Mitarbeiter mitarbeiter { get; set; }
        public ulong mitarbeiterId { get; set; }
        public string mitarbeiterAbteilung { get; set; }
        public string mitarbeiterPersonalnummer { get; set; }

        /// <summary>
        /// Culture name of the report language, as the client's UILanguage setting gives it (e.g.
        /// de-DE); empty for the culture of the running program.
        /// </summary>
        public string Locale { get; set; }

        /// <summary>
        /// The client's program folder.
        /// </summary>
        public string ApplicationPath { get; set; }
    }
}
