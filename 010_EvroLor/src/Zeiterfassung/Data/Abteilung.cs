using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// A department (org unit) with its employees and sub-departments. HierarchischeBezeichnung
    /// is the path of names from the top, joined with ':'.
    /// </summary>
    public class Abteilung
    {
        public Abteilung()
        {
        }

        /// <summary>
        /// The department of an org unit: its ID and name.
        /// </summary>
        public Abteilung(OrganisationalUnit orgUnit)
        {
            ID = orgUnit.ID;
            Bezeichnung = orgUnit.Name;
        }

        /// <summary>
        /// The department of a unit of the tree: its ID and name.
        /// </summary>
        public Abteilung(TreeOrganisationalUnit orgUnit)
        {
            ID = orgUnit.ID;
            Bezeichnung = orgUnit.Name;
        }

        public int ID { get; set; }
        public string Bezeichnung { get; set; }

        /// <summary>
        /// Another name for Bezeichnung.
        /// </summary>
        public string name
        {
            get { return Bezeichnung; }
            set { Bezeichnung = value; }
        }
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
