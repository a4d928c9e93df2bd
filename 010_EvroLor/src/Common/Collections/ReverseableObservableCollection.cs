/*
 * Observable collection that can reverse its items in place by moving the last item forward to
 * each index in turn.
 */
using System.Collections.ObjectModel;

namespace Evrolor.Common.Collections
{
    public class ReverseableObservableCollection<T> : ObservableCollection<T>
    {
        private void Reverse()
        {
            for (int i = 0; i < Count; i++)
            {
                Move((Count - 1), i);
            }
        }
    }
}
