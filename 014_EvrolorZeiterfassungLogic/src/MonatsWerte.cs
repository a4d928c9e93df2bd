using System;

namespace Evrolor.Zeiterfassung.Logic
{
    /// <summary>
    /// MonatsWerte
    /// </summary>
    public class MonatsWerte
    {
        /// <summary>
        /// Gesamtsaldo
        /// </summary>
        public TimeSpan GesamtSaldo { get; set; }

        /// <summary>
        /// MonatUebertrag
        /// </summary>
        public TimeSpan MonatUebertrag { get; set; }

        /// <summary>
        /// MonatsDifferenz (Ist - Monatsuebertrag - Soll)
        /// </summary>
        public TimeSpan MonatDiff { get; set; }

        /// <summary>
        /// Monats Ist
        /// </summary>
        public TimeSpan MonatIst { get; set; }

        /// <summary>
        /// Monats Soll
        /// </summary>
        public TimeSpan MonatSoll { get; set; }

        /// <summary>
        /// Der bisher errechnete Gesamt-Saldo
        /// </summary>
        public TimeSpan? ShadowGesamtValue { get; set; }

        /// <summary>
        /// Die für den Monat ausgezahlte Überstundensumme [min]
        /// </summary>
        public double UeAusgezahltArbeitszeit { get; set; }

        /// <summary>
        /// Die für den Monat verfallen Summe
        /// </summary>
        public double Verfallen { get; set; }

        /// <summary>
        /// Verfall aus der Mitarbeiteranzahl
        /// </summary>
        public double EinstellungMonatVerfall { get; set; }

        /// <summary>
        /// Konstruktor
        /// </summary>
        public MonatsWerte()
        {

        }

    }

}
