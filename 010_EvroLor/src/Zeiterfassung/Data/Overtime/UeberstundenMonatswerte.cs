using System;
using System.Collections.Generic;
using EvroLor.Utils;

namespace Evrolor.Zeiterfassung.Data.Overtime
{
    /// <summary>
    /// One month's overtime chain of the standard account, in hours: the month's difference
    /// between actual and planned time, what of it expires (Verfall), what the monthly cap cuts
    /// (Kappung), what is withdrawn (paid, taken, reduced, less credits), and the balance before
    /// and after the account cap. Filled by the month report service.
    /// </summary>
    public class UeberstundenMonatswerte
    {
        /// <summary>Actual minus planned working time of the month.</summary>
        public double MonatSollIstDiff { get; set; }

        /// <summary>The expiry setting of the month (hours that expire before anything is carried).</summary>
        public double EinstellungMonatVerfall { get; set; }
        /// <summary>The monthly cap setting.</summary>
        public double EinstellungMonatKappung { get; set; }

        public bool IstVerfallen { get; set; }
        public double Verfallen { get; set; }
        public double NachVerfall { get; set; }

        public bool IstGekappt { get; set; }
        public double Gekappt { get; set; }
        public double NachKappung { get; set; }

        /// <summary>Net withdrawal: paid plus taken plus reduction minus credit.</summary>
        public double UeEntnommenArbeitszeit { get; set; }
        public double UeAusgezahltArbeitszeit { get; set; }
        public double UeGenommenArbeitszeit { get; set; }
        public double UberstundenGutSchrift { get; set; }
        public double UberstundenReduzierung { get; set; }
        public double NachEntnahme { get; set; }

        /// <summary>Withdrawals booked on the standard account itself.</summary>
        public double UeGenommenStandardkonto { get; set; }
        public double UeAusgezahltStandardkonto { get; set; }

        public double StandardkontoVormonat { get; set; }
        /// <summary>The balance after the account cap.</summary>
        public double StandardkontoAktuell { get; set; }

        /// <summary>What the account cap cut off the balance.</summary>
        public bool IstVerfall_KontoMax { get; set; }
        public double Verfall_KontoMax { get; set; }

        /// <summary>The balance before the account cap: previous balance plus this month's rest.</summary>
        public double StandardkontoNachEntnahme { get { return StandardkontoVormonat + NachEntnahme; } }
        /// <summary>The balance after all caps (the same as StandardkontoAktuell).</summary>
        public double StandardkontoNachKappung { get { return StandardkontoAktuell; } }
        public bool IstStandardkontoMaxKappung { get { return IstVerfall_KontoMax; } }
        public double StandardkontoUeberlauf { get { return Verfall_KontoMax; } }

        /// <summary>The month's days, worked and planned time, and surcharges, where a caller fills them.</summary>
        public List<AuswertungMonatsberichtTagDto> MonatsberichtTage { get; set; } = new List<AuswertungMonatsberichtTagDto>();
        public TimeSpan Arbeitszeit { get; set; }
        public TimeSpan SollArbeitszeit { get; set; }
        public ZuschlagWerte zuschlagWerte { get; set; }
    }
}
