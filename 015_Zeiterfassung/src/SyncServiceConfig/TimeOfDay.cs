/*
 * Hour and minute pair for the long sync interval, with no range checks.
 */
namespace Zeiterfassung.SyncServiceConfig
{
	public class TimeOfDay
	{
		public int Hour { get; set; }
		public int Minute { get; set; }
	}
}
