/*
 * Static converters that build a new user or org-unit object from another model's fields:
 * AbsenceUser to User or Benutzer, Benutzer back to AbsenceUser, Mitarbeiter to a reduced
 * AbsenceUser, and one OrganisationalUnit type to the other. No method writes to its source. The
 * methods that build a User rebuild the org unit from its ID and Name alone, and do so only when
 * the source has a unit with a non-empty name.
 */
using System;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils;
using EvroLor.Common.Core;

namespace EvroLor.Common
{
    public class ObjektKonverter
    {
        public static Benutzer BenutzerAusAbsenceUser(AbsenceUser umUser)
        {
            return new Benutzer(umUser);
        }
        public static User UserAusAbsenceUser(AbsenceUser umUser)
        {
            User zeUser = new User(umUser.ID, umUser.SurName, umUser.FirstName);
            // A unit with an empty Name is treated as absent, so OrgUnit is not assigned here at
            // all.
            if (umUser.OrgUnit !=null && umUser.OrgUnit.Name != String.Empty)
            {
                OrganisationalUnit org = new OrganisationalUnit();
                org.ID = umUser.OrgUnit.ID;
                org.Name = umUser.OrgUnit.Name;
                zeUser.OrgUnit = org;
            }
            return zeUser;
        }
        public static Benutzer BenutzerAusOldAbsenceUser(AbsenceUser umUser)
        {
            // Same copy as UserAusAbsenceUser plus EntryDate; the User is then wrapped first in a
            // Mitarbeiter and then in a Benutzer, and level and active flag are set on the outer
            // Benutzer.
            User zeUser = new User(umUser.ID, umUser.SurName, umUser.FirstName);
            zeUser.EntryDate = umUser.EntryDate;
            if (umUser.OrgUnit != null && umUser.OrgUnit.Name != string.Empty)
            {
                OrganisationalUnit org = new OrganisationalUnit();
                org.ID = umUser.OrgUnit.ID;
                org.Name = umUser.OrgUnit.Name;
                zeUser.OrgUnit = org;
            }
            Benutzer benutzer = new Benutzer(new Mitarbeiter(zeUser));
            benutzer.OrgUnitLevel = umUser.OrgUnitLevel;
            benutzer.IsActive = umUser.IsActive;
            return benutzer;
        }


        public static AbsenceUser AbsenceUserAusBenutzer(Benutzer benutzer)
        {
            AbsenceUser umUser = new AbsenceUser(benutzer.ID, benutzer.SurName, benutzer.FirstName);
            // Unlike the opposite direction, the org unit is taken over as it is, with no null or
            // empty-name check.
            umUser.OrgUnit = benutzer.OrgUnit;
            umUser.OrgUnitLevel = benutzer.OrgUnitLevel;
            umUser.EntryDate = benutzer.EntryDate;
            umUser.RetirementDate = benutzer.RetirementDate;
            umUser.IsActive = benutzer.IsActive;
            return umUser;
        }

        /// <summary>
        /// Only ID, both names and the personnel number are set; org unit, dates and active flag
        /// stay as the parameterless AbsenceUser constructor leaves them.
        /// </summary>
        public static AbsenceUser LightAbsenceUserAusMitarbeiter(Mitarbeiter mit)
        {
            AbsenceUser umUser = new AbsenceUser();
            umUser.ID = mit.ID;
            umUser.SurName = mit.SurName;
            umUser.FirstName = mit.FirstName;
            umUser.PersonalNumber = mit.PersonnelNumber;
            return umUser;
        }


        /// <summary>
        /// Only ID and Name carry over; other data of the source unit, such as its colours, is
        /// dropped.
        /// </summary>
        public static OrganisationalUnit OrganisationalUnit2ZEOrgUnit(EvroLor.UserManagement.OrganisationalUnit orgUnit)
        {
            return new OrganisationalUnit() { ID = orgUnit.ID, Name = orgUnit.Name };
        }
    }
}
