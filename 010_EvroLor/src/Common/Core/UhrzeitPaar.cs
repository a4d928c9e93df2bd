using System;

namespace Evrolor.Common.Core
{
    /// <summary>
    /// A from/to pair of times of day; both null when the day has no times.
    /// </summary>
    public class UhrzeitPaar
    {
        public UhrzeitPaar(DateTime? von, DateTime? bis)
        {
            Von = von;
            Bis = bis;
        }

        public DateTime? Von { get; set; }
        public DateTime? Bis { get; set; }
    }
}
