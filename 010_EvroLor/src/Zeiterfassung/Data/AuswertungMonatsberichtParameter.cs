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
    }
}
