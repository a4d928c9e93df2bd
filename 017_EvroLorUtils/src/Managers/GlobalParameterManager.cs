using System;
using System.Collections.Generic;
using System.Data;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>A row of the GlobalParameter table.</summary>
    public class GlobalParameter
    {
        public string parameter { get; set; }
        public string value { get; set; }
    }

    /// <summary>
    /// The global parameters (table GlobalParameter), kept in a process-wide cache that is filled
    /// from the whole table on first use.
    /// </summary>
    public static class GlobalParameterManager
    {
        private static readonly object _lock = new object();
        private static Dictionary<string, GlobalParameter> _cache;

        /// <summary>
        /// Whether the AbsenceManager serves its reads from the Utils caches. No setting turns them
        /// on, so the switch is off: the AbsenceManager reads and writes the database itself, and
        /// the members that only its cache branches call reject the call.
        /// </summary>
        public static bool DataCacheOnOff()
        {
            return false;
        }

        /// <summary>Thrown by the members that only the AbsenceManager's cache branches call.</summary>
        internal static NotSupportedException CacheIsOff()
        {
            return new NotSupportedException("The data cache is off (GlobalParameterManager.DataCacheOnOff).");
        }

        /// <summary>
        /// The parameter from the cache; refresh reads it from the database first. A parameter
        /// that does not exist comes back with an empty value (as AbsenceManager's database path
        /// gives it).
        /// </summary>
        public static GlobalParameter GetItem(string parameter, bool refresh)
        {
            lock (_lock)
            {
                EnsureLoaded();
                if (refresh)
                    ReloadItem(parameter);

                GlobalParameter item;
                if (parameter != null && _cache.TryGetValue(parameter, out item))
                    return new GlobalParameter { parameter = item.parameter, value = item.value };

                return new GlobalParameter { parameter = parameter, value = string.Empty };
            }
        }

        /// <summary>The parameter as stored now (read from the database).</summary>
        public static GlobalParameter GetGlobalParameter(string parameter)
        {
            return GetItem(parameter, true);
        }

        /// <summary>Called only while DataCacheOnOff is on.</summary>
        public static bool Save(GlobalParameter globalParameter)
        {
            throw CacheIsOff();
        }

        /// <summary>Empties the cache; the next read loads the table again.</summary>
        public static void Refresh()
        {
            lock (_lock)
            {
                _cache = null;
            }
        }

        private static void EnsureLoaded()
        {
            if (_cache != null)
                return;

            var cache = new Dictionary<string, GlobalParameter>();
            foreach (DataRow row in Db.Query("SELECT parameter, value FROM GlobalParameter").Rows)
            {
                string name = Convert.ToString(row["parameter"]);
                cache[name] = new GlobalParameter { parameter = name, value = row.IsNull("value") ? string.Empty : Convert.ToString(row["value"]) };
            }
            _cache = cache;
        }

        private static void ReloadItem(string parameter)
        {
            if (parameter == null)
                return;

            DataTable table = Db.Query("SELECT parameter, value FROM GlobalParameter WHERE parameter = @parameter",
                Db.Param("@parameter", SqlDbType.NVarChar, parameter));
            if (table.Rows.Count == 0)
            {
                _cache.Remove(parameter);
                return;
            }
            DataRow row = table.Rows[0];
            _cache[parameter] = new GlobalParameter { parameter = parameter, value = row.IsNull("value") ? string.Empty : Convert.ToString(row["value"]) };
        }
    }
}
