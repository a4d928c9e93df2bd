namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Extensions zu verschiedenen Übersetzungsroutinen
	/// </summary>
	public static class TimeTableDayIssuesExtensions
	{
		/// <summary>
		/// Liefert den Issue Level für einen Issue
		/// </summary>
		/// <param name="issue"></param>
		/// <returns></returns>
		public static IssueLevel GetIssueLevel(this TimeTableDayIssue issue)
		{
			// Same ranges as TimeTableIssue: values above 500 are SystemError, down to values of 0
			// or below, which give Other.
			var kind = (int)issue;
			if (kind > 500) return IssueLevel.SystemError;
			else if (kind > 400) return IssueLevel.SystemWarning;
			else if (kind > 300) return IssueLevel.BusinessError;
			else if (kind > 200) return IssueLevel.BusinessWarning;
			else if (kind > 100) return IssueLevel.Information;
			else if (kind > 0) return IssueLevel.None;

			return IssueLevel.Other;
		}
	}
}
