using System.Collections.Generic;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    public static class OrganisationalUnitListExtensions
    {
        /// <summary>
        /// Every unit below the unit with this ID in the trees, in walk order (a unit before its
        /// children), as a new flat list; the units keep their own children. ID 0 stands for the
        /// top above all trees, so it gives every unit of every tree. An ID that no tree holds
        /// gives an empty list.
        /// </summary>
        public static List<OrganisationalUnit> GetSubOrganisationalUnitInTrees(this OrganisationalUnitList trees, int id)
        {
            if (trees == null)
                return new List<OrganisationalUnit>();
            if (id == 0)
                return trees.FlattenTree();
            OrganisationalUnit unit = trees.GetOrganisationalUnitByIDInTrees(id);
            if (unit == null || unit.OrganisationalUnits == null)
                return new List<OrganisationalUnit>();
            return unit.OrganisationalUnits.FlattenTree();
        }
    }
}
