/*
 * Defines two small entry types. KeyKeyValue pairs two integer keys with a grid cell, and its keys
 * can change only through the constructor or through RowDecreases, which KeyKeyDictionary uses to
 * shift rows. KeyValueValue holds a ulong key with two integers, and its equality compares the key
 * alone.
 */
using System;

namespace Evrolor.Common
{
    public class KeyKeyValue
    {
        public int Key1 { get;
            private set;
        }
        public int Key2 { get; private set; }
        public FlexGridCell_Light Value { get; private set; }

        public KeyKeyValue()
        {
        }
        public KeyKeyValue(int key1, int key2, FlexGridCell_Light value)
        {
            this.Key1 = key1;
            this.Key2 = key2;
            this.Value = value;
        }

        /// <summary>
        /// Sets Key2 to the value passed in. KeyKeyDictionary.RowRemove passes Key2 - 1.
        /// </summary>
        public void RowDecreases(int newKey2)
        {
            this.Key2 = newKey2;
        }
    }

    /// <summary>
    /// Schlüssel mit zwei Werten; verglichen wird nur über den Schlüssel.
    /// </summary>
    public class KeyValueValue : IEquatable<KeyValueValue>
    {
        public ulong Key { get; }
        public int Value1 { get;}
        public int Value2 { get; }
        public KeyValueValue(ulong key, int value1, int value2)
        {
            this.Key = key;
            this.Value1 = value1;
            this.Value2 = value2;
        }
        /// <summary>
        /// Only Key is compared, so (5, 1, 2) equals (5, 3, 4).
        /// </summary>
        public bool Equals(KeyValueValue other)
        {
            return (this.Key == other.Key);
        }
    }
}
