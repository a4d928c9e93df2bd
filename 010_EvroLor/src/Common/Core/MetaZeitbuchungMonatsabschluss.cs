/*
 * A flat data record for one employee's month-end closing. It combines booked and target hours,
 * holidays and absences, overtime balances with caps and forfeits, payouts and credits, surcharge
 * conversions, and leave figures. It holds no logic, so every value comes from whoever fills it.
 */
using System;

namespace Evrolor.Common.Core
{
    public class MetaZeitbuchungMonatsabschluss
    {
        public UInt64  MitarbeiterID { get; set; } 
        public int lcid { get; set; }
        public string MitarbeiterName { get; set; }
        public DateTime Monat { get; set; }
        public string Personalnummer { get; set; }
        public string Abteilung { get; set; }
        public string Firma { get; set; }        
        /// <summary>
        /// Working times are kept as TimeSpan, while most overtime figures below are plain doubles.
        /// </summary>
        public TimeSpan IstAZ { get; set; }
        public TimeSpan SollAZ { get; set; }
        public double AnzahlFeiertage { get; set; }
        public double AutoPauseAbzuege { get; set; }
        public double AbwesenheitTage { get; set; }
        /// <summary>Whether the employee's overtime is paid out.</summary>
        public bool UeberstundenAuszahlen { get; set; }
        public double MonatPauseZeit { get; set; }
        /// <summary>
        /// The nullable maxima and IsZuschlagAktiv can stay unset, separately from a value of zero
        /// or false.
        /// </summary>
        public double? UeberstundenMax { get; set; }
        public double UeberstundenAkt { get; set; }
        public bool UeberstundenIsVerfall { get; set; }
        public double UeberstundenVerfall { get; set; }
        public bool minusDifferenzAnrechnen { get; set; }
        public bool UeberstundenIsGekappt { get; set; }
        public double UeberstundenGekappt { get; set; }
        public double? UeberstundenktoMax { get; set; }
        public bool UeberstundenktoIsGek { get; set; }        
        public double UeberstundenktoGekRest { get; set; }
        public double UeberstundenAuszAZ { get; set; }
        public double UeberstundenGutsch { get; set; }
        public double UeberstundenAbfeAZ { get; set; }
        public double UeberstundenReduz { get; set; }
        public double UeberstundenAusZuschlageTax { get; set; }
        public double UeberstundenAusZuschlageTaxFree { get; set; }
        public double ZuschlageBezahlenTax { get; set; }
        public double ZuschlageBezahlenTaxFree { get; set; }
        /// <summary>
        /// Leave figures use decimal, unlike the double overtime values.
        /// </summary>
        public decimal UrlaubRestVorjahr { get; set; }
        public decimal UrlaubJahr { get; set; }
        public decimal UrlaubSonder { get; set; }
        public decimal UrlaubGenehmigtAkt { get; set; }
        public decimal UrlaubGenehmigtRest { get; set; }
        public decimal UrlaubBeantragt { get; set; }
        public decimal UrlaubGesamtanspruch { get; set; }
        public decimal UrlaubRest { get; set; }
        /// <summary>
        /// Each new record is stamped with the local time at its creation and marked as a closing,
        /// with an empty comment.
        /// </summary>
        public DateTime AbschlussDatum { get; set; } = DateTime.Now;
        public bool IsAbschluss { get; set; } = true;
        public string Kommentar { get; set; } = "";
        public bool? IsZuschlagAktiv { get; set; }
    }
}
