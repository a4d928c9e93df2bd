using System;
using System.Collections.Generic;

namespace EvroLor.Utils
{
    /// <summary>
    /// Values by name, as the settings and report calls return them (column values, time spans,
    /// a report object ...); callers cast what Value returns. The first value added under a name
    /// stays; a later Add with the same name is ignored.
    /// </summary>
    [Serializable]
    public class StringHashMap
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public void Add(string key, object value)
        {
            if (!_values.ContainsKey(key))
                _values.Add(key, value);
        }

        public bool ContainsKey(string key)
        {
            return _values.ContainsKey(key);
        }

        /// <summary>The value as it was added; null when the name is not there.</summary>
        public object Value(string key)
        {
            object value;
            return _values.TryGetValue(key, out value) ? value : null;
        }

        public IEnumerable<string> GetKeys()
        {
            return _values.Keys;
        }
    }
}
