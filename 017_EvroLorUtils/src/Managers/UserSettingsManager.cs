using System;
using System.Collections.Generic;
using System.Data;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// The per-user settings (table UserSetting: userID, setting, value), cached per user: a
    /// user's settings are read together on first use.
    /// </summary>
    public static class UserSettingsManager
    {
        private static readonly object _lock = new object();
        private static readonly Dictionary<ulong, Dictionary<string, string>> _cache = new Dictionary<ulong, Dictionary<string, string>>();

        /// <summary>The stored value; an empty string when the user has no such setting.</summary>
        public static string GetUserSettings(ulong userId, string setting)
        {
            if (setting == null)
                return string.Empty;

            lock (_lock)
            {
                Dictionary<string, string> settings;
                if (!_cache.TryGetValue(userId, out settings))
                {
                    settings = Load(userId);
                    _cache[userId] = settings;
                }

                string value;
                return settings.TryGetValue(setting, out value) ? value : string.Empty;
            }
        }

        /// <summary>Puts a value just stored into the cache (the caller wrote it to the database).</summary>
        public static void RefreshItem(ulong userId, string setting, string value)
        {
            if (setting == null)
                return;

            lock (_lock)
            {
                Dictionary<string, string> settings;
                if (_cache.TryGetValue(userId, out settings))
                    settings[setting] = value ?? string.Empty;
            }
        }

        /// <summary>Empties the cache (log-off, connection change).</summary>
        public static void Reset()
        {
            lock (_lock)
            {
                _cache.Clear();
            }
        }

        private static Dictionary<string, string> Load(ulong userId)
        {
            var settings = new Dictionary<string, string>(StringComparer.Ordinal);
            DataTable table = Db.Query("SELECT setting, value FROM UserSetting WHERE userID = @userID",
                Db.Param("@userID", SqlDbType.BigInt, (long)userId));
            foreach (DataRow row in table.Rows)
                settings[Convert.ToString(row["setting"])] = row.IsNull("value") ? string.Empty : Convert.ToString(row["value"]);
            return settings;
        }
    }
}
