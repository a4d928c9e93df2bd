using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace EvroLor.Utils.Data.BO
{
    /// <summary>A time tracking setting (a row of the TimeSetting table).</summary>
    public class TimeSetting
    {
        public long kontextID { get; set; }
        public int kontextTypID { get; set; }
        public string setting { get; set; }
        public string value { get; set; }
        public DateTimeOffset gueltigVon { get; set; }

        /// <summary>
        /// The value as a number: numbers are stored with the ToString of the current culture
        /// (e.g. net time bounds in hours, "7,5"); the invariant form is accepted as well.
        /// 0 when the value is not a number.
        /// </summary>
        public double valueAsDouble
        {
            get
            {
                double result;
                if (double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, out result))
                    return result;
                if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out result))
                    return result;
                return 0;
            }
        }
    }
}

namespace EvroLor.Utils.Data.BL
{
    using EvroLor.Utils.Data.BO;

    /// <summary>
    /// The time tracking settings of one context (kontextTypID 1 global, 2 employee, 3 department,
    /// as 010's KontextTyp numbers them), cached per context. For each setting the entry valid now
    /// counts: the newest one whose gueltigVon is not in the future.
    /// </summary>
    public static class TimeSettingManagerStatic
    {
        private static readonly object _lock = new object();
        private static readonly Dictionary<string, List<TimeSetting>> _cache = new Dictionary<string, List<TimeSetting>>();

        /// <summary>The settings of the context valid now; refresh reads them from the database again.</summary>
        public static List<TimeSetting> GetList(long kontextID, int kontextTypID, bool refresh)
        {
            string key = kontextTypID + ":" + kontextID;
            lock (_lock)
            {
                List<TimeSetting> list;
                if (refresh || !_cache.TryGetValue(key, out list))
                {
                    list = Load(kontextID, kontextTypID);
                    _cache[key] = list;
                }
                return new List<TimeSetting>(list);
            }
        }

        public static List<TimeSetting> GetList(ulong kontextID, int kontextTypID, bool refresh)
        {
            return GetList((long)kontextID, kontextTypID, refresh);
        }

        /// <summary>One setting of the context; null when the context has no such setting.</summary>
        public static TimeSetting GetItem(long kontextID, int kontextTypID, string setting, bool refresh)
        {
            return GetList(kontextID, kontextTypID, refresh).Find(s => s.setting == setting);
        }

        public static TimeSetting GetItem(ulong kontextID, int kontextTypID, string setting, bool refresh)
        {
            return GetItem((long)kontextID, kontextTypID, setting, refresh);
        }

        /// <summary>Empties the cache.</summary>
        internal static void Clear()
        {
            lock (_lock)
            {
                _cache.Clear();
            }
        }

        private static List<TimeSetting> Load(long kontextID, int kontextTypID)
        {
            DataTable table = Db.Query(
                "SELECT kontextTypID, kontextID, setting, value, gueltigVon FROM TimeSetting " +
                "WHERE kontextID = @kontextID AND kontextTypID = @kontextTypID AND gueltigVon <= @now ORDER BY gueltigVon DESC",
                Db.Param("@kontextID", SqlDbType.BigInt, kontextID),
                Db.Param("@kontextTypID", SqlDbType.Int, kontextTypID),
                Db.Param("@now", SqlDbType.DateTimeOffset, DateTimeOffset.Now));

            var list = new List<TimeSetting>();
            var seen = new HashSet<string>();
            foreach (DataRow row in table.Rows)
            {
                string name = Convert.ToString(row["setting"]);
                // Newest first: the first row of a setting is the one valid now.
                if (!seen.Add(name))
                    continue;
                list.Add(new TimeSetting
                {
                    kontextID = Convert.ToInt64(row["kontextID"]),
                    kontextTypID = Convert.ToInt32(row["kontextTypID"]),
                    setting = name,
                    value = row.IsNull("value") ? null : Convert.ToString(row["value"]),
                    gueltigVon = row["gueltigVon"] is DateTimeOffset ? (DateTimeOffset)row["gueltigVon"] : new DateTimeOffset(Convert.ToDateTime(row["gueltigVon"]))
                });
            }
            return list;
        }
    }
}
