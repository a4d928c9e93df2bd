/*
 * Passes rights queries straight through to SingletoneUM4.Instance.am without changing the result.
 */
using EvroLor.UserManagement;
using EvroLor.Utils.Data.BL;

namespace Evrolor.Zeiterfassung.Database
{
    public class AuthorisationDB
    {
        /// <summary>
        /// Freigabeliste des Programms UserManagement abrufen.
        /// </summary>
        /// <returns></returns>
        public static AuthorisationList GetRightsList()
        {

            AuthorisationList rights = new AuthorisationList();
            rights = SingletoneUM4.Instance.am.GetRightsList();
            return rights;
        }
        public static AuthorisationList GetOrgUnitAuthorisation(OrganisationalUnit unit, int konst)
        {
            AuthorisationList rights = null;
            // The unit and konst are forwarded with fixed flags true and false.
            rights = SingletoneUM4.Instance.am.GetOrgUnitAuthorisation( unit, konst, true, false);
            return rights;            
        }
    }
}
