/*
 * Reads and changes the links between customers and Artikel types through KundeTypDB. Both change
 * methods write first and then make one sync call with employee ID 0 and the logged-in user's ID,
 * whatever the write returned.
 */
using System.Collections.Generic;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class KundenTypService
    {
        public static List<Artikel> ErmittleKundenZugeordneteType(Kunde kunde)
        {
            return KundeTypDB.ErmittleKundenZugeordneteType(kunde);
        }
        public static List<Kunde> ErmittleTypeZugeordneteKunden(Artikel artikel)
        {
            return KundeTypDB.ErmittleTypeZugeordneteKunden(artikel);
        }
        public static bool TypeKundenNichtZuordnen(Kunde kunde, List<Artikel> typenNichtZuordnen)
        {
            var returnValue = KundeTypDB.TypeKundenNichtZuordnen(kunde, typenNichtZuordnen);

            // One sync call per change, not per type; an empty list still triggers it.
            SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);

            return returnValue;
        }
        public static bool TypenKundeZuordnen(Kunde kunde, List<Artikel> typenZuordnen)
        {
            var returnValue = KundeTypDB.TypenKundeZuordnen(kunde, typenZuordnen);

            SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);

            return returnValue;
        }
    }
}
