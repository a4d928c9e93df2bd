using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Database
{
    /// <summary>
    /// The calendar data of the absence module, read through its manager (SingletoneUM4).
    /// </summary>
    public class CalendarEntryDB
    {
        /// <summary>
        /// All calendar entry types, sorted by name as the absence manager lists them.
        /// </summary>
        public static CalendarEntryTypeList GetCalendarEntryTypes()
        {
            return SingletoneUM4.Instance.am.GetCalendarEntryTypes();
        }
    }
}
