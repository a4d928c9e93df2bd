using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// An org unit with its place in the unit tree and its direct children.
    /// </summary>
    public class TreeOrganisationalUnit
    {
        public int ID { get; set; }
        public string Name { get; set; }
        public int ParentID { get; set; }
        public int TreeLevel { get; set; }
        public List<TreeOrganisationalUnit> DirectChildren { get; } = new List<TreeOrganisationalUnit>();
    }
}
