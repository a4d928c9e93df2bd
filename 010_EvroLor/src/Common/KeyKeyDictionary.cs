/*
 * Stores grid cells sparsely as a plain list of KeyKeyValue entries, each addressed by two integer
 * keys, where Key2 is the row. Every lookup is a linear scan. Add does not check for duplicates,
 * so two entries can share the same keys, and Remove, Contains and TryGet then act only on the
 * first match in list order. Sort rebuilds the list and so changes which match comes first.
 * RowRemove deletes a row and shifts the later rows up through KeyKeyValue.RowDecreases.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Evrolor.Common
{
    public class KeyKeyDictionary
    {
        /// <summary>
        /// Ein einfaches Objekt mit List. Operationen (mit LINQ-Abfrage) erfolgen 
        /// durch Schlüsselwerte. 
        /// </summary>
        private List<KeyKeyValue> _list { get; set; } = new List<KeyKeyValue>();

        public void Add(KeyKeyValue o)
        {
            _list.Add(o);
        }
        public void Clear()
        {
            _list.Clear();
        }

        /// <summary>
        /// Entfernt alle Einträge der Zeile und rückt die folgenden Zeilen um eins nach oben.
        /// </summary>
        /// <param name="row">Zeile (Key2)</param>
        public void RowRemove(int row)
        {
            // Matches are collected first and removed afterwards, because removing from a List
            // while enumerating it throws InvalidOperationException.
            List<KeyKeyValue> localList = new List<KeyKeyValue>();
            foreach (KeyKeyValue item in _list)
            {
                if (item.Key2 == row)
                {
                    localList.Add(item);
                }
            }

            foreach (KeyKeyValue item in localList)
            {
                _list.Remove(item);
            }

            // Every entry below the removed row moves up by one. For rows 1 to 4, removing row 2
            // turns row 3 into 2 and row 4 into 3, and row 1 is untouched. Later rows are shifted
            // even when the given row had no entries.
            foreach (KeyKeyValue item in _list)
            {
                if (item.Key2 > row)
                {
                    item.RowDecreases(item.Key2 - 1);
                }
            }
        }

        public bool Remove(int key1, int key2)
        {
            bool removed = false;
            foreach (KeyKeyValue item in _list)
            {
                if (item.Key1 == key1 && item.Key2 == key2)
                {
                    // Removing inside the foreach is possible only because the loop breaks at
                    // once, so the enumerator never advances over the changed list.
                    removed = _list.Remove(item);
                    break;
                }
                
            }

            return removed;
        }

        public bool Contains(int key1, int key2)
        {
            bool contain = false;
            foreach (KeyKeyValue item in _list)
            {
                if (item.Key1 == key1 && item.Key2 == key2)
                {
                    contain = true;
                    break;
                }
            }

            return contain;
        }

        /// <summary>
        /// If no entry matches, the ref argument is left as the caller passed it and the method
        /// returns false.
        /// </summary>
        public bool TryGet(int key1, int key2, ref FlexGridCell_Light item)
        {
            bool gefunden = false;
            foreach (KeyKeyValue _item in _list)
            {
                if (_item.Key1 == key1 && _item.Key2 == key2)
                {
                    gefunden = true;
                    item = _item.Value;
                    break;
                }
            }

            return gefunden;
        }
        /// <summary>
        /// Sortierung nach der angegebenen Eigenschaft
        /// </summary>
        /// <param name="sortProperty"></param>
        /// <param name="sortDirection"></param>
        public void Sort(KeyKeyDictionaryPropertys sortProperty, ListSortDirection sortDirection = ListSortDirection.Ascending)
        {
            // Each branch replaces _list with a newly ordered list. OrderBy is stable, so entries
            // with equal keys keep their previous relative order.
            switch (sortProperty)
            {
                case KeyKeyDictionaryPropertys.Key1Key2:
                    if (sortDirection == ListSortDirection.Ascending)
                    {
                        _list = _list
                            .OrderBy(o => o.Key1)
                            .ThenBy(o => o.Key2).ToList();
                    }
                    else
                    {
                        _list = _list
                            .OrderByDescending(o => o.Key1)
                            .ThenByDescending(o => o.Key2).ToList();
                    }
                    break;
                case KeyKeyDictionaryPropertys.Key2Key1:
                    if (sortDirection == ListSortDirection.Ascending)
                    {
                        _list = _list
                            .OrderBy(o => o.Key2)
                            .ThenBy(o => o.Key1).ToList();
                    }
                    else
                    {
                        _list = _list
                            .OrderByDescending(o => o.Key2)
                            .ThenByDescending(o => o.Key1).ToList();
                    }
                    break;
                case KeyKeyDictionaryPropertys.Value:
                    if (sortDirection == ListSortDirection.Ascending)
                    {
                        // An entry with a null Value sorts by a null string, and the default
                        // string comparer places null first in ascending order.
                        _list = _list
                            .OrderBy(o => o.Value?.InternalString).ToList();
                    }
                    else
                    {
                        _list = _list
                           .OrderByDescending(o => o.Value?.InternalString).ToList();
                    }
                    break;

                // Any other enum value leaves the order unchanged.
                default:
                    break;
            }
        }
    }
}
