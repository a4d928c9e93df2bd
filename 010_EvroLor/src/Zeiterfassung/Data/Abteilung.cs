using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// A department (org unit) with its employees and sub-departments. HierarchischeBezeichnung
    /// is the path of names from the top, joined with ':'.
    /// </summary>
    public class Abteilung
    {
        public int ID { get; set; }
        public string Bezeichnung { get; set; }
        public string HierarchischeBezeichnung { get; set; }
        public ulong ParentId { get; set; }
        public int Level { get; set; }
        public List<Mitarbeiter> Mitarbeiter { get; set; } = new List<Mitarbeiter>();
        public List<Abteilung> Abteilungen { get; set; } = new List<Abteilung>();

        /// <summary>
        /// The name, e.g. for lists of departments in report headers.
        /// </summary>
        public override string ToString()
        {
            return Bezeichnung;
        }
    }
}
