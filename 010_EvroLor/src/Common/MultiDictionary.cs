using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Evrolor.Common
{
    /// <summary>
    /// List-backed collection of KeyValueValue entries. Every lookup scans the whole list, so the
    /// cost grows with Count.
    /// </summary>
    public class MultiDictionary : IEnumerable
    {
        List<KeyValueValue> _list { get; set; } = new List<KeyValueValue>();

        /// <summary>
        /// Returns the number of elements in the Collection
        /// </summary>
        public int Count
        {
            get { return _list.Count; }
        }

        /// <summary>
        /// Add a new key-value-pair to this Collection.
        /// Returns true if the key-value-pair was added else false.
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public bool Add(KeyValueValue o)
        {
            bool success = false;
            // Duplicates are judged by KeyValueValue equality, not by Key alone, so two entries
            // may share a key. Remove, Contains and TryGet then act on the first one.
            if (!_list.Contains(o))
            {
                _list.Add(o);
                success = true;
            }

            return success;
        }

        public void Clear()
        {
            _list.Clear();
        }

        /// <summary>
        /// Removes the element with the key from this Collection. 
        /// Returns true if the element was removed or false if no element with the matching key was found
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public bool Remove(ulong key)
        {
            bool success = false;
            foreach (var o in _list)
            {
                if (o.Key == key)
                {
                    // The break right after removing is required, because continuing the foreach
                    // over the changed list would throw. Only the first entry with the key is
                    // removed.
                    success = _list.Remove(o);
                    break;
                }
            }

            return success;
        }

        /// <summary>
        /// Checks if this Collection contains the requested element.
        /// Returns true if the element is in this Collection else false.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public bool Contains(ulong key)
        {
            bool success = false;
            foreach (var o in _list)
            {
                if (o.Key == key)
                {
                    success = true;
                    break;
                }
            }

            return success;
        }

        /// <summary>
        /// When no key matches, item is left as passed in and false is returned.
        /// </summary>
        public bool TryGet(ulong key, ref KeyValueValue item)
        {
            bool success = false;
            foreach (var o in _list)
            {
                if (o.Key == key)
                {
                    success = true;
                    item = o;
                    break;
                }
            }

            return success;
        }

        public void Sort(MultiDictionaryPropertys sortProperty, ListSortDirection sortDirection = ListSortDirection.Ascending)
        {
            // Replaces the list with a sorted copy. The sort is stable, so entries with equal
            // values keep their order. Any other property value leaves the order unchanged.
            switch (sortProperty)
            {
                case MultiDictionaryPropertys.Key:
                    if (sortDirection == ListSortDirection.Ascending)
                        _list = _list.OrderBy(o => o.Key).ToList();
                    else
                        _list = _list.OrderByDescending(o => o.Key).ToList();
                    break;

                case MultiDictionaryPropertys.Value1:
                    if (sortDirection == ListSortDirection.Ascending)
                        _list = _list.OrderBy(o => o.Value1).ToList();
                    else
                        _list = _list.OrderByDescending(o => o.Value1).ToList();
                    break;

                case MultiDictionaryPropertys.Value2:
                    if (sortDirection == ListSortDirection.Ascending)
                        _list = _list.OrderBy(o => o.Value2).ToList();
                    else
                        _list = _list.OrderByDescending(o => o.Value2).ToList();
                    break;
            }
        }

        /// <summary>
        /// Returns a IEnumerator for the List of KeyValueValues.
        /// </summary>
        /// <returns></returns>
        public IEnumerator GetEnumerator()
        {
            // Adding or removing while an enumeration runs makes it throw on the next step.
            foreach (var item in _list)
            {
                yield return item;
            }
        }
    }
}
