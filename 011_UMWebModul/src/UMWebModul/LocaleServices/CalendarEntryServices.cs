using System.Collections.Generic;
using System.Web;
using EvroLor.AbsenceManagement;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Logic;

namespace UMWebModul.LocaleServices
{
    /// <summary>
    /// Status changes of calendar entries made from the web pages.
    /// </summary>
    public static class CalendarEntryServices
    {
        /// <summary>
        /// Gives the entry the status asked for in BeatragtStatus (APPLICATION when none). A new entry (ID 0) replaces
        /// the entries of its type that it overlaps, which the request check left in the session under
        /// "EntrysForCancel": each is cancelled through the manager (or its cancellation applied for, as the manager
        /// decides), the session's replacement flags are cleared, then the new entry is created as the request form
        /// creates one. Returns the entry's ID, 0 when the manager refused the change.
        /// </summary>
        public static ulong ChangeCalendarEntry(CalendarEntry entry, AbsenceManager mgr)
        {
            string message = string.Empty;
            bool exceeds = false, created = entry.ID == 0;
            if (created)
            {
                var session = HttpContext.Current.Session;
                foreach (CalendarEntry replaced in session["EntrysForCancel"] as List<CalendarEntry> ?? new List<CalendarEntry>())
                {
                    mgr.SetCalendarEntry(replaced, mgr.CheckIfCancelOrCancelApplication(replaced), false, ref message);
                    SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(replaced);
                }
                session["EntrysForCancel"] = null;
                session["EntryIsReplaced"] = null;
                exceeds = session["_exceeds"] as bool? ?? false;

                entry = mgr.HalbTagZEEntryPrufen(entry);
                entry.ID = mgr.SetCalendarEntry(entry, "CREATE", false, ref message, false);
                if (entry.ID == 0)
                    return 0;
            }
            string status = string.IsNullOrEmpty(entry.BeatragtStatus) ? "APPLICATION" : entry.BeatragtStatus;
            ulong id = mgr.SetCalendarEntry(entry, status, false, ref message, exceeds);
            if (created)
                SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoNachCalEntry(entry);
            return id;
        }
    }
}
