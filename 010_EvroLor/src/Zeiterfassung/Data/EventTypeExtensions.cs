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
        LengthInTimeUnits = 31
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
        AbsenceMitSollZeit = 511         
    }

}
