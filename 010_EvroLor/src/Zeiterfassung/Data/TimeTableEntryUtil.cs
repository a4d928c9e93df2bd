using System;
using System.Collections.Generic;
using System.Linq;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Hilfsmethoden zur Auswertung von Zeitstempeln
	/// </summary>
	public static class TimeTableEntryUtil
	{
		/// <summary>
		/// Ermittelt die Zeit zwischen den Zeiten für einen bestimmte Buchungsart
		/// </summary>
		/// <param name="timeStamps">die Zeitstempel</param>
		/// <param name="typeID">die Buchungsart</param>
		/// <param name="extendToNow">true, wenn die Zeit bis jetzt gerechnet werden soll, falls noch keine Beendenung vorgenommen wurde - sonst wird diese 0 sein</param>
		/// <returns></returns>
		public static TimeSpan AggregateTimeForType(IEnumerable<TimeTableEntry> timeStamps, long typeID, bool extendToNow)
		{
			var workTimeSpan = new TimeSpan();
			DateTimeOffset? currentWorktimeStart = null;

			// Only entries of the given type are paired, in the order they are enumerated, so the
			// caller must supply them sorted by time.
			var applicableTimeStamps = timeStamps.Where(tte => tte.Type.ID == typeID);

			foreach (var tte in applicableTimeStamps)
			{
				if (tte.IsStart)
				{
					// Repeated starts keep the first start; an end with no open start is ignored.
					if (!currentWorktimeStart.HasValue) currentWorktimeStart = tte.TimeStamp;
				}
				else
				{
					if (currentWorktimeStart.HasValue)
					{
						workTimeSpan += tte.TimeStamp - currentWorktimeStart.Value;
						currentWorktimeStart = null;
					}
				}
			}

			// When extendToNow is false, an open interval adds nothing.
			if (extendToNow && currentWorktimeStart.HasValue)
			{
				workTimeSpan += Evrolor.Common.DateTimeUtil.GetCurrentTime() - currentWorktimeStart.Value;
			}

			return workTimeSpan;
		}
	}
}
