using EvroLor.Utils;


namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Hundreds classify the issue: 1xx check-ins, 2xx working time, 3xx day type, 4xx missing or
    /// outside stamps, 5xx pending.
    /// </summary>
    public enum TimeTableDayIssue
    {
        None = 0,

        MultipleChecksOnDay = 111,

        MaximumWorkTimeExceeded = 211,

        MinimumWorkdayDistanceNotSatisfied = 221,

        PlannedWorkTimeNotReached = 231,

        InsufficientPauseTime = 241,
        CoreTimeNotSatisfied = 252,

        NoEntriesOnWorkDay = 311,
        EntriesOnWorkFreeDay = 312,

        MissingCheckOut = 411,

        OutsideCoreTime = 451,
        IsPanding = 501
    }
}
