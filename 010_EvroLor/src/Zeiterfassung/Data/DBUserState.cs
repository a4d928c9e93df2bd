/*
 * Holds one user's running project, pause-interruption flag, interrupted time type and current
 * Kunde ID.
 */
namespace Evrolor.Zeiterfassung.Data
{
	public class DBUserState
	{
		public TimeTableProject RunningProject { get; set; }
		public bool IsPauseInterrupted { get; set; }
		public TimeTableType InterruptedType { get; set; }
		public long CurrentKundeID { get; set; }
	}
}
