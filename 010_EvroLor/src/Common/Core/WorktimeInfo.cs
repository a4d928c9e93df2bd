using System.Collections.Generic;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// The working time of an employee on a day, in minutes (null when no shift or rule gives
    /// one), and the shifts it came from.
    /// </summary>
    public class WorktimeInfo
    {
        public decimal? Worktime { get; set; }
        public List<Schicht> Schichten { get; set; } = new List<Schicht>();
    }
}
