/*
 * Reads and changes the projects linked to a customer through KundeProjektDB. Each change is
 * followed by one project-assignment sync call.
 */
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils.Data.BL;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class KundenProjektService
    {
        public static List<Projekt> ErmittleZugeordneteProjekte(Kunde kunde)
        {
            return KundeProjektDB.ErmittleZugeordneteProjekte(kunde);
        }
        public static bool ProjekteKundenZuordnen(Kunde kunde, List<Projekt> projekteZuordnen)
        {
            var retVal = KundeProjektDB.ProjekteKundenZuordnen(kunde, projekteZuordnen);

            // Passes 0 as the employee ID once per change, not once per project, and calls it
            // whatever the database returned.
            SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);

            return retVal;
        }

        public static bool ProjektKundenNichtZuordnen(Kunde kunde, List<Projekt> projekteNichtZuordnen)
        {
            var returnValue = KundeProjektDB.ProjektKundenNichtZuordnen(kunde, projekteNichtZuordnen);

            SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);

            return returnValue;
        }
    }
}
