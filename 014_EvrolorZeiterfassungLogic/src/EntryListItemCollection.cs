/*
 * Holds EntryListItemObject rows in an ObservableCollection, which raises change notifications
 * whenever items are added, removed, moved or replaced.
 */
using System.Collections.ObjectModel;

namespace Evrolor.Zeiterfassung.Logic
{
    public class EntryListItemCollection : ObservableCollection<EntryListItemObject>
    {


        /// <summary>
        /// Default ctor.
        /// </summary>
        public EntryListItemCollection() : base()
        {

        }
    }
}
