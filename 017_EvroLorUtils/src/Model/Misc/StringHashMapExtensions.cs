using System;

namespace EvroLor.Utils
{
    public static class StringHashMapExtensions
    {
        /// <summary>
        /// The value stored under the name of the enum member (e.g. the report texts keyed by
        /// MonatsberichtConst or BerichtLang); null when that name is not there.
        /// </summary>
        public static object Value(this StringHashMap map, Enum key)
        {
            return map.Value(key.ToString());
        }

        /// <summary>Adds the value under the name of the enum member (see Value).</summary>
        public static void Add(this StringHashMap map, Enum key, object value)
        {
            map.Add(key.ToString(), value);
        }
    }
}
