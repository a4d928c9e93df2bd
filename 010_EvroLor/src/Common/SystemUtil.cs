/*
 * Checks whether the Windows identity running the process is in the built-in Administrators role;
 * the identity is disposed right after the check.
 */
using System.Management;
using System.Security.Principal;

namespace Evrolor.Common
{
    public class SystemUtil    {
        public static bool IsCurrentUserAdministrator()
        {
            using (WindowsIdentity identity = WindowsIdentity.GetCurrent())
            {
                WindowsPrincipal principal = new WindowsPrincipal(identity);

                return principal.IsInRole(WindowsBuiltInRole.Administrator);
            }
        }
    }
}
