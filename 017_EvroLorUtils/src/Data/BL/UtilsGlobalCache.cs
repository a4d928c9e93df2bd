using System;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// Process-wide counters. They only grow; nothing resets them.
    /// </summary>
    public static class UtilsGlobalCache
    {
        /// <summary>
        /// Number of AbsenceManager instances created in this process.
        /// </summary>
        public static int amInstancesCounter;

        /// <summary>
        /// Number of timed calls and their summed duration (GetCalendarEntriesYearsList).
        /// </summary>
        public static int counttest;
        public static TimeSpan timetest;
    }
}
