/*
 * Static read-throughs to the global settings held by GlobalCache.Instance, so the first call
 * builds and loads the cache. Values reflect what is cached and reload only after the cache is
 * updated or reset. Nullable settings are passed on unchanged.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Database;
using System;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    public class GlobalService
    {
        public static bool IsZeiterfassungAktiviert()
        {
            return GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktiv;
        }

        public static DateTimeOffset? GetZeiterfassungAktivSeit()
        {
            return GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit;
        }

        public static double? GetMaximallohnGeringfBeschaeftigung()
        {
            return GlobalCache.Instance.GlobaleEinstellungen.MaximallohnGeringfBeschaeftigung;
        }
        public static double? GetMindestlohn()
        {
            return GlobalCache.Instance.GlobaleEinstellungen.Mindestlohn;
        }

        public static int? GetBerechnungsverfAutomPausenabzug()
        {
            return GlobalCache.Instance.GlobaleEinstellungen.BerechnungsverfAutomPausenabzug;
        }
        /// <summary>
        /// The time comes from SyncManager.GetSQLTime, not from the cache or the local clock.
        /// </summary>
        public static DateTimeOffset GetCurrentSQLTime()
        {
            return SyncManager.GetSQLTime();
        }
    }
}
