namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Extensions zu verschiedenen Übersetzungsroutinen
	/// </summary>
	public static class TimeTableIssuesExtensions
	{
		/// <summary>
		/// Liefert den Issue Level für einen Issue
		/// </summary>
		/// <param name="issue"></param>
		/// <returns></returns>
		public static IssueLevel GetIssueLevel(this TimeTableIssue issue)
		{
			// Ranges are exclusive at the lower bound: 501 and above is SystemError, 101 to 200 is
			// Information, 1 to 100 is None, and 0 or negative is Other.
			var kind = (int)issue;
			if (kind > 500) return IssueLevel.SystemError;
			if (kind > 400) return IssueLevel.SystemWarning;
			if (kind > 300) return IssueLevel.BusinessError;
			if (kind > 200) return IssueLevel.BusinessWarning;
			if (kind > 100) return IssueLevel.Information;
			if (kind > 0) return IssueLevel.None;

			return IssueLevel.Other;
		}
	}
}
