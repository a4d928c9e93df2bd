using System;
using System.ComponentModel;
using EvroLor.Utils;

namespace Evrolor.Common.Core.Zeiterfassung.Ueberstunden
{
    /// <summary> MitarbeiterAbschluss beinhaltet Daten und Funktionalität für das MonatsAbschluss Formular.</summary>
    public class MitarbeiterAbschluss : INotifyPropertyChanged
    {
        #region Inits

        /// <summary>
        /// Shared by all rows. Every formatter that calls getTimespanFormatted reads it, so one
        /// switch changes how all rows display hours.
        /// </summary>
        private static bool industrieZeit;

        /// <summary> Konstruktor.</summary>
        public MitarbeiterAbschluss()
        {
        }

        /// <summary> Konstruktor.</summary>
        public MitarbeiterAbschluss(DateTime month)
        {
            this.month = month;
            // Subscribes to the static industriHandler so this row re-raises its formatted time
            // properties when IndustrieZeit changes. Only this constructor subscribes, so rows
            // made with the parameterless one don't refresh on a toggle.
            industriHandler += IndustriChanged;
        }

        /// <summary>
        /// Only the Soll, Ist, Vormonat and total account strings are re-announced. Other *Show
        /// strings keep their old text until something else notifies them.
        /// </summary>
        private void IndustriChanged(object sender, EventArgs e)
        {
            NotifyPropertyChanged("SollZeitShow");
            NotifyPropertyChanged("IstZeitShow");
            NotifyPropertyChanged("VormonatShow");
            NotifyPropertyChanged("GesamtStandardkontoShow");
        }

        #endregion Inits


        #region Non Static Members

        /// <summary>
        /// Static, so it applies to every row. Its property raises no change notification.
        /// </summary>
        private static bool nichtAbgeschlossenAnzeigen;

        #endregion Non Static Members

        #region Statische Properties

        /// <summary> Text für den RefreshButton.</summary>
        public static string LblRefresh { get; set; }

        /// <summary> Text für den Kommentar.</summary>
        public static string LblComment { get; set; }

        /// <summary> Text für die GroupBoxHeader für die Monatswerte.</summary>
        public static string LblMonatswerte { get; set; }

        /// <summary> Text für den Button um den Monat abzuschließen.</summary>
        public static string LblAbschliessen { get; set; }

        /// <summary> Text für den Button um den Monat freizugeben.</summary>
        public static string LblFreigeben { get; set; }

        /// <summary> Text der zeigt wann der Monat abgeschlossen wurde.</summary>
        public static string LblAbgeschlossAm { get; set; }

        /// <summary> Text für das Konto (freigegeben).</summary>
        public static string LblGesamtAbgeschl { get; set; }

        /// <summary> Text für das Konto.</summary>
        public static string LblGesamt { get; set; }

        /// <summary> Text für den Rest.</summary>
        public static string LblRest { get; set; }

        /// <summary> Überschrift der Inforamtionstexte über den erfolreichen Abschlüssen</summary>
        public static string LblErfolgreich { get; set; }

        /// <summary> Überschrift der Inforamtionstexte über fehlgeschlagenen Abschlüssen</summary>
        public static string LblFehler { get; set; }

        /// <summary> Send true when industriezeit </summary>
        public static bool IndustrieZeit
        {
            get => industrieZeit;
            set
            {
                industrieZeit = value;
                // This is a static event, so sender and args are null. Every subscribed row
                // reacts.
                industriHandler?.Invoke(null, null);
            }
        }

        public static bool NichtAbgeschlossenAnzeigen
        {
            get => nichtAbgeschlossenAnzeigen;
            set => nichtAbgeschlossenAnzeigen = value;
        }

        #endregion Statische Properties

        #region Member Properties

        /// <summary> Der Monat der Zeile.</summary>
        public DateTime month { get; set; }

        /// <summary> Eine Überschrift für die Warnungen.</summary>
        public string MonatTitle => month.ToString("MMMM yyyy") + (AbgeschlossAm.HasValue ? " (" + LblAbgeschlossAm + ": " + AbgeschlossAm.Value.ToShortDateString() + ")" : "");

        /// <summary>
        /// ID des Users.
        /// </summary>
        public ulong ID { get; set; }

        /// <summary>
        /// UnitId des Mitarbeiters, für die Abteilung.
        /// </summary>
        public int UnitId { get; set; }

        /// <summary>
        /// Vorname des Mitarbeiters.
        /// </summary>
        public string FirstName { get; set; }

        /// <summary>
        /// Nachname des Mitarbeiters.
        /// </summary>
        public string SurName { get; set; }

        /// <summary>
        /// SummaryText für DataGrid.
        /// </summary>
        public string FullName => FirstName + " " + SurName;

        /// <summary>
        /// PersonalNumber des Mitarbeiters.
        /// </summary>
        public string PersonalNumber { get; set; }

        /// <summary>
        /// Position des Mitarbeiters.
        /// </summary>
        public string Position { get; set; }

        public string UnitName { get; set; }

        /// <summary>
        /// Ist der Monat abgeschlossen.
        /// </summary>
        public bool Abgeschlossen => UeWerte.IstAbgeschlossen;

        /// <summary>
        /// Ist der Monat abgeschlossen und bereit zum freigeben?
        /// </summary>
        public bool AbgeschlossenAndRedy => (Abgeschlossen && IsDataLoaded && IsMonatFreigebbar);

        /// <summary>
        /// Ist der Monat abgeschlossen und noch nicht bereit zum freigeben?
        /// </summary>
        public bool AbgeschlossenAndNotRedy => (Abgeschlossen && IsDataLoaded && !IsMonatFreigebbar);

        /// <summary>
        /// Ist der vormonat abgeschlossen wurden.
        /// </summary>
        public bool IstVormonatMonastGeschlossen { get => istVormonatMonastGeschlossen; set { istVormonatMonastGeschlossen = value; NotifyPropertyChanged("KanAbschlissen"); } }

        /// <summary>
        /// Its setter notifies only KanAbschlissen. This is one of three conditions for closing,
        /// the others being not yet closed and zero errors and warnings.
        /// </summary>
        private bool istVormonatMonastGeschlossen;

        /// <summary>
        /// Kann der Monat abgeschlossen werden?  Fehler und Warnungen = 0
        /// </summary>
        public bool MonatIstAbschliessbar => ((ErrorCount == 0) && (PendingCount == 0));

        /// <summary>
        /// Kann der Monat freigegeben werden?
        /// </summary>
        public bool IsMonatFreigebbar { get => isMonatFreigebbar; set { isMonatFreigebbar = value; NotifyPropertyChanged("KanFreigeben"); NotifyPropertyChanged("AbgeschlossenAndRedy"); NotifyPropertyChanged("AbgeschlossenAndNotRedy"); } }

        /// <summary>
        /// Backs IsMonatFreigebbar. Its setter notifies KanFreigeben and both AbgeschlossenAndRedy
        /// variants, which all combine it with Abgeschlossen.
        /// </summary>
        private bool isMonatFreigebbar;

        /// <summary>
        /// Anzahl der Fehlermeldungen.  AnzeigeVariable für Datengrid.
        /// </summary>
        public int ErrorCount
        {
            get => errorCount;
            set
            {
                errorCount = value;
                NotifyPropertyChanged("ErrorCount");
                // KanAbschlissen depends on this count through MonatIstAbschliessbar, so it is
                // re-announced on every change.
                NotifyPropertyChanged("KanAbschlissen");
            }
        }

        private int errorCount;

        /// <summary>
        /// Anzahl der Warnungen.  AnzeigeVariable für Datengrid.
        /// </summary>
        public int PendingCount
        {
            get => pendingCount;
            set
            {
                pendingCount = value;
                NotifyPropertyChanged("PendingCount");
                NotifyPropertyChanged("KanAbschlissen");
            }
        }

        private int pendingCount;

        /// <summary>
        /// Sind die Daten des Monats geladen? Beim Zurücksetzen werden alle Werte gelöscht.
        /// </summary>
        public bool IsDataLoaded
        {
            get => isDataLoaded;
            set
            {
                // Only false clears. Counts, dates, result banners and the hour values in UeWerte
                // are zeroed, so a reloaded row never shows values from the previous load.
                if (value == false)
                {
                    // Erst mal wieder alles loeschen.
                    ErrorCount = 0;
                    PendingCount = 0;
                    LetzterAbgeschMonat = null;
                    AbgeschlossAm = null;
                    SuccessfulIsVisible = false;
                    FehlerIsVisible = false;

                    // The counters above are reset even when UeWerte is null.
                    if (UeWerte != null)
                    {
                        UeWerte.SollArbeitszeit = new TimeSpan();
                        UeWerte.Arbeitszeit = new TimeSpan();
                        UeWerte.UeberstundenUebertrag = 0;
                        UeWerte.StandardkontoAktuell = 0;
                        UeWerte.IstVerfall_KontoMax = false;
                    }
                }

                // Stored after the reset, so the notifications below announce the cleared values
                // and the new state together. Names are passed as strings, so renaming any listed
                // property needs the matching string changed here.
                isDataLoaded = value;
                NotifyPropertyChanged("RefreshButtonIsEnable");
                NotifyPropertyChanged("IsFreigebenShow");
                NotifyPropertyChanged("KanAbschlissen");
                NotifyPropertyChanged("KanFreigeben");
                NotifyPropertyChanged("HatProblems");
                NotifyPropertyChanged("IsRedy");
                NotifyPropertyChanged("IsAbschlissenShow");
                NotifyPropertyChanged("IsDataLoaded");

                NotifyPropertyChanged("Abgeschlossen");
                NotifyPropertyChanged("VormonatShow");
                NotifyPropertyChanged("StandardkontoVormonatShow");
                NotifyPropertyChanged("GesamtStandardkontoShow");
                NotifyPropertyChanged("AbgeschlossenAndRedy");
                NotifyPropertyChanged("AbgeschlossenAndNotRedy");
                NotifyPropertyChanged("SollZeit");
                NotifyPropertyChanged("SollZeitShow");
                NotifyPropertyChanged("IstZeit");
                NotifyPropertyChanged("IstZeitShow");
            }
        }

        /// <summary>
        /// HatProblems and IsRedy read this field directly. Both are false while no data is loaded,
        /// whatever the counts.
        /// </summary>
        private bool isDataLoaded;

        /// <summary>
        /// Hat der Monat Fehler und/oder Warnungen.
        /// </summary>
        public bool HatProblems => isDataLoaded && (ErrorCount > 0 || PendingCount > 0);

        /// <summary>
        /// Ist der Monat bereit zum Abschließen.
        /// </summary>
        public bool IsRedy => isDataLoaded && (ErrorCount == 0 && PendingCount == 0 && !Abgeschlossen);

        /// <summary>
        /// Kann der Monat abgeschlossen werden?  Fehler und Warnungen = 0 und der Vormonat ist abgeschlossen.
        /// </summary>
        public bool KanAbschlissen => !Abgeschlossen && MonatIstAbschliessbar && IstVormonatMonastGeschlossen;

        /// <summary>
        /// Kann der Monat freigegeben werden?
        /// </summary>
        public bool KanFreigeben => Abgeschlossen && IsMonatFreigebbar;

        /// <summary>
        /// Ist der Button "Monat abschliessen" sichtbar.
        /// </summary>
        public bool IsAbschlissenShow => !Abgeschlossen && IsDataLoaded;

        /// <summary>
        /// Ist der Button "Monat freigeben" sichtbar.
        /// </summary>
        public bool IsFreigebenShow => Abgeschlossen && IsDataLoaded;

        /// <summary>
        /// Letzter Abgeschossemer Monat.
        /// </summary>
        public DateTimeOffset? LetzterAbgeschMonat { get => letzterAbgeschMonat; set { letzterAbgeschMonat = value; NotifyPropertyChanged("LetzterAbgeschMonat"); } }

        private DateTimeOffset? letzterAbgeschMonat;

        /// <summary>
        /// Wann am ist der Monat abgeschlossen wurde.
        /// </summary>
        public DateTime? AbgeschlossAm { get => abgeschlossAm; set { abgeschlossAm = value; NotifyPropertyChanged("AbgeschlossAm"); NotifyPropertyChanged("MonatTitle"); } }

        /// <summary>
        /// Backs AbgeschlossAm. Its setter also notifies MonatTitle, which appends this date in
        /// parentheses after the month name.
        /// </summary>
        private DateTime? abgeschlossAm;

        /// <summary>
        /// Ist der RefreshButton aktiv.
        /// </summary>
        public bool RefreshButtonIsEnable => (UeWerte != null && IsDataLoaded);

        /// <summary>
        /// Die Monatswerte des Mitarbeiters.
        /// </summary>
        public MonatsAllWerte UeWerte { get => ueWerte; set { ueWerte = value; NotifyPropertyChanged("RefreshButtonIsEnable"); StandardkontoAktuellNew = TimeSpanUtil.RoundMinutes(TimeSpan.FromHours(UeWerte.StandardkontoAktuell)); NotifyPropertyChanged("VormonatShow"); NotifyPropertyChanged("GesamtStandardkontoShow"); NotifyPropertyChanged("KanAbschlissen"); NotifyPropertyChanged("KanFreigeben"); NotifyPropertyChanged("HatProblems"); NotifyPropertyChanged("IsRedy"); NotifyPropertyChanged("IsAbschlissenShow"); NotifyPropertyChanged("IsFreigebenShow"); NotifyPropertyChanged("AbgeschlossenAndRedy"); NotifyPropertyChanged("AbgeschlossenAndNotRedy"); NotifyPropertyChanged("SollZeit"); NotifyPropertyChanged("SollZeitShow"); NotifyPropertyChanged("IstZeit"); NotifyPropertyChanged("IstZeitShow"); NotifyPropertyChanged("Kommentar"); } }

        /// <summary>
        /// Backs UeWerte and starts as an empty MonatsAllWerte. Assigning the field directly skips
        /// all notifications and the StandardkontoAktuellNew update. The UeWerte setter reads
        /// StandardkontoAktuell from the new value, so it needs a non-null value.
        /// </summary>
        public MonatsAllWerte ueWerte = new MonatsAllWerte();

        /// <summary>
        /// Turns decimal hours into a TimeSpan, rounds it with RoundMinutes and formats it per
        /// industrieZeit. E.g. 1.5 becomes a TimeSpan of 1:30 before rounding.
        /// </summary>
        private static string GetTimeSpanString(double hours)
        {
            return TimeSpanUtil.getTimespanFormatted(TimeSpanUtil.RoundMinutes(TimeSpan.FromHours(hours)), industrieZeit);
        }

        public TimeSpan SollZeit => UeWerte.SollArbeitszeit;


        /// <summary>
        /// Empty string while UeWerte is null, the same guard the other *Show properties use.
        /// </summary>
        public string SollZeitShow { get { if (UeWerte == null) { return ""; } else { return TimeSpanUtil.getTimespanFormatted(SollZeit, industrieZeit); } } }

        public TimeSpan IstZeit => UeWerte.Arbeitszeit;

        public string IstZeitShow { get { if (UeWerte == null) { return ""; } else { return TimeSpanUtil.getTimespanFormatted(IstZeit, industrieZeit); } } }

        public string VormonatShow
        {
            get
            {
                if (UeWerte == null) { return ""; }
                return GetTimeSpanString(UeWerte.UeberstundenUebertrag);
            }
        }

        public double KontostandUeberstundenStandardkonto => UeWerte.StandardkontoAktuell;

        public string GesamtStandardkontoShow
        {
            get
            {
                if (UeWerte == null) { return ""; }
                return GetTimeSpanString(UeWerte.StandardkontoAktuell);
            }
        }

        /// <summary>
        /// Same value as GesamtStandardkontoShow. No change notification is raised for this name.
        /// </summary>
        public string GesamtStandardkontoShow2
        {
            get
            {
                if (UeWerte == null) { return ""; }
                return GetTimeSpanString(UeWerte.StandardkontoAktuell);
            }
        }

        /// <summary>
        /// Picks the closed or the open account label by Abgeschlossen. Empty while UeWerte is
        /// null.
        /// </summary>
        public string GesamtLbl { get { if (UeWerte == null) { return ""; } else { return Abgeschlossen ? LblGesamtAbgeschl : LblGesamt; } } }

        /// <summary>
        /// Set only in the UeWerte setter, from StandardkontoAktuell rounded to minutes. Later
        /// changes to StandardkontoAktuell, including the reset in IsDataLoaded, don't update it.
        /// </summary>
        public TimeSpan? StandardkontoAktuellNew { get => standardkontoAktuellNew; set => standardkontoAktuellNew = value; }

        public string MonatSollIstDiffShow
        {
            get
            {
                if (UeWerte == null) { return ""; }
                return GetTimeSpanString(UeWerte.DiffArbeitszeit.TotalHours);
            }
        }

        /// <summary>
        /// Intermediate balance in hours: the target/actual difference plus hours taken out, minus
        /// expired hours. E.g. a difference of 10 h, 2 h taken out and 3 h expired gives 9 h.
        /// </summary>
        public string ZwischenSaldoShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.DiffArbeitszeit.TotalHours + UeWerte.UeEntnommenArbeitszeit - UeWerte.Verfallen);
            }
        }

        public string MonatVerfallShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.Verfallen);
            }
        }

        public string GekapptShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.Gekappt);
            }
        }

        public string UeberstundenGenommenShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.UeberstundenGenommen);
            }
        }

        public string UeberstundenAusbezahltShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.UeberstundenAusbezahlt);
            }
        }

        public string GutSchriftShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.UberstundenGutSchrift);
            }
        }

        public string ReduzierungShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.UeberstundenReduzierung);
            }
        }

        /// <summary>
        /// Taxed and tax-free surcharge hours are summed and shown as one value.
        /// </summary>
        public string AusZuschlageShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.UeberstundenAusZuschlageTax + UeWerte.UeberstundenAusZuschlageTaxFree);
            }
        }

        public string ZuschlageBezahlenTaxShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.ZuschlageZahlungTax);
            }
        }

        public string ZuschlageBezahlenTaxFreeShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.ZuschlageZahlungTaxFree);
            }
        }

        public string NachEntnahmeShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.NachEntnahme);
            }
        }
        private TimeSpan? standardkontoAktuellNew;

        /// <summary>
        /// Same value as VormonatShow. IsDataLoaded notifies both names.
        /// </summary>
        public string StandardkontoVormonatShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.UeberstundenUebertrag);
            }
        }

        public string Verfall_KontoMaxShow
        {
            get
            {
                if (UeWerte == null) { return ""; } return GetTimeSpanString(UeWerte.Verfall_KontoMax);
            }
        }

        /// <summary>
        /// KommentarText für DataGrid.
        /// </summary>
        public string Kommentar => UeWerte.Kommentar;

        /// <summary>
        /// Seige das der Monat ohne fehler abgeschlossen wurde.
        /// </summary>
        public bool SuccessfulIsVisible
        {
            get => successfulIsVisible;
            set { successfulIsVisible = value; NotifyPropertyChanged("SuccessfulIsVisible"); }
        }

        private bool successfulIsVisible;

        /// <summary>
        /// Seige das der Monat mit Fehler abgeschlossen wurde.
        /// </summary>
        public bool FehlerIsVisible
        {
            get => fehlerIsVisible;
            set { fehlerIsVisible = value; NotifyPropertyChanged("FehlerIsVisible"); }
        }

        private bool fehlerIsVisible;

        #region Statischer Handler und Ereignisse für ClickRow

        public EvroLor.Utils.ZuschlagWerte zuschlagWerte => UeWerte.ZuschlagWerte;


        #endregion Statischer Handler und Ereignisse für Positionsänderung IDsasHandler

        public event PropertyChangedEventHandler PropertyChanged;

        public static event EventHandler industriHandler;

        /// <summary>
        /// Raises PropertyChanged for one name and does nothing when no one is subscribed.
        /// </summary>
        private void NotifyPropertyChanged(string property)
        {
            if (PropertyChanged != null)
            {
                var e = new PropertyChangedEventArgs(property);
                PropertyChanged(this, e);
            }
        }

        #endregion Member Properties
    }
}
