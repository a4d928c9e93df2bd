namespace EvroLor.Utils
{
    /// <summary>
    /// A StringHashMap read as text, for maps whose values are strings (the setting rows read by
    /// name): Value gives the text, or null when the name is missing or its value is not text
    /// (a NULL column comes as DBNull and reads as null).
    /// </summary>
    public class StringHashMapText
    {
        private readonly StringHashMap _map;

        public StringHashMapText(StringHashMap map)
        {
            _map = map ?? new StringHashMap();
        }

        public bool ContainsKey(string key)
        {
            return _map.ContainsKey(key);
        }

        public string Value(string key)
        {
            return _map.Value(key) as string;
        }
    }
}
