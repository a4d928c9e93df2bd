using EvroLor.Utils;


namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// Entry issues use the 4xx band, so their numbers sit apart from the day-level issues.
    /// </summary>
    public enum TimeTableIssue
    {
        None = 0,

        MissingStart = 411,
        MissingEnd = 412,

        InvalidStart = 421, 
        InvalidEnd = 422,

        /// <summary>
        /// Mind. ein Projektzuordnung in der Zeitspanne passt nicht zu jemand anderem Projektzuordnung
        /// </summary>
        MismatchingProjectAssignments = 431,

        /// <summary>
        /// Mind. ein Kundenzuordnung in der Zeitspanne passt nicht zu jemand anderem Kundenzuordnung
        /// </summary>
        MismatchingCustomerAssignments = 432,

        /// <summary>
        /// OutsideCoreTime is 451 here and in TimeTableDayIssue, yet the two enums are separate
        /// types.
        /// </summary>
        OutsideOfWorkDay = 441,
        OutsideCoreTime = 451,
        // Names the callers use; one named here after an existing member is another name for its value.
        ErrorMissingStart = MissingStart,
        HasNoMatchingStartStamp = MissingStart,
        ErrorMissingEnd = MissingEnd,
        HasNoMatchingEndStamp = MissingEnd,
        ErrorInvalidStart = InvalidStart,
        ErrorInvalidEnd = InvalidEnd,
        StartAndEndHaveDifferentProjects = MismatchingProjectAssignments,
        StartAndEndHaveDifferentCustomers = MismatchingCustomerAssignments,
        ErrorOutsideOfWorkDay = OutsideOfWorkDay,
        IsNotInWorkTime = OutsideOfWorkDay,
        WarningOutsideCoreTime = OutsideCoreTime,
        KernArbeitsZeit = OutsideCoreTime,
        // Further names the callers use, each with a value of its own.
        ErrorInvalidProject = 433,
        ErrorInvalidCustomer = 434,
    }
}
