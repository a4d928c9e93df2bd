/*
 * Writes employee-to-type assignments or removals to the database, then syncs that employee's
 * project assignments under the logged-in user's ID. Both methods write first and sync second, and
 * return only the database result.
 */
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils.Data.BL;
using EvroLor.UserManagement;
using System.Collections.Generic;



namespace Evrolor.Zeiterfassung.Logic.Service
{
   public class MitarbeiterTypService
    {
        public static bool TypenMitarbeiterZuordnen(Mitarbeiter mitarbeiter, List<Artikel> typenZuordnen)
        {
            bool result = MitarbeiterTypDB.TypenMitarbeiterZuordnen(mitarbeiter, typenZuordnen);
            // The sync runs even when the database call returned false, and it needs a logged-in
            // user.
            SyncManager.UpdateZEProjektZuweisung(mitarbeiter.ID, SingletoneUM4.Instance.am.LoggedUser.ID);
            return result;
        }


        public static bool MitarbeiterTypenNichtZuordnen(Mitarbeiter mitarbeiter, List<Artikel> typenNichtZuordnen)
        {
            bool result = MitarbeiterTypDB.MitarbeiterTypenNichtZuordnen(mitarbeiter, typenNichtZuordnen);
            SyncManager.UpdateZEProjektZuweisung(mitarbeiter.ID, SingletoneUM4.Instance.am.LoggedUser.ID);
            return result;
        }
    }
}
