using System;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data.Auswertungen
{
    /// <summary>
    /// The departments and the month a department report is made for.
    /// </summary>
    public class AbteilungenMonat
    {
        public DateTime Monat { get; set; }
        public List<Abteilung> Abteilungen { get; set; } = new List<Abteilung>();
    }
}
