using System;

namespace EvroLor.Utils
{
    /// <summary>A user as the login lists of time tracking show him.</summary>
    [Serializable]
    public class LoginUser
    {
        public long UserId { get; set; }
        public string Surname { get; set; }
        public string Firstname { get; set; }
        public string LoginName { get; set; }
        public string LoginPassword { get; set; }
        public string NtSid { get; set; }
        public DateTime? EntryDate { get; set; }
        public DateTime? retirementDate { get; set; }

        /// <summary>Number of the user's ISO card; 0 without one.</summary>
        public long ISOCardId { get; set; }

        /// <summary>The user books no times (time tracking setting of the user).</summary>
        public bool KeineZeitBuchungen { get; set; }

        /// <summary>First name and surname, as User.UserFullName.</summary>
        public string FullName
        {
            get { return Firstname + " " + Surname; }
        }

        public override string ToString()
        {
            return FullName;
        }
    }

    /// <summary>Kind of device an action came from; Undefined (0) when unknown.</summary>
    public enum AppGeretTyp
    {
        Undefined = 0,
        Server
    }

    /// <summary>Program an action came from; NOT_SET (0) when unknown.</summary>
    public enum AppSoftwareTyp
    {
        NOT_SET = 0,
        Zeiterfassung
    }
}
