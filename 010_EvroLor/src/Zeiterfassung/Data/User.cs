using System;

namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// The time-recording view of a user of the absence module (not EvroLor.UserManagement.User).
    /// The ID is the absence module's user ID as a signed number.
    /// </summary>
    public class User
    {
        public User()
        {
        }

        public User(ulong id, string surName, string firstName)
        {
            ID = (long)id;
            SurName = surName;
            FirstName = firstName;
        }

        public long ID { get; set; }
        public string FirstName { get; set; }
        public string SurName { get; set; }
        public OrganisationalUnit OrgUnit { get; set; }
        public string PersonnelNumber { get; set; }
        public string Email { get; set; }
        public string LoginName { get; set; }
        public Gender Gender { get; set; }
        public DateTime? EntryDate { get; set; }
        public DateTime? RetirementDate { get; set; }
        public bool IsActive { get; set; }
        public bool IsHidden { get; set; }
        public bool IsDeleted { get; set; }

        /// <summary>
        /// "SurName, FirstName"; a blank part is left out with its separator.
        /// </summary>
        public string FullName
        {
            get
            {
                if (string.IsNullOrWhiteSpace(FirstName))
                    return SurName;
                if (string.IsNullOrWhiteSpace(SurName))
                    return FirstName;
                return SurName + ", " + FirstName;
            }
        }

        /// <summary>
        /// "FirstName SurName" for display; a blank part is left out.
        /// </summary>
        public string FullNameView
        {
            get
            {
                if (string.IsNullOrWhiteSpace(FirstName))
                    return SurName;
                if (string.IsNullOrWhiteSpace(SurName))
                    return FirstName;
                return FirstName + " " + SurName;
            }
        }
    }
}
