using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// An employee in time recording: the user with its settings and departments, usable as a
    /// context (KtxTyp Mitarbeiter, KtxId the user ID). ID is the unsigned view of User.ID.
    /// </summary>
    public class Mitarbeiter : User, IKontext
    {
        public Mitarbeiter()
        {
            KtxTyp = KontextTyp.Mitarbeiter;
        }

        /// <summary>
        /// Copies the user's data; the context is the employee with the user's ID.
        /// </summary>
        public Mitarbeiter(User user) : this()
        {
            base.ID = user.ID;
            FirstName = user.FirstName;
            SurName = user.SurName;
            OrgUnit = user.OrgUnit;
            PersonnelNumber = user.PersonnelNumber;
            Email = user.Email;
            LoginName = user.LoginName;
            Gender = user.Gender;
            EntryDate = user.EntryDate;
            RetirementDate = user.RetirementDate;
            IsActive = user.IsActive;
            IsHidden = user.IsHidden;
            IsDeleted = user.IsDeleted;
            KtxId = ID;
        }

        /// <summary>
        /// Copies the absence-module user the same way as the conversion to a time-recording
        /// user (Visible and AppVisible become IsDeleted and IsHidden) and keeps it in AbsUser.
        /// </summary>
        public Mitarbeiter(AbsenceUser absenceUser) : this()
        {
            AbsUser = absenceUser;
            ID = absenceUser.ID;
            FirstName = absenceUser.FirstName;
            SurName = absenceUser.SurName;
            if (absenceUser.OrgUnit != null)
                OrgUnit = new OrganisationalUnit { ID = absenceUser.OrgUnit.ID, Name = absenceUser.OrgUnit.Name };
            PersonnelNumber = absenceUser.PersonalNumber;
            Email = absenceUser.Email;
            LoginName = absenceUser.LoginName;
            Gender = (Gender)absenceUser.Gender;
            EntryDate = absenceUser.EntryDate;
            RetirementDate = absenceUser.RetirementDate;
            IsActive = absenceUser.IsActive;
            IsHidden = !absenceUser.AppVisible;
            IsDeleted = !absenceUser.Visible;
            IstHistorischeArbeitszeitAktiv = absenceUser.IstHistorischeArbeitszeitAktiv;
            IstMaxArbeitsZeitAktiv = absenceUser.IstMaxArbeitsZeitAktiv;
            KtxId = ID;
        }

        public new ulong ID
        {
            get { return (ulong)base.ID; }
            set { base.ID = (long)value; }
        }

        public ulong KtxId { get; set; }
        public KontextTyp KtxTyp { get; set; }

        public AbsenceUser AbsUser { get; set; }
        public MitarbeiterEinstellungen Einstellungen { get; set; }
        public List<Abteilung> Abteilungen { get; set; }
        public bool IstHistorischeArbeitszeitAktiv { get; set; }
        public bool IstMaxArbeitsZeitAktiv { get; set; }
        public List<EvroLor.Utils.Property.Property> ListProperty { get; set; }
        public bool IsAlias { get; set; }

        public string OrgUnitName
        {
            get { return OrgUnit != null ? OrgUnit.Name : null; }
        }
    }
}
