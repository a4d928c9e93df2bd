using System;

namespace Evrolor.Zeiterfassung.Data.Overtime
{
    /// <summary>
    /// Overtime taken out of the account in a month: taken as time off, paid out, and the
    /// credits and reductions booked by hand.
    /// </summary>
    public class UeberstundenEntnommen
    {
        public TimeSpan GenommenArbeitszeit { get; set; }
        public TimeSpan AusbezahltArbeitszeit { get; set; }
        public TimeSpan UberstundenGutSchrift { get; set; }
        public TimeSpan UberstundenReduzierung { get; set; }
    }
}
