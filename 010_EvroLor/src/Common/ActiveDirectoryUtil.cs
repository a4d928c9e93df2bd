// Stand-in for the directory service (Active Directory): a Windows domain sign-in can't be had
// here. No directory knows the name, so PerformAdLogin gives no identity and a login name that is
// not in the database stays unknown (the facade's manual login then reports the unknown user).
using System.Security.Principal;

namespace Evrolor.Common
{
    public static class ActiveDirectoryUtil
    {
        /// <summary>
        /// Logs the name and password on at the directory and returns the Windows identity of the
        /// user; null when the directory does not know them, as here, where there is none.
        /// </summary>
        public static WindowsIdentity PerformAdLogin(string name, string password)
        {
            return null;
        }
    }
}
