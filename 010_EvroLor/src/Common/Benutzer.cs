using System;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;

namespace EvroLor.Common
{
    /// <summary>
    /// A user as the conversions between the absence module and time recording hand it on: ID,
    /// names, org unit with the user's level in it, entry and retirement date and the active flag.
    /// </summary>
    public class Benutzer
    {
        public Benutzer(AbsenceUser absenceUser)
        {
            ID = absenceUser.ID;
            SurName = absenceUser.SurName;
            FirstName = absenceUser.FirstName;
            OrgUnit = absenceUser.OrgUnit;
            OrgUnitLevel = absenceUser.OrgUnitLevel;
            EntryDate = absenceUser.EntryDate;
            RetirementDate = absenceUser.RetirementDate;
            IsActive = absenceUser.IsActive;
        }

        /// <summary>
        /// The employee's org unit becomes an absence-module unit with its ID and name; a missing
        /// entry or retirement date stays the default date.
        /// </summary>
        public Benutzer(Mitarbeiter mitarbeiter)
        {
            ID = mitarbeiter.ID;
            SurName = mitarbeiter.SurName;
            FirstName = mitarbeiter.FirstName;
            if (mitarbeiter.OrgUnit != null)
                OrgUnit = new EvroLor.UserManagement.OrganisationalUnit(mitarbeiter.OrgUnit.ID, mitarbeiter.OrgUnit.Name);
            EntryDate = mitarbeiter.EntryDate.GetValueOrDefault();
            RetirementDate = mitarbeiter.RetirementDate.GetValueOrDefault();
            IsActive = mitarbeiter.IsActive;
        }

        public ulong ID { get; set; }
        public string SurName { get; set; }
        public string FirstName { get; set; }
        public EvroLor.UserManagement.OrganisationalUnit OrgUnit { get; set; }
        public int OrgUnitLevel { get; set; }
        public DateTime EntryDate { get; set; }
        public DateTime RetirementDate { get; set; }
        public bool IsActive { get; set; }
    }
}
