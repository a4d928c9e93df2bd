/*
 * Subclass of Mitarbeiter that adds only an empty public constructor.
 */
using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Common
{
    public class MitarbeiterVerwaltung : Mitarbeiter
    {

        public MitarbeiterVerwaltung()
        {

        }
    }
}
