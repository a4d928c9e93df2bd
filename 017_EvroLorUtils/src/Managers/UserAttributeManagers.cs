using System.Collections.Generic;
using EvroLor.Utils.Data.BO;

namespace EvroLor.Utils.Data.BO
{
    /// <summary>A user's attribute with its value, as the AbsenceManager's cache branch reads it.</summary>
    public class UserAttributeCache
    {
        public int userAttributeID { get; set; }
        public bool locked { get; set; }
        public string userAttributeName { get; set; } = string.Empty;
        public string userAttribute { get; set; } = string.Empty;
        public string value { get; set; } = string.Empty;
        public int predefinedCount { get; set; }
    }

    /// <summary>A predefined value of an attribute, as the AbsenceManager's cache branch reads it.</summary>
    public class UserAttributePredefinedCache
    {
        public int userAttributePredefindedValueId { get; set; }
        public string predefinedValue { get; set; } = string.Empty;
        public string translatedValue { get; set; } = string.Empty;
    }
}

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// The user attributes with their values for the AbsenceManager's cache branches; the data
    /// cache is off (GlobalParameterManager.DataCacheOnOff), so nothing is cached.
    /// </summary>
    public static class UserAttributeManagerStatic
    {
        /// <summary>Called only while DataCacheOnOff is on.</summary>
        public static List<UserAttributeCache> GetSubList(ulong userId, bool locked, bool refresh)
        {
            throw GlobalParameterManager.CacheIsOff();
        }

        /// <summary>Called only while DataCacheOnOff is on.</summary>
        public static bool Save(ulong userId, int attributeId, string escapedValue)
        {
            throw GlobalParameterManager.CacheIsOff();
        }

        /// <summary>Called only while DataCacheOnOff is on.</summary>
        public static bool Save(ulong userId, string attributeName, string escapedValue)
        {
            throw GlobalParameterManager.CacheIsOff();
        }

        /// <summary>Empties the cache: there is none to empty.</summary>
        public static void Refresh()
        {
        }
    }

    /// <summary>The predefined values of the attributes for the AbsenceManager's cache branches.</summary>
    public static class UserAttributePredefinedManagerStatic
    {
        /// <summary>Called only while DataCacheOnOff is on.</summary>
        public static List<UserAttributePredefinedCache> GetSubList(int attributeId)
        {
            throw GlobalParameterManager.CacheIsOff();
        }
    }
}
