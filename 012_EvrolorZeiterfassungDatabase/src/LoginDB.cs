/*
 * Bridges the shared absence-management instance to time tracking: authenticates a Windows
 * identity against it and converts its users into time-tracking users and employees.
 */
using System.Data.SqlClient;
using Evrolor.Zeiterfassung.Data;


#region using Evrolor.Common
using Evrolor.Common;
using System.Security.Principal;

#endregion

namespace Evrolor.Zeiterfassung.Database
{
    public class LoginDB : BaseDB
    {
        public static bool authentifiziereAktuellenBenutzer(WindowsIdentity ident)
        {
            var err = "";
            // Only the success flag reaches the caller; any message written into err stays local.
            var b = SingletoneUM4.Instance.am.AuthenticateUserOverWinID(ident, ref err, false);

            return b;
        }

        public static Mitarbeiter ErmittleEingeloggtenMitarbeiter()
        {
            // Reads the user the shared instance currently holds as logged in.
            var zeiterUser = AbsenceManagementConversions.ToZeiterfassungUser(SingletoneUM4.Instance.am.LoggedUser);
            var mitarbeiter = new Mitarbeiter(zeiterUser);

            return mitarbeiter;
        }

        /// <summary>
        /// Wandelt den übergebenen Benutzer in einen Zeiterfassungs-User um
        /// </summary>
        public static User GetZeiterfassungUser(EvroLor.Utils.AbsenceUser user)
        {
            // Same conversion as above, but without wrapping the result in a Mitarbeiter.
            return AbsenceManagementConversions.ToZeiterfassungUser(user);

        }
    }
}
