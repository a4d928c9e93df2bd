using EvroLor.AbsenceManagement;
using EvroLor.Utils;

namespace UMWebModul.LocaleServices
{
    /// <summary>
    /// Status changes of calendar entries made from the web pages.
    /// </summary>
    public static class CalendarEntryServices
    {
        /// <summary>
        /// Gives the entry the status asked for in BeatragtStatus (APPLICATION when none); a new entry (ID 0) is
        /// created first. Returns the entry's ID, 0 when the manager refused the change.
        /// </summary>
        public static ulong ChangeCalendarEntry(CalendarEntry entry, AbsenceManager mgr)
        {
            string message = string.Empty;
            if (entry.ID == 0)
            {
                entry.ID = mgr.SetCalendarEntry(entry, "CREATE", false, ref message);
                if (entry.ID == 0)
                    return 0;
            }
            string status = string.IsNullOrEmpty(entry.BeatragtStatus) ? "APPLICATION" : entry.BeatragtStatus;
            return mgr.SetCalendarEntry(entry, status, false, ref message);
        }
    }
}
