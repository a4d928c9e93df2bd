/*
 * Looks up time types, caching single types by id in the shared GlobalCache, and filters a user's
 * allowed time-table types by the customer's assigned articles. Lookups of a single type go to the
 * cache first and to the database only on a miss. The user lists are read from the database on
 * every call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;

namespace Evrolor.Zeiterfassung.Logic.Service
{
	public class ZeitTypService
	{
        /// <summary>
        /// As below, without a locale.
        /// </summary>
        public static ZeitTyp ErmittleZeittyp(int zeittypId)
        {
            return ErmittleZeittyp(zeittypId, null);
        }

        public static ZeitTyp ErmittleZeittyp(int zeittypId, string locale)
        {
            // The cache lookup matches on Id alone, so a cached type is returned whatever locale
            // is passed. The locale reaches the database only on a miss.
            if (GlobalCache.Instance.ZeitTyps.Any(z => z.Id == zeittypId))
            {
                return GlobalCache.Instance.ZeitTyps.Find(z => z.Id == zeittypId);
            }

            ZeitTyp zeitTyp = ZeitTypDB.ErmittleZeittypMitId(zeittypId, locale);
            // Whatever the database returns is added to the shared cache, so later calls for the
            // same id skip the database.
            GlobalCache.Instance.ZeitTyps.Add(zeitTyp);
            return zeitTyp;
        }
		public static IEnumerable<TimeTableType> GetTimeTypes4ActUser(ulong kundeId, ulong? userId = null)
		{
            if (userId == null)
            {
                // With no userId given, the logged-in employee's types are used.
                userId = LoginDB.ErmittleEingeloggtenMitarbeiter().ID;
            }

            Kunde kunde = null;
            if (kundeId > 0)
            {
                kunde = KundenDB.GetKunde(kundeId);
            }

            List<TimeTableType> zeitArten = new List<TimeTableType>();
            List<TimeTableType> zeitTypenUser = ZeitTypDB.GetTimeTypes4ActUser(userId.Value).ToList();
            if (kunde != null)
            {
                // Keeps the customer's assigned articles, in the customer's order, that also
                // appear in the user's list. Contains compares the entries with their Equals
                // method.
                foreach (Artikel artikel in KundeTypDB.ErmittleKundenZugeordneteType(kunde).ToList())
                {
                    if (zeitTypenUser.Contains(artikel))
                    {
                        zeitArten.Add(artikel);
                    }
                }
            }
            else
            {
                // When there is no customer (kundeId 0, or GetKunde gave null), the user's full
                // list is returned unfiltered.
                return zeitTypenUser;
            }
            return zeitArten;
        }

        public static IEnumerable<TimeTableType> GetTimeTypes4User(ulong userId)
        {
            return ZeitTypDB.GetTimeTypes4User(userId);
        }
    }
}
