using System;

namespace Evrolor.Zeiterfassung.Data
{
    public static class UserExtensions
    {
        /// <summary>
        /// Whether the user is employed on the date, as the user management's own check: entry
        /// and retirement date count as employed (both bounds inclusive). A bound that is not set
        /// does not limit the range.
        /// </summary>
        public static bool CheckEmployment(this User user, DateTime testDate)
        {
            if (user.EntryDate.HasValue && testDate < user.EntryDate.Value)
                return false;
            if (user.RetirementDate.HasValue && testDate > user.RetirementDate.Value)
                return false;
            return true;
        }
    }
}
