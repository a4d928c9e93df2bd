namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// The highest level of a stamp issue that is reported with normal urgency; above it the
    /// message is urgent.
    /// </summary>
    public static class TimeTableIssueLevel
    {
        public const IssueLevel WARNING = IssueLevel.BusinessWarning;
    }

    /// <summary>
    /// The highest level of a day issue that is reported with normal urgency; above it the
    /// message is urgent.
    /// </summary>
    public static class TimeTableDayIssueLevel
    {
        public const IssueLevel WARNING = IssueLevel.BusinessWarning;
    }
}
