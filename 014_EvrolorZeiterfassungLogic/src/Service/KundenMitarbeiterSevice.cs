/*
 * Manages the links between employees and customers. Reads pass straight to KundeMitarbeiterDB.
 * Each change is written first, and then SyncManager.UpdateZEProjektZuweisung is called for each
 * affected employee with the logged-in user's ID.
 */
using Evrolor.Zeiterfassung.Data;
using System;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Database;
using EvroLor.Utils.Data.BL;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class KundenMitarbeiterSevice
    {
        public static List<Mitarbeiter> ErmittleKundenZugeordneteMitarbeiter(Kunde kunde)
        {
            return KundeMitarbeiterDB.ErmittleKundenZugeordneteMitarbeiter(kunde);
        }

        public static List<Kunde> ErmittleMitarbeiterZugeordneteKunden(Mitarbeiter mitarbeiter)
        {
            return KundeMitarbeiterDB.ErmittleMitarbeiterZugeordneteKunden(mitarbeiter);
        }
        public static List<UInt64> ErmittleMitarbeiterZugeordneteKundenID(UInt64 mitarbeiterId)
        {
            return KundeMitarbeiterDB.ErmittleMitarbeiterZugeordneteKundenID(mitarbeiterId);
        }
        /// <summary>
        /// Hebt die Zuordnung der Mitarbeiter zum Kunden auf.
        /// </summary>
        /// <param name="mitarbeiterNichtZuordnen"> Ausgewählten Mitarbeiter</param>
        public static bool MitarbeiterKundenNichtZuordnen(Kunde kunde, List<Mitarbeiter> mitarbeiterNichtZuordnen)
        {
            // The database result is kept and returned after the loop. A sync call is made for
            // every listed employee even when the result is false, and an empty list makes no sync
            // call.
            var retVal = KundeMitarbeiterDB.MitarbeiterKundenNichtZuordnen(kunde, mitarbeiterNichtZuordnen);

            foreach (var item in mitarbeiterNichtZuordnen)
            {
                SyncManager.UpdateZEProjektZuweisung(item.ID, SingletoneUM4.Instance.am.LoggedUser.ID);
            }

            return retVal;
        }
        /// <summary>
        /// Ordnet Mitarbeiter dem Kunden zu.
        /// </summary>
        /// <param name="mitarbeiterZuordnen"> Ausgewählten Mitarbeiter</param>
        public static bool MitarbeiterKundeZuordnen(Kunde kunde, List<Mitarbeiter> mitarbeiterZuordnen)
        {
            // Same order as when removing links: three listed employees give one write followed by
            // three sync calls, each with that employee's ID.
            var retVal = KundeMitarbeiterDB.MitarbeiterKundeZuordnen(kunde, mitarbeiterZuordnen);

            foreach (var item in mitarbeiterZuordnen)
            {
                SyncManager.UpdateZEProjektZuweisung(item.ID, SingletoneUM4.Instance.am.LoggedUser.ID);
            }

            return retVal;
        }
    }
}
