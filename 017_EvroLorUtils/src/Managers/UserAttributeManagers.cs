using System;
using System.Collections.Generic;
using System.Data;
using EvroLor.Utils.Data.BO;
using EvroLor.Utils.Data.DAL;

namespace EvroLor.Utils.Data.BO
{
    /// <summary>A user's attribute with its value (a row of the stored procedure GetUserAttributes).</summary>
    public class UserAttributeCache
    {
        public int userAttributeID { get; set; }
        public ulong userID { get; set; }
        public bool locked { get; set; }
        public string userAttributeName { get; set; } = string.Empty;
        public string userAttribute { get; set; } = string.Empty;
        public string value { get; set; } = string.Empty;
        public int predefinedCount { get; set; }
    }

    /// <summary>A predefined value of an attribute (table UserAttributePredefinedValue).</summary>
    public class UserAttributePredefinedCache
    {
        public int userAttributePredefindedValueId { get; set; }
        public int userAttributeID { get; set; }
        public string predefinedValue { get; set; } = string.Empty;
        public string translatedValue { get; set; } = string.Empty;
    }
}

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// The user attributes with their values, cached per user and locked flag (in the language of
    /// Contect.Language).
    /// </summary>
    public static class UserAttributeManagerStatic
    {
        private static readonly object _lock = new object();
        private static readonly Dictionary<string, List<UserAttributeCache>> _cache = new Dictionary<string, List<UserAttributeCache>>();

        /// <summary>The attributes of the user with this locked flag; refresh reads them again.</summary>
        public static List<UserAttributeCache> GetSubList(ulong userId, bool locked, bool refresh)
        {
            string key = userId + ":" + locked;
            lock (_lock)
            {
                List<UserAttributeCache> list;
                if (refresh || !_cache.TryGetValue(key, out list))
                {
                    list = Load(userId, locked);
                    _cache[key] = list;
                }
                return new List<UserAttributeCache>(list);
            }
        }

        /// <summary>
        /// Stores the value of the attribute for the user. The value arrives escaped for a SQL
        /// literal (quotes doubled) and is stored unescaped.
        /// </summary>
        public static bool Save(ulong userId, int attributeId, string escapedValue)
        {
            string value = Unescape(escapedValue);
            try
            {
                Db.Execute(
                    "IF EXISTS (SELECT 1 FROM User_has_UserAttribute WHERE userID = @userID AND userAttributeID = @attributeID) " +
                    "UPDATE User_has_UserAttribute SET value = @value WHERE userID = @userID AND userAttributeID = @attributeID " +
                    "ELSE INSERT INTO User_has_UserAttribute (userID, userAttributeID, value) VALUES (@userID, @attributeID, @value)",
                    Db.Param("@userID", SqlDbType.BigInt, (long)userId),
                    Db.Param("@attributeID", SqlDbType.Int, attributeId),
                    Db.Param("@value", SqlDbType.NVarChar, value));
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "UserAttributeManagerStatic.Save " + attributeId);
                return false;
            }
            UpdateCache(userId, a => a.userAttributeID == attributeId, value);
            return true;
        }

        /// <summary>
        /// Stores the value of the attribute with this name (column userAttribute); false when
        /// there is no such attribute.
        /// </summary>
        public static bool Save(ulong userId, string attributeName, string escapedValue)
        {
            DataTable table = Db.Query("SELECT userAttributeID FROM UserAttribute WHERE userAttribute = @name",
                Db.Param("@name", SqlDbType.NVarChar, attributeName));
            if (table.Rows.Count == 0)
                return false;
            return Save(userId, Convert.ToInt32(table.Rows[0][0]), escapedValue);
        }

        /// <summary>Empties the cache.</summary>
        public static void Refresh()
        {
            lock (_lock)
            {
                _cache.Clear();
            }
        }

        internal static string Unescape(string escaped)
        {
            return escaped == null ? null : escaped.Replace("''", "'");
        }

        private static void UpdateCache(ulong userId, Predicate<UserAttributeCache> match, string value)
        {
            lock (_lock)
            {
                foreach (bool locked in new[] { false, true })
                {
                    List<UserAttributeCache> list;
                    if (_cache.TryGetValue(userId + ":" + locked, out list))
                    {
                        UserAttributeCache item = list.Find(match);
                        if (item != null)
                            item.value = value ?? string.Empty;
                    }
                }
            }
        }

        private static List<UserAttributeCache> Load(ulong userId, bool locked)
        {
            DataTable table = Db.Procedure("GetUserAttributes",
                Db.Param("@lang", SqlDbType.NVarChar, Contect.Language ?? "de"),
                Db.Param("@userID", SqlDbType.BigInt, (long)userId),
                Db.Param("@locked", SqlDbType.Bit, locked));

            var list = new List<UserAttributeCache>();
            foreach (DataRow row in table.Rows)
            {
                list.Add(new UserAttributeCache
                {
                    userAttributeID = Convert.ToInt32(row["userAttributeID"]),
                    userID = userId,
                    locked = !row.IsNull("locked") && Convert.ToBoolean(row["locked"]),
                    userAttributeName = row.IsNull("userAttributeName") ? string.Empty : Convert.ToString(row["userAttributeName"]),
                    userAttribute = row.IsNull("userAttribute") ? string.Empty : Convert.ToString(row["userAttribute"]),
                    value = row.IsNull("value") ? string.Empty : Convert.ToString(row["value"]),
                    predefinedCount = row.IsNull("predefinedCount") ? 0 : Convert.ToInt32(row["predefinedCount"])
                });
            }
            return list;
        }
    }

    /// <summary>The predefined values of the attributes, cached per attribute (language of Contect.Language).</summary>
    public static class UserAttributePredefinedManagerStatic
    {
        private static readonly object _lock = new object();
        private static readonly Dictionary<int, List<UserAttributePredefinedCache>> _cache = new Dictionary<int, List<UserAttributePredefinedCache>>();

        public static List<UserAttributePredefinedCache> GetSubList(int attributeId)
        {
            lock (_lock)
            {
                List<UserAttributePredefinedCache> list;
                if (!_cache.TryGetValue(attributeId, out list))
                {
                    list = Load(attributeId);
                    _cache[attributeId] = list;
                }
                return new List<UserAttributePredefinedCache>(list);
            }
        }

        private static List<UserAttributePredefinedCache> Load(int attributeId)
        {
            DataTable table = Db.Query(
                "SELECT userAttributePredefinedValueID, userAttributeID, predefinedValue, " +
                "CASE WHEN @lang = 'de' THEN ISNULL(predefinedValue_DE, predefinedValue) ELSE predefinedValue END AS translatedValue " +
                "FROM UserAttributePredefinedValue WHERE userAttributeID = @attributeID ORDER BY predefinedValue",
                Db.Param("@lang", SqlDbType.NVarChar, Contect.Language ?? "de"),
                Db.Param("@attributeID", SqlDbType.Int, attributeId));

            var list = new List<UserAttributePredefinedCache>();
            foreach (DataRow row in table.Rows)
            {
                list.Add(new UserAttributePredefinedCache
                {
                    userAttributePredefindedValueId = Convert.ToInt32(row["userAttributePredefinedValueID"]),
                    userAttributeID = Convert.ToInt32(row["userAttributeID"]),
                    predefinedValue = row.IsNull("predefinedValue") ? string.Empty : Convert.ToString(row["predefinedValue"]),
                    translatedValue = row.IsNull("translatedValue") ? string.Empty : Convert.ToString(row["translatedValue"])
                });
            }
            return list;
        }
    }
}
