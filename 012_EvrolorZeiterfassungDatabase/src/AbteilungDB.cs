/*
 * Reads organisational units from SingletoneUM4.Instance.am and reshapes them for Zeiterfassung.
 * The main work is turning the UM unit list into a nested list of Abteilung objects.
 * GetAlleAbteilungenHierarchisch builds the top level and hands each unit to the recursive
 * GetAbteilungen for its descendants. The remaining methods pass calls straight through or
 * delegate to the conversion extensions.
 */
using EvroLor.UserManagement;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Database;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data;
using OrganisationalUnit = EvroLor.UserManagement.OrganisationalUnit;

namespace Evrolor.Zeiterfassung.Database
{
    public class AbteilungDB : BaseDB
    {

        public static AbsenceOrganisationalUnit GetAbteilung(int id)
        {           
            return SingletoneUM4.Instance.am.GetOrganisationalUnitByID(id);
        }

        public static int GetParentOrganisationalUnitID(int unitId)
        {
            return SingletoneUM4.Instance.am.GetParentOrganisationalUnitID(unitId);
        }
        public static OrganisationalUnitList GetAbteilungsBaum()
        {            
            return SingletoneUM4.Instance.am.AuthOrgUnits;
        }

        /// <summary>
        /// Top-level entries keep the default ParentId. Only nested entries get their parent's ID,
        /// which is set by GetAbteilungen.
        /// </summary>
        public static List<Abteilung> GetAlleAbteilungenHierarchisch()
        {
            List<Abteilung> treeList = new List<Abteilung>();
            List<OrganisationalUnit> orgUnitList = SingletoneUM4.Instance.am.GetOrganisationalUnitList();
            foreach (var unit in orgUnitList)
            {
                Abteilung eintrag = new Abteilung();
                eintrag.Bezeichnung = unit.Name;
                eintrag.ID = unit.ID;
                List<OrganisationalUnit> children = unit.OrganisationalUnits;
                // The entry's ID is passed as ulong so that every direct child records it as its
                // ParentId.
                List<Abteilung> childen2 = GetAbteilungen(unit, (ulong)eintrag.ID);
                eintrag.Abteilungen = childen2;
                treeList.Add(eintrag);
            }            
            return treeList;
        }
        /// <summary>
        /// Recursion depth equals the depth of the unit tree. A unit with no sub-units yields an
        /// empty list, never null.
        /// </summary>
        private static List<Abteilung> GetAbteilungen(OrganisationalUnit oUnit, ulong parentId)
        {
            List<Abteilung> abteilungList = new List<Abteilung>();
            foreach (OrganisationalUnit subUnit in oUnit.OrganisationalUnits)
            {
                Abteilung eintrag = new Abteilung();
                eintrag.ParentId = parentId;
                eintrag.Bezeichnung = subUnit.Name;
                eintrag.ID = subUnit.ID;
                List<OrganisationalUnit> children = subUnit.OrganisationalUnits;
                List<Abteilung> childen2 = GetAbteilungen(subUnit, (ulong)eintrag.ID);
                eintrag.Abteilungen = childen2;
                abteilungList.Add(eintrag);
            }
            return abteilungList;
        }

        public static Evrolor.Zeiterfassung.Data.OrganisationalUnit GetZeiterfassungAbteilung(OrganisationalUnit ou)
        {
            return ou.ToZeiterfassungOrganisationalUnit();
        }
    }
}
