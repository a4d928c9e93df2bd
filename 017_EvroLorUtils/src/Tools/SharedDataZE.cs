namespace EvroLor.Utils.Data.Tools
{
    /// <summary>
    /// Values the time tracking logic hands to the desktop client within the process.
    /// </summary>
    public static class SharedDataZE
    {
        /// <summary>
        /// The message of the last automatic net time correction of a "going" stamp; the client
        /// shows it once and empties it.
        /// </summary>
        public static string NettoZeitKorrektur { get; set; } = string.Empty;

        /// <summary>The time type of the last stamp seen by the net time correction (0 or 1: no project type).</summary>
        public static long TimeTableTypeID { get; set; }
    }
}
