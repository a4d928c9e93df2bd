using EvroLor.Utils.Data.BL;

namespace EvroLor.Utils
{
    /// <summary>The time tracking caches of this library.</summary>
    public static class DBCache
    {
        /// <summary>
        /// Empties the time tracking caches (time settings, loaded shadow work days); called on
        /// log-off and on a connection change.
        /// </summary>
        public static void ResetZEGlobalcacheDB()
        {
            TimeSettingManagerStatic.Clear();
            HistorischeArbeitszeitManager.Clear();
        }
    }
}
