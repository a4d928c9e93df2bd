using System.Security.Principal;

namespace Evrolor.Common
{
    public static class ActiveDirectoryUtil
    {
        /// <summary>
        /// Logs the name and password on at the directory and returns the Windows identity of the
        /// user. There is no directory service here, so the login always fails (null).
        /// </summary>
        public static WindowsIdentity PerformAdLogin(string name, string password)
        {
            return null;
        }
    }
}
