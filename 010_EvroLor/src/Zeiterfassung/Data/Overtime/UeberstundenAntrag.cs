using System;

namespace Evrolor.Zeiterfassung.Data.Overtime
{
    /// <summary>
    /// A request to take overtime (time off from an overtime account) made from an absence entry.
    /// </summary>
    public class UeberstundenAntrag
    {
        public ulong CalendarEntryId { get; set; }
        public DateTime Datum { get; set; }
        public ulong MitarbeiterId { get; set; }
        public ulong MitarbeiterAngemeldetId { get; set; }
        public TimeSpan Stunden { get; set; }
        public UberstundenEintragArt EntnahmeArt { get; set; }
        public UeberstundenkontoTyp KontoTyp { get; set; }
        public EventTimeTypes Tageszeit { get; set; }
        public string Kommentar { get; set; }
    }
}
