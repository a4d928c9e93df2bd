using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;

namespace EvroLor.Utils
{
    /// <summary>
    /// A unit as the absence management sees it: with its work days, its own date lists and the
    /// level (User.LVL_...) the logged-in user holds in it.
    /// </summary>
    [Serializable]
    public class AbsenceOrganisationalUnit : OrganisationalUnit
    {
        public AbsenceOrganisationalUnit()
        {
        }

        public AbsenceOrganisationalUnit(int id, string name)
            : base(id, name)
        {
        }

        /// <summary>Level of the logged-in user in this unit: 2 leader, 1 assistant, 0 member.</summary>
        public int OrgUnitLevelOfLoggedUser { get; set; }

        public WorkDayList WorkDays { get; set; } = new WorkDayList();
        public DateListCollection Datelists { get; set; } = new DateListCollection();

        /// <summary>
        /// Hands the level down to every loaded sub-unit (rights inherited down the tree); a
        /// sub-unit where the user already holds a higher level keeps it.
        /// </summary>
        public void SetUserLevelInTree(int level)
        {
            if (OrganisationalUnits == null)
                return;
            foreach (var unit in OrganisationalUnits.OfType<AbsenceOrganisationalUnit>())
            {
                if (unit.OrgUnitLevelOfLoggedUser < level)
                    unit.OrgUnitLevelOfLoggedUser = level;
                unit.SetUserLevelInTree(level);
            }
        }

        /// <summary>The unit is the given unit or lies below it (an ancestor has its ID).</summary>
        public bool EqualsEntryStructureID(int orgUnitID)
        {
            OrganisationalUnit unit = this;
            while (unit != null)
            {
                if (unit.ID == orgUnitID)
                    return true;
                unit = unit.Parent;
            }
            return false;
        }
    }

    /// <summary>A unit read flat from the unit tree query, with its parent's ID and its depth.</summary>
    [Serializable]
    public class TreeOrgUnit : AbsenceOrganisationalUnit
    {
        public int TreeParentID { get; set; }
        public int TreeLevel { get; set; }
        public List<TreeOrgUnit> DirectSubUnits { get; set; } = new List<TreeOrgUnit>();

        /// <summary>
        /// Hangs every unit under the unit whose ID is its TreeParentID (setting Parent) and
        /// returns the units without a parent in the list, in list order.
        /// </summary>
        public static List<TreeOrgUnit> BuildTreeList(List<TreeOrgUnit> units)
        {
            var byId = new Dictionary<int, TreeOrgUnit>();
            foreach (var unit in units)
            {
                if (!byId.ContainsKey(unit.ID))
                    byId.Add(unit.ID, unit);
            }

            var roots = new List<TreeOrgUnit>();
            foreach (var unit in units)
            {
                TreeOrgUnit parent;
                if (unit.TreeParentID != unit.ID && byId.TryGetValue(unit.TreeParentID, out parent))
                {
                    parent.DirectSubUnits.Add(unit);
                    unit.Parent = parent;
                }
                else
                {
                    roots.Add(unit);
                }
            }
            return roots;
        }
    }
}
