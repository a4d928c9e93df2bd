using System;

namespace Evrolor.Zeiterfassung.Data.Overtime
{
    /// <summary>
    /// One employee's overtime account for one month, as the desktop client asks whether it is
    /// closed or releases it (with the release comment).
    /// </summary>
    public class UeberstundenStandDesMitarbeiters
    {
        public ulong MitarbeiterId { get; set; }
        public DateTime Monat { get; set; }
        public UeberstundenkontoTyp KontoTyp { get; set; }
        public string Kommentar { get; set; }
    }
}
