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
        IsPanding = 501,
        // Names the callers use; one named here after an existing member is another name for its value.
        WorkdayMultipleTimes = MultipleChecksOnDay,
        ErrorOverMaximumWorkTimeWithEnd = MaximumWorkTimeExceeded,
        Max_Arbeitszeit_ueberschritten = MaximumWorkTimeExceeded,
        WarningMinimumWorkdayDistanceNotSatisfied = MinimumWorkdayDistanceNotSatisfied,
        ErrorPlannedWorkTimeNotReached = PlannedWorkTimeNotReached,
        WarningInsufficientPauseTime = InsufficientPauseTime,
        WarningCoreTimeNotSatisfied = CoreTimeNotSatisfied,
        ErrorNoEntriesOnWorkDay = NoEntriesOnWorkDay,
        ErrorEntriesOnWorkFreeDay = EntriesOnWorkFreeDay,
        ErrorMissingEnd = MissingCheckOut,
        OpenJustifications = IsPanding,
        // Further names the callers use, each with a value of its own.
        MissingCheckIn = 412,
        ZuViel = 212,
        ZuWenig = 232,
        FutureTime = 601,
        IllegalCheckIn = 602,
        AnzahlTage = 611,
        EinProjBewWeniger24Std = 621,
        MehrAnzahlProjBew = 622,
    }
}
