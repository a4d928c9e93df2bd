using System;
using System.Collections.Generic;

namespace Evrolor.Zeiterfassung.Data.Import
{
    /// <summary>
    /// The result of a stamp import: the imported stamp times, each with the ID of the user it
    /// belongs to.
    /// </summary>
    public class ImportSyncInfo
    {
        public Dictionary<DateTimeOffset, long> zeitstempel { get; set; } = new Dictionary<DateTimeOffset, long>();
    }
}
