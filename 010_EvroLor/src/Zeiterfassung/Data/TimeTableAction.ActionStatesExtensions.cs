namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Diese Extensions helfen bei den Summen-Berechnungen
	/// </summary>
	public static class ActionStatesExtensions
	{
		/// <summary>
		/// Gibt true zurück, wenn eine Aktion als ausgeführt gerechnet werden soll
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		public static bool IsCountedAsExecuted(this TimeTableActionStates state)
		{
			// Only Executed counts; pending, deleted and any other state are not executed.
			if (state == TimeTableActionStates.Executed) return true;

			return false;
		}
		/// <summary>
		/// Gibt true zurück, wenn eine Aktion als pending gerechnet werden soll
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		public static bool IsCountedAsPending(this TimeTableActionStates state)
		{
			// The intermediate approval stages still count as pending until a final state is
			// reached.
			if (state == TimeTableActionStates.Pending ||
				state == TimeTableActionStates.ApprovedAL ||
				state == TimeTableActionStates.ApprovedHR)
				return true;

			return false;
		}
		/// <summary>
		/// Gibt true zurück, wenn eine Aktion als gelöscht gerechnet werden soll
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		public static bool IsCountedAsDeleted(this TimeTableActionStates state)
		{
			// Rejected and requester-cancelled actions are treated as deleted in the sums.
			if (state == TimeTableActionStates.Rejected ||
				state == TimeTableActionStates.CancelledByRequester) return true;

			return false;
		}
	}
}
