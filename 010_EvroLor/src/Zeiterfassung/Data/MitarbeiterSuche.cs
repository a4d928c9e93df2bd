/*
 * Filter values with no logic: a list of ulong abteilungen, a recursive-search flag, and aktiv and
 * passiv flags.
 */
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data
{
    public class MitarbeiterSuche
    {
        public List<ulong> abteilungen { get; set; }
        public bool darfAbteilungRekursivSuchen { get; set; }

        public bool aktiv { get; set; }
        public bool passiv { get; set; }
    }
}
