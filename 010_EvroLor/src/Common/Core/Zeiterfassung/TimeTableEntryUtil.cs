/*
 * Sums the durations of start/end stamp pairs for one time type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Evrolor.Common.Core.Zeiterfassung;

namespace Evrolor.Common.Core.Zeiterfassung
{
    public static class TimeTableEntryUtil 
    {
        /// <summary>
        /// Walks the entries of typeID in the given order, without sorting. A start opens an
        /// interval only if none is open, and an end closes one only if one is open. For example,
        /// start 8:00, start 8:30, end 12:00, end 12:05 gives 4:00. An interval still open at the
        /// end counts up to the current time only when extendToNow is true, and empty input gives
        /// zero.
        /// </summary>
        public static TimeSpan AggregateTimeForType(IEnumerable<TimeTableEntry> timeStamps, long typeID, bool extendToNow)
        {
            TimeSpan totalTime = new TimeSpan();
            DateTimeOffset? start = null;

            foreach (TimeTableEntry tte in timeStamps.Where(tte => tte.Type.ID == typeID))
            {
                if (tte.IsStart)
                {
                    if (!start.HasValue)
                    {
                        start = tte.TimeStamp;
                    }
                }
                else
                {
                    if (start.HasValue)
                    {
                        totalTime += tte.TimeStamp - start.Value;
                        start = null;
                    }
                }
            }

            if (extendToNow && start.HasValue)
            {
                totalTime += DateTimeUtil.GetCurrentTime() - start.Value;
                start = null;
            }

            return totalTime;
        }
    }
}
