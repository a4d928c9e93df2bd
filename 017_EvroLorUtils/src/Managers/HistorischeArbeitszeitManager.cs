using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// The work-day shadow table (WorkDaysShadowNew: userID, datum, isWorkDay) that holds the
    /// historical work days, and the global switches around it. The switches are global
    /// parameters: WORKDAYSHADOW_ISAKTIVIERT, SHADOWTABELLE_IS_ON and SHIFT_MODULE ("1" or
    /// "true" is on), WORKDAYSHADOW_GEFUELLTE_ERSTESDATUM / _LETZTESDATUM (the filled range).
    /// The bool argument of each switch reads the parameter from the database again.
    /// </summary>
    public static class HistorischeArbeitszeitManager
    {
        private static readonly object _lock = new object();

        /// <summary>The shadow days of the user and range last loaded by RefreshHistorischeArbeitszeitCache; null before.</summary>
        public static List<WorkDayShadow> HistorischeArbeitszeitCache { get; private set; }

        public static bool IsShadowTabelleAktiviert(bool refresh)
        {
            return IsOn("WORKDAYSHADOW_ISAKTIVIERT", refresh);
        }

        public static bool ShadowTabelleIsON(bool refresh)
        {
            return IsOn("SHADOWTABELLE_IS_ON", refresh);
        }

        public static bool IsSchichtenModulAktiv(bool refresh)
        {
            return IsOn("SHIFT_MODULE", refresh);
        }

        /// <summary>First day the shadow table is filled for; null when not set.</summary>
        public static DateTime? ShadowTabelleStartDate(bool refresh)
        {
            return DateParameter("WORKDAYSHADOW_GEFUELLTE_ERSTESDATUM", refresh);
        }

        /// <summary>End of the filled range (exclusive for IsWorkDay); null when not set.</summary>
        public static DateTime? ShadowTabelleEndDate(bool refresh)
        {
            return DateParameter("WORKDAYSHADOW_GEFUELLTE_LETZTESDATUM", refresh);
        }

        /// <summary>Loads the shadow days of the user from startDate to endDate (both included) into the cache.</summary>
        public static void RefreshHistorischeArbeitszeitCache(ulong userId, DateTime startDate, DateTime endDate)
        {
            DataTable table = Db.Query(
                "SELECT datum, isWorkDay FROM WorkDaysShadowNew WHERE userID = @userID AND datum >= @start AND datum <= @end ORDER BY datum",
                Db.Param("@userID", SqlDbType.BigInt, (long)userId),
                Db.Param("@start", SqlDbType.DateTime, startDate),
                Db.Param("@end", SqlDbType.DateTime, endDate));

            var list = new List<WorkDayShadow>();
            foreach (DataRow row in table.Rows)
                list.Add(new WorkDayShadow { DayDate = Convert.ToDateTime(row["datum"]), IsWorkDay = Convert.ToBoolean(row["isWorkDay"]) });

            lock (_lock)
            {
                HistorischeArbeitszeitCache = list;
            }
        }

        /// <summary>Drops the loaded shadow days.</summary>
        internal static void Clear()
        {
            lock (_lock)
            {
                HistorischeArbeitszeitCache = null;
            }
        }

        private static bool IsOn(string parameter, bool refresh)
        {
            string value = (GlobalParameterManager.GetItem(parameter, refresh).value ?? string.Empty).Trim();
            return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
        }

        private static DateTime? DateParameter(string parameter, bool refresh)
        {
            string value = GlobalParameterManager.GetItem(parameter, refresh).value;
            DateTime result;
            if (DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, out result) ||
                DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.None, out result))
                return result;
            return null;
        }
    }
}
