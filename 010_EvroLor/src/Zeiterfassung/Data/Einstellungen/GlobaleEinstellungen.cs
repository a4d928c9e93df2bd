using System;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Data.Einstellungen
{
    /// <summary>
    /// The settings of the global level: the common ones plus those that exist only here.
    /// </summary>
    public class GlobaleEinstellungen : GemeinsamenEinstellungen
    {
        /// <summary>
        /// A stretch of work longer than this cannot be real (a forgotten check-out).
        /// </summary>
        private static readonly TimeSpan NichtMoeglicheArbeitszeit = TimeSpan.FromHours(24);

        public GlobaleEinstellungen()
        {
        }

        public GlobaleEinstellungen(GemeinsamenEinstellungen gemeinsame) : base(gemeinsame)
        {
        }

        public bool AktTagImSaldoBeruecksichtigen { get; set; }
        public bool GleichTageImSaldoBeruecksichtigen { get; set; }
        public double? MaximallohnGeringfBeschaeftigung { get; set; }
        public double? Mindestlohn { get; set; }

        public bool ZuschlagIsAktiv { get; set; }
        public bool ZuschlagAutoUmwandlung { get; set; }
        public bool ZuschlagMitRuestzeit { get; set; }
        public bool ZuschlagMitVormonatssaldo { get; set; }
        public bool DoubleHolidaySurchargeOnWeekend { get; set; }

        public bool? IstNettoZeitGlobalAktiviert { get; set; }

        /// <summary>
        /// Seconds between two synchronisations of the SQL time and of the work-time calculation.
        /// </summary>
        public int SQLTimeSynchronization { get; set; }
        public int WorkTimeCalcSynchronization { get; set; }

        public bool LeaderCanZEEntryView { get; set; }
        public bool AsistentCanZEEntryView { get; set; }
        public bool LeaderCanZEEntryEdit { get; set; }
        public bool AsistentCanZEEntryEdit { get; set; }
        public bool LeaderCanOwnZEEntryEdit { get; set; }
        public bool AsistentCanOwnZEEntryEdit { get; set; }
        public bool LeaderCanZEProjektEdit { get; set; }
        public bool AsistentCanZEProjektEdit { get; set; }

        /// <summary>
        /// Saving also writes MinusstundenVerrechnen to every department or employee.
        /// </summary>
        public bool MinusstundenVerrechnenAlleAbteilungen { get; set; }
        public bool MinusstundenVerrechnenAlleMitarbeiter { get; set; }

        /// <summary>
        /// The maximum working time of a day in hours; null or 0 is no maximum.
        /// </summary>
        public double? MaxArtbeitZeit { get; set; }

        public TimeSpan NotPossibleArtbeitZeit
        {
            get { return NichtMoeglicheArbeitszeit; }
        }

        /// <summary>
        /// The maximum working time of a day; without a maximum it is NotPossibleArtbeitZeit.
        /// </summary>
        public TimeSpan GetMaxArtbeitZeit()
        {
            return MaxArtbeitZeit.HasValue && MaxArtbeitZeit.Value > 0
                ? TimeSpanUtil.FromDoubleHours(MaxArtbeitZeit.Value)
                : NotPossibleArtbeitZeit;
        }
    }
}
