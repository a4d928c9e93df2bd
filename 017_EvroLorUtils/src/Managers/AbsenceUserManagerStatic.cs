using System.Collections.Generic;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>The absence users built by the AbsenceManager, cached by ID within the process.</summary>
    public static class AbsenceUserManagerStatic
    {
        private static readonly object _lock = new object();
        private static readonly Dictionary<ulong, AbsenceUser> _cache = new Dictionary<ulong, AbsenceUser>();

        /// <summary>The cached user, or null.</summary>
        public static AbsenceUser GetItem(ulong id)
        {
            lock (_lock)
            {
                AbsenceUser user;
                return _cache.TryGetValue(id, out user) ? user : null;
            }
        }

        /// <summary>Caches the user, replacing an earlier copy with the same ID.</summary>
        public static void AddItem(AbsenceUser user)
        {
            if (user == null)
                return;
            lock (_lock)
            {
                _cache[user.ID] = user;
            }
        }

        /// <summary>Empties the cache.</summary>
        public static void Refresh()
        {
            lock (_lock)
            {
                _cache.Clear();
            }
        }
    }
}
