using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Data
{ 
    /// <summary>
    /// Tens separate span kinds: 1x from-to, 2x whole or half days, 3x length in units.
    /// </summary>
    public enum EventTimeTypes
    {
        StartEnd = 11,
        AllDay = 20,
        MorningEntry = 21,
        AfternoonEntry = 22,
        LengthInTimeUnits = 31,
        // Names the callers use; one named here after an existing member is another name for its value.
        TIME = StartEnd,
        FULL_DAY = AllDay,
        EVENT_TIME_WHOLE_DAY = AllDay,
        MORNING = MorningEntry,
        EVENT_TIME_MORNING = MorningEntry,
        AFTERNOON = AfternoonEntry,
        EVENT_TIME_AFTERNOON = AfternoonEntry,
    }

    /// <summary>
    /// Hundreds group absence, modifier, overtime, time-entry and absence-with-target-time classes.
    /// </summary>
    public enum EventClass
    {
        Other = 0,
        BookedLeave = 111,
        Sickness = 121,
        Modifier = 211,
        LegacyOvertime = 311,
        Overtime = 312,
        ZeDays = 411,
        ZeTimeFromTo = 421,
        AbsenceMitSollZeit = 511,
        // Names the callers use; one named here after an existing member is another name for its value.
        OTHER = Other,
        HOLIDAY_ABSENCE = BookedLeave,
        SICK_ABSENCE = Sickness,
        HOLIDYMOD_PRESENCE = Modifier,
        ZE_MOD_ABSENCE_DAYS = ZeDays,
        ZE_MOD_ABSENCE_TIME = ZeTimeFromTo,
        SOLLZEIT_MOD_ABSENCE_TIME = AbsenceMitSollZeit,
    }

}
