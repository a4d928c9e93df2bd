/*
 * Shows one employee's month and lets the user close it, release an already closed month, or
 * cancel. On load it asks the business facade whether the month can be closed. When it cannot, the
 * user may be offered a jump to the first open month or the posting of automatic working times.
 * The text fields are then filled from the monthly report values and the overtime chain computed
 * from them. The fields mitarbeiter and monat are shared by every step: monat can be replaced
 * while loading, and closing, release and the surcharge values all use the replaced month.
 * Surcharges appear as TimePicker rows whose Tag holds the surcharge key, and they are read back
 * by walking the panel's logical tree. If the user chooses to fix errors, the dialog closes itself
 * and its owner and moves the owner's owner, a time table window, to this month, this employee and
 * its error filter.
 */
using Evrolor.Common;
using Evrolor.Common.Core.Zeiterfassung;
using Evrolor.Common.WPF;
using Evrolor.WPF.Controls;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Logic;
using Evrolor.Zeiterfassung.Logic.Service;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using Zeiterfassung.DesktopClient.GuiLogic;

namespace Zeiterfassung.DesktopClient
{
    public partial class WndMonatsabschluss : Window
    {
        /// <summary>
        /// Taken from Application.Current.MainWindow through an "as" cast, so it is null if the
        /// main window has another type; it supplies the title suffix and resource strings.
        /// </summary>
        private MainWindow mainWindow;
        private Mitarbeiter mitarbeiter;
        /// <summary>
        /// Starts as the month passed in, but ErmittleUndFuelleDaten can move it to the first month
        /// that is not closed, and every later query and save uses the new value.
        /// </summary>
        private DateTime monat;
        /// <summary>
        /// Set on each load from IsMonatAbgeschlossen. It decides whether the closed balance is
        /// fetched and whether the release button is shown.
        /// </summary>
        private bool abgeschlossen;

        /// <summary>
        /// Only stores the employee and the month. All data loading waits for Window_Loaded.
        /// </summary>
        public WndMonatsabschluss(Mitarbeiter mitarbeiter, DateTime monat)
        {
            InitializeComponent();
            mainWindow = System.Windows.Application.Current.MainWindow as MainWindow;
            this.mitarbeiter = mitarbeiter;
            this.monat = monat;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Adds the main window's version text to the title from the XAML, separated by a
            // space.
            Title += " " + mainWindow.titleVersion;

            ErmittleUndFuelleDaten();
        }

        /// <summary>
        /// Runs the check, any recovery dialog, and then the filling of every control. It runs
        /// again from inside itself after automatic times are posted. Exceptions are caught at the
        /// end and only logged, so the window stays open with whatever was filled before the
        /// failure.
        /// </summary>
        private void ErmittleUndFuelleDaten()
        {
            try
            {
                // Records that ActionNachFehler has already shown the reason, so the check after
                // the using block does not show the same message a second time.
                bool abschliessenFehlgeschlagen = false;
                GlobaleEinstellungen globaleEinstellungen = SingletonBusinessFacade.Instance.ErmittleGlobaleEinstellungen();

                MonatAbschliessbarInfo info = new MonatAbschliessbarInfo();
                // The ref parameter returns the blocking reason and its details;
                // monatAbschliessbar later sets which input box and close buttons are enabled.
                bool monatAbschliessbar = SingletonBusinessFacade.Instance.IsMonatAbschliessbar(mitarbeiter.ID, monat, ref info, globaleEinstellungen);
                if (!monatAbschliessbar)
                {
                    // Sonderfall
                    if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.Vormonat_offen || info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.Vormonat_nicht_abgeschlossen)
                    {
                        // Joins the reason text with a question; answering Yes moves the dialog to
                        // the first month that is still open instead of the requested one.
                        String message = NichtAbschliessbarFehlermeldungGenerieren(info) + "\n\n" + (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussMsgKeinNeuabschlussMoeglich");
                        String caption = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussTitle");

                        if (System.Windows.MessageBox.Show(message, caption, System.Windows.MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) == MessageBoxResult.Yes)
                        {
                            // Zeitpunkt in die Vergangenheit verschieben, damit aktueller Monat wieder als nicht abgeschlossen angezeigt wird
                            DateTime ersterNichtabgeschlMonatZuDatum= DateTime.Now;
                            // The standard account is required. The special account result is
                            // nullable and is only looked at when it has a value.
                            DateTimeOffset ersterNichtAbgeschlStandardkonto = SingletonBusinessFacade.Instance.FindeErstenNichtAbgeschlossenenMonatStandardkonto(mitarbeiter.ID);
                            ersterNichtabgeschlMonatZuDatum = ersterNichtAbgeschlStandardkonto.DateTime;

                            DateTimeOffset? ersterNichtAbgeschlSonderkonto = SingletonBusinessFacade.Instance.FindeErstenNichtAbgeschlossenenMonatSonderkonto(mitarbeiter.ID);
                            if (ersterNichtAbgeschlSonderkonto.HasValue)
                            {
                                DateTimeOffset tmpdate = ersterNichtAbgeschlSonderkonto.Value;
                                // The date is replaced only when it equals the standard-account
                                // date, so in both branches monat ends up at the standard
                                // account's first open month.
                                if (ersterNichtabgeschlMonatZuDatum == tmpdate)
                                {
                                    ersterNichtabgeschlMonatZuDatum = tmpdate.DateTime;
                                }
                            }

                            // Replaces the field, so the header, the report values and the button
                            // handlers all refer to this month from here on. The check is repeated
                            // so that info and monatAbschliessbar describe the new month; if it is
                            // still blocked, the reason is shown after filling.
                            this.monat = ersterNichtabgeschlMonatZuDatum;
                            info = new MonatAbschliessbarInfo();
                            monatAbschliessbar = SingletonBusinessFacade.Instance.IsMonatAbschliessbar(mitarbeiter.ID, monat, ref info, globaleEinstellungen);
                            // Dialog weiter ausfüllen
                        }
                    }
                    else
                    {
                        // Wenn Arbeitszeiten noch nachgetragen werden sollen
                        if (SingletonBusinessFacade.Instance.IstMitarbeiterFuerAutomArbeitszeitKonfiguriert(monat, mitarbeiter.ID))
                        {
                            // Used for every other blocking reason when the employee is set up for
                            // automatic working times; Yes posts those times for the whole month
                            // and rebuilds the dialog.
                            String message = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussMsgMitarbeiterFuerAutomArbeitzeitenVorgesehen") + "\n\n" + (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussMsgMitarbeiterFuerAutomArbeitzeitenVorgesehenOptionen");
                            String caption = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussTitle");
                            if (System.Windows.MessageBox.Show(message, caption, System.Windows.MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) == MessageBoxResult.Yes)
                            {
                                // Builds a User from the employee's ID and names and passes the
                                // month's start and end. The method itself moves both bounds one
                                // day later.
                                autoArbeitszeitNachtragen(DateTimeUtil.GetStartOfMonth(monat), DateTimeUtil.GetEndOfMonth(monat), new User(mitarbeiter.ID, mitarbeiter.SurName, mitarbeiter.FirstName));
                                // The nested call repeats the whole check with the new times and
                                // fills the controls itself, showing its own messages. That is why
                                // this run returns right after instead of filling a second time.
                                ErmittleUndFuelleDaten();

                                // Refreshes the main window's analysis window, if one is open, so
                                // it also shows the times just posted.
                                if (mainWindow.auswertungsfenster != null)
                                {
                                    mainWindow.auswertungsfenster.DialogRefresh(true);
                                }
                                return;
                            }
                        }

                        // Reached for other reasons, or when the user declines the automatic
                        // times; the reason is shown at once and the flag stops the later second
                        // message.
                        ActionNachFehler(info);
                        abschliessenFehlgeschlagen = true;
                    }
                }

                // Shows the wait cursor while the queries run and restores it when the block ends,
                // also when an exception leaves it.
                using (new WaitCursor())
                {
                    // Monatsstatus abfragen
                    UeberstundenStandDesMitarbeiters status = new UeberstundenStandDesMitarbeiters();


                    status.MitarbeiterId = mitarbeiter.ID;
                    status.Monat = monat;
                    status.KontoTyp = UeberstundenkontoTyp.Standardkonto;
                    // The status object is built only to name employee, month and standard account
                    // for this query.
                    abgeschlossen = SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(status);


                    // evtl. Kommentar besorgen
                    String kommentar = SingletonBusinessFacade.Instance.GetMonatsstandKommentar(mitarbeiter.ID, monat, abgeschlossen);

                    // Daten zur Anzeige aufbereiten
                    // Wenn abgeschlossen, dann zuerst abgeschlossenen Saldo besorgen
                    Double? abgeschlossen_kontostand_UeberstundenStandardkonto = 0;
                    // For an open month the closed balance stays at its start value of zero, so
                    // the read-only field shows zero.
                    if (abgeschlossen)
                    {
                        // The call returns a nullable value; it is read with .Value when the
                        // closed balance field is filled.
                        abgeschlossen_kontostand_UeberstundenStandardkonto = SingletonBusinessFacade.Instance.GetKontostandUeberstundenStandardkonto(mitarbeiter.ID, monat);
                    }
                    // When a closing date exists, the header gets the "already closed" text and
                    // that date in parentheses after the month name and year.
                    DateTime? abschlussdatumStandardkonto = SingletonBusinessFacade.Instance.GetAbschlussdatumUeberstundenStandardkonto(mitarbeiter.ID, monat);

                    // MonatsinfoHeader
                    String bereitsAbgeschlossenText = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussBereitsAbgeschlossen");



                    TxtMonat.Text = monat.ToString("MMMM yyyy") + (abschlussdatumStandardkonto != null ? " (" + bereitsAbgeschlossenText + ": " + abschlussdatumStandardkonto.Value.ToShortDateString() + ")" : "");
                    TxtMitarbeiter.Text = mitarbeiter.FullName;

                    TxtAbteilung.Text = mitarbeiter.OrgUnit.Name;

                    // Asks for the report over the first through the last day of monat, in the UI
                    // language from the app settings, with the application folder as base path.
                    AuswertungMonatsberichtParameter Parameter = new AuswertungMonatsberichtParameter();
                    Parameter.Monat = monat;
                    Parameter.EndDay = DateTimeUtil.GetLastDayOfMonth(Parameter.Monat);
                    Parameter.StartDay = DateTimeUtil.GetFirstDayOfMonth(Parameter.Monat);
                    Parameter.Locale = ConfigurationManager.AppSettings["UILanguage"];
                    Parameter.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory;
                    Parameter.mitarbeiter = mitarbeiter;

                    Dictionary<DateTime, TimeSpan> schichtensoll = new Dictionary<DateTime, TimeSpan>();
                    bool isZuschlagAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
                    // Every value is looked up by its MonatsberichtConst key and cast to a fixed
                    // type below. A value of another type makes the cast throw, and the method
                    // then ends in its catch block.
                    StringHashMap results = SingletonBusinessFacade.Instance.GetData4Monatsbericht(Parameter, isZuschlagAktiv, ref schichtensoll);


                    // Arbeitszeitsaldo des Monats
                    TimeSpan monatIstZeitDifSchicht = (TimeSpan)results.Value(MonatsberichtConst.BerechneteGearbeiteteZeit);
                    TimeSpan monatSollZeit = (TimeSpan)results.Value(MonatsberichtConst.SollArbeitszeit);
                    TimeSpan monatUeberstunden = (TimeSpan)results.Value(MonatsberichtConst.MonatssaldoTimespan);
                    // This report flag only feeds the overtime calculation; which controls are
                    // enabled still depends on monatAbschliessbar from IsMonatAbschliessbar.
                    bool monatAbschliessbar2 = (bool)results.Value(MonatsberichtConst.MonatAbschliessbar);
                    TimeSpan standardkontoVormonat = (TimeSpan)results.Value(MonatsberichtConst.StandardkontoVorjahr);
                    Double einstellungMonatVerfallKonto = (Double)results.Value(MonatsberichtConst.EinstellungMonatVerfallStunden);
                    Double? einstellungMonatKappungKonto = (Double?)results.Value(MonatsberichtConst.EinstellungMonatKappungStunden);
                    Double? einstellungMaxUeKonto = (double?)results.Value(MonatsberichtConst.EinstellungMaxUeberstundenStunden);
                    ZuschlagWerte zuschlagWerte = (ZuschlagWerte)results.Value(MonatsberichtConst.ZuschlagSummen);


                    // Reads the overtime taken and paid out in this month, using the report
                    // results just fetched.
                    UeberstundenEntnommen entnommeneUeberstundenStruct = SingletonBusinessFacade.Instance.GetEntnommeneUeberstunden(mitarbeiter, monat, results);

                    // All TimeSpans go in as hours (TotalHours, for example 90 minutes becomes
                    // 1.5). The result holds each step of the chain shown below: target/actual
                    // difference, after forfeit, after cap, after withdrawal, then the standard
                    // account from the previous month through to the current balance.
                    UeberstundenMonatswerte monatswerte = SingletonBusinessFacade.Instance.BerechneUeberstundenAktuell(standardkontoVormonat.TotalHours, monatUeberstunden.TotalHours, einstellungMonatVerfallKonto, einstellungMonatKappungKonto, monatAbschliessbar2, einstellungMaxUeKonto, entnommeneUeberstundenStruct);

                    // Each number is shown with two decimals through DoubleUtil.
                    TxtArbeitszeitSoll.Text = DoubleUtil.getDoubleFormatted(monatSollZeit.TotalHours, 2);
                    TxtArbeitszeitIst.Text = DoubleUtil.getDoubleFormatted(monatIstZeitDifSchicht.TotalHours, 2);
                    TxtZwSaldo0.Text = DoubleUtil.getDoubleFormatted(monatswerte.MonatSollIstDiff, 2);

                    // Gleitzeitkonto
                    // Verfall
                    TxtVerfaellt.Text = DoubleUtil.getDoubleFormatted(monatswerte.EinstellungMonatVerfall, 2);
                    TxtZwSaldo1.Text = DoubleUtil.getDoubleFormatted(monatswerte.NachVerfall, 2);

                    // Kappung
                    TxtKappungswert.Text = DoubleUtil.getDoubleFormatted(monatswerte.EinstellungMonatKappung, 2);
                    TxtAktuell.Text = DoubleUtil.getDoubleFormatted(monatswerte.NachKappung, 2);

                    // Entnahme / Auszahlung
                    TxtEntnommenGleitzeit.Text = DoubleUtil.getDoubleFormatted(monatswerte.UeGenommenArbeitszeit, 2) + " / " + DoubleUtil.getDoubleFormatted(monatswerte.UeAusgezahltArbeitszeit, 2);
                    TxtGesamtGleitzeit.Text = DoubleUtil.getDoubleFormatted(monatswerte.NachEntnahme, 2);

                    // Standardkonto
                    TxtVormonat.Text = DoubleUtil.getDoubleFormatted(monatswerte.StandardkontoVormonat, 2);
                    // Same taken / paid pair, here taken from the standard account.
                    TxtEntnommenStandardkonto.Text = DoubleUtil.getDoubleFormatted(monatswerte.UeGenommenStandardkonto, 2) + " / " + DoubleUtil.getDoubleFormatted(monatswerte.UeAusgezahltStandardkonto, 2);
                    TxtAktMonat.Text = DoubleUtil.getDoubleFormatted(monatswerte.StandardkontoNachEntnahme, 2);

                    // Gesamt
                    if (monatswerte.IstStandardkontoMaxKappung)
                    {
                        // When the standard account hits its maximum, the label switches to the
                        // capped text and the part above the maximum is shown in parentheses after
                        // the kept balance.
                        String bezeichnungText = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussBezeichnungGesamtGekappt");
                        String bezeichnungTextTrunc = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussBezeichnungRest");
                        TxtGesamtBezeichnung.Text = bezeichnungText;
                        TxtGesamtStandardkonto.Text = DoubleUtil.getDoubleFormatted(monatswerte.StandardkontoAktuell, 2) + " (" + bezeichnungTextTrunc + ": " + DoubleUtil.getDoubleFormatted(monatswerte.StandardkontoUeberlauf, 2) + ")";
                    }
                    else
                    {
                        String bezeichnungText = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussBezeichnungGesamt");
                        TxtGesamtBezeichnung.Text = bezeichnungText;
                        TxtGesamtStandardkonto.Text = DoubleUtil.getDoubleFormatted(monatswerte.StandardkontoAktuell, 2);
                    }

                    // Eingabefelder
                    TxtNeuerKontostand.Text = DoubleUtil.getDoubleFormatted(monatswerte.StandardkontoAktuell, 2);
                    // Uses the result of IsMonatAbschliessbar, which may be the rechecked value
                    // for a replaced month.
                    TxtNeuerKontostand.IsEnabled = monatAbschliessbar;
                    TxtAbgeschlKontostand.Text = DoubleUtil.getDoubleFormatted(abgeschlossen_kontostand_UeberstundenStandardkonto.Value, 2);
                    TxtKommentar.Text = kommentar;

                    // Both close buttons follow the same flag, so a blocked month can only be
                    // viewed or released.
                    btnAbschliessen.IsEnabled = monatAbschliessbar;
                    btnAbschliessenUndPDF.IsEnabled = monatAbschliessbar;

                    // Zuschlag
                    FillZuschlag(zuschlagWerte);
                    // Monatsfreigabe
                    if (abgeschlossen)
                    {
                        btnFreigeben.Visibility = Visibility.Visible;
                        // The release button appears only for closed months and is enabled only
                        // when IsMonatFreigebbar allows it; for open months it is collapsed.
                        btnFreigeben.IsEnabled = SingletonBusinessFacade.Instance.IsMonatFreigebbar(mitarbeiter.ID, monat, globaleEinstellungen);
                    }
                    else
                    {
                        btnFreigeben.Visibility = Visibility.Collapsed;
                    }

                }

                // Shows the reason once for a month that is still blocked but whose message was
                // not shown above, such as when the user declined the jump to the open month or
                // the new month is also blocked.
                if (!monatAbschliessbar && !abschliessenFehlgeschlagen)
                {
                    ActionNachFehler(info);
                }

                // Only reached when filling finished without an exception.
                btnAbschliessen.Visibility = Visibility.Visible;
                btnAbschliessenUndPDF.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                // Any failure is only logged with no message to the user.
                AppLogManager.Error(ex, LogAppModul.None);
            }
        }

        /// <summary>
        /// Builds one row per surcharge: a label from the resource "LblZuschlag_" plus the key, a
        /// TimePicker with the hours, and the short hours unit.
        /// </summary>
        private void FillZuschlag(ZuschlagWerte zuschlagWerte)
        {
            // Cleared first so that a reload, such as the nested one after posting automatic
            // times, does not add a second set of rows.
            stackZsuschlag.Children.Clear();
            if (zuschlagWerte == null)
            {
                return;
            }
            TextBlock tbheader = new TextBlock();
            tbheader.Text = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogEinstellungenGlobalGroupHeaderExtraBezahlung");
            tbheader.Margin = new Thickness(0, 5, 0, 5);
            tbheader.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold);
            stackZsuschlag.Children.Add(tbheader);
            string LblHours = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("TxtHoursKurz");
            foreach (var item in zuschlagWerte.GetValues())
            {
                StackPanel pan = new StackPanel();
                pan.Orientation = System.Windows.Controls.Orientation.Horizontal;
                pan.Height = 22;
                TextBlock tb = new TextBlock();
                tb.Width = 155;
                tb.Text = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("LblZuschlag_" + item.Key.ToString());
                tbheader.Margin = new Thickness(10, 0, 0, 5);
                pan.Children.Add(tb);
                TimePicker tp = new TimePicker();
                // The picker is loaded with TotalHours, and GetZuschlag converts its value back
                // with TimeSpan.FromHours.
                tp.Value = item.Value.TotalHours;
                tp.isDaysControl = false;
                // GetZuschlag casts this Tag back to ZuschlagComb, so the key stored here decides
                // where the edited hours are saved.
                tp.Tag = item.Key;
                tp.Height = 18;
                pan.Children.Add(tp);
                TextBlock tb1 = new TextBlock();
                tb1.Text = LblHours;
                tb1.Margin = new Thickness(5, 0, 0, 0);
                pan.Children.Add(tb1);
                stackZsuschlag.Children.Add(pan);
            }
        }
        /// <summary>
        /// Returns every element of type T under parent in document order, at any depth, by walking
        /// the logical tree.
        /// </summary>
        public static List<T> GetLogicalChildCollection<T>(object parent) where T : DependencyObject
        {
            List<T> logicalCollection = new List<T>();
            GetLogicalChildCollection(parent as DependencyObject, logicalCollection);
            return logicalCollection;
        }

        /// <summary>
        /// Depth-first walk: each DependencyObject child is added if it is a T and is then searched
        /// too, so a T nested inside another T is also found; other children such as plain strings
        /// are skipped.
        /// </summary>
        private static void GetLogicalChildCollection<T>(DependencyObject parent, List<T> logicalCollection) where T : DependencyObject
        {
            foreach (object child in System.Windows.LogicalTreeHelper.GetChildren(parent))
            {
                if (child is DependencyObject)
                {
                    DependencyObject depChild = child as DependencyObject;
                    if (child is T)
                    {
                        logicalCollection.Add(child as T);
                    }
                    GetLogicalChildCollection(depChild, logicalCollection);
                }
            }
        }
        /// <summary>
        /// Gathers the surcharge hours from every TimePicker in the panel into values for this
        /// employee and the year and month of monat. Each key gets an entry, because an empty
        /// picker gives a zero TimeSpan.
        /// </summary>
        private ZuschlagWerte GetZuschlag()
        {
            ZuschlagWerte zuschlag = new ZuschlagWerte(mitarbeiter.ID, monat.Year, monat.Month);
            foreach (object itembutton in GetLogicalChildCollection<TimePicker>(stackZsuschlag))
            {
                TimePicker tp = (TimePicker)itembutton;
                if (tp.Value.HasValue)
                {
                    // The picker holds decimal hours; for example 2.25 becomes 2 hours 15 minutes
                    // through TimeSpan.FromHours.
                    zuschlag.AddValue((ZuschlagComb)tp.Tag, TimeSpan.FromHours((double)tp.Value));
                }
                else
                {
                    zuschlag.AddValue((ZuschlagComb)tp.Tag, new TimeSpan());
                }
            }
            return zuschlag;
        }
        /// <summary>
        /// Shows the blocking reason. Only for critical errors does the box offer a fix-error
        /// button. Choosing it closes this dialog and its owner and turns on the time table's error
        /// filter for this employee and month.
        /// </summary>
        private void ActionNachFehler(MonatAbschliessbarInfo AbschliessbarInfo)
        {
            String message = NichtAbschliessbarFehlermeldungGenerieren(AbschliessbarInfo);

            String caption = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussTitle");

            EvroLorMessageBoxButton messageboxButton = EvroLorMessageBoxButton.Ok;
            if (AbschliessbarInfo.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.KritischeFehler)
                messageboxButton = EvroLorMessageBoxButton.ExitFixError;

            if (EvroLorMessageBox.Show(message, caption, messageboxButton) == EvroLorMessageBoxResult.FixError)
            {
                using (new WaitCursor())
                {
                    // The time table is taken from the owner chain before both windows are closed.
                    wndTimeTable TimeTable = this.Owner.Owner as wndTimeTable;
                    this.Close();
                    this.Owner.Close();

                    //Filter setzen
                    TimeTable.checkFilterError.IsChecked = true;
                    // Calls the filter handler directly so the check box change takes effect right
                    // away.
                    TimeTable.checkFilterError_Click(null, null);

                    //neue Daten Laden?
                    bool DatenLaden = false;

                    // Only when the time table's range is not exactly this month's start and end
                    // is the range changed and the data reloaded.
                    if (!DateTimeUtil.IsYearMonthDaySame(DateTimeUtil.GetStartOfMonth(monat), TimeTable.dateStart.SelectedDate.Value) || !DateTimeUtil.IsYearMonthDaySame(DateTimeUtil.GetEndOfMonth(monat), TimeTable.dateEnd.SelectedDate.Value))
                    {
                        // The three change handlers are taken off so that setting the start, the
                        // end and the month combo does not start three reloads; they are attached
                        // again below.
                        TimeTable.dateStart.SelectedDateChanged -= new System.EventHandler<SelectionChangedEventArgs>(TimeTable.dateStart_SelectedDateChanged);
                        TimeTable.dateEnd.SelectedDateChanged -= new System.EventHandler<SelectionChangedEventArgs>(TimeTable.dateEnd_SelectedDateChanged);
                        TimeTable.comboMonth.SelectionChanged -= new SelectionChangedEventHandler(TimeTable.comboMonth_SelectionChanged);

                        TimeTable.dateStart.SelectedDate = DateTimeUtil.GetStartOfMonth(monat);
                        TimeTable.dateEnd.SelectedDate = DateTimeUtil.GetEndOfMonth(monat);
                        // The combo index is zero-based, so month 3 selects index 2.
                        TimeTable.comboMonth.SelectedIndex = monat.Month - 1;

                        TimeTable.dateStart.SelectedDateChanged += new System.EventHandler<SelectionChangedEventArgs>(TimeTable.dateStart_SelectedDateChanged);
                        TimeTable.dateEnd.SelectedDateChanged += new System.EventHandler<SelectionChangedEventArgs>(TimeTable.dateEnd_SelectedDateChanged);
                        TimeTable.comboMonth.SelectionChanged += new SelectionChangedEventHandler(TimeTable.comboMonth_SelectionChanged);
                        DatenLaden = true;
                    }

                    // The employee is switched the same way, with its change handler off. If no
                    // LoginUser in the list has a matching ID, the combo keeps its old selection.
                    if (TimeTable.selectedtUser.ID != (long)mitarbeiter.ID)
                    {
                        TimeTable.comboUser.SelectionChanged -= new SelectionChangedEventHandler(TimeTable.comboUser_SelectionChanged);

                        TimeTable.selectedtUser = SingletonBusinessFacade.Instance.GetUserByID((long)mitarbeiter.ID, false, false, true);
                        foreach (LoginUser item in TimeTable.availableUser)
                        {
                            if (item.UserId == TimeTable.selectedtUser.ID)
                            {
                                TimeTable.comboUser.SelectedItem = item;
                                break;
                            }
                        }

                        TimeTable.comboUser.SelectionChanged += new SelectionChangedEventHandler(TimeTable.comboUser_SelectionChanged);

                        DatenLaden = true;
                    }

                    // One reload covers both the month and the employee change, run by calling the
                    // start date handler with null arguments.
                    if (DatenLaden)
                    {
                        TimeTable.dateStart_SelectedDateChanged(null, null);
                    }
                }
            }
        }
        /// <summary>
        /// Automatische Arbeitszeiten für den Mitarbeiter nachtragen
        /// </summary>
        private void autoArbeitszeitNachtragen(DateTime von, DateTime bis, User mitarbeiter)
        {
            // *** Intervall verschieben
            von = von.AddDays(1);
            // Both bounds move one day later; the loop compares only dates, so the moved end day
            // is included.
            bis = bis.AddDays(1);

            AppLogManager.Debug("#### Automatische Arbeitszeiten zw. " + von.ToShortDateString() + " und " + bis.ToShortDateString() +
                                " für Mitarbeiter '" + mitarbeiter.FullName + "' werden nachgetragen ...", LogAppModul.None);

            // The employee is looked up in the visible users list; if the ID is not there, no time
            // is posted for any day.
            List<User> users = SingletonBusinessFacade.Instance.GetVisibleUsers();
            for (DateTime date = von; date.Date <= bis.Date; date = date.AddDays(1))
            {
                foreach (User user in users)
                {
                    if (mitarbeiter.ID == user.ID)
                    {                        
                        // Posts one automatic working time per day for the matching user, passing
                        // the application description and the local IP data.
                        AutoWorktimeStatus status = SingletonBusinessFacade.Instance.InsertAutomaticWorktime4User(date, user.ID, LocalSystemUtil.ApplicationInfoDescription(typeof(MainWindow)), LocalSystemUtil.IPData());
                    }
                }
            }

            AppLogManager.Debug("#### Automatische Arbeitszeiten wurden verarbeitet.", LogAppModul.None);
        }

        /// <summary>
        /// Builds the text for the blocking reason. The resource key is the reason's Description()
        /// value, and the format arguments depend on the reason. Reasons not handled here give an
        /// empty string.
        /// </summary>
        private String NichtAbschliessbarFehlermeldungGenerieren(MonatAbschliessbarInfo info)
        {
            StringBuilder str = new StringBuilder();
            // The month format comes from the resources, so the month is written the way the UI
            // language expects.
            string monatJahrFormat = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("MonatJahrFormat");
            if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.Vormonat_offen)
            {
                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description()), info.Monat.ToString(monatJahrFormat));
                str.Append(temp);
            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.Vormonat_nicht_abgeschlossen)
            {
                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description()), info.Monat.ToString(monatJahrFormat));
                str.Append(temp);
            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.Monat_bereits_abgeschlossen)
            {
                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description()), info.Monat.ToString(monatJahrFormat));
                str.Append(temp);
            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.Mitarbeiter_im_Urlaub)
            {
                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description()), info.Mitarbeiter.FullName);
                str.Append(temp);
            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.SonderkontoMax_ueberschritten)
            {
                // Passes the reference month and the date time recording was turned on.
                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description()), info.RefZeitpunkt.Date.ToString(monatJahrFormat), info.AktivierungDerZeiterfassung.Date.ToShortDateString());
                str.Append(temp);
            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.SonderkontoMin_ueberschritten)
            {
                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description()));
                str.Append(temp);
            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.MehrEreignisseAm1_Tag)
            {
                // Passes the activation date and the first and last day of the month.
                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description()), info.AktivierungDerZeiterfassung.Date.ToShortDateString(), info.MonatAnfang.ToShortDateString(), info.MonatEnde.ToShortDateString());
                str.Append(temp);
            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.Monat_vor_Zeiterfassungseintritt)
            {
                // The "1" text includes the entry date; the "2" text is used when there is none
                // and shows only the name.
                if (info.Eintrittsdatum.HasValue)
                {
                    String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description() + "1"), info.Eintrittsdatum.Value.ToShortDateString(), info.Mitarbeiter.FullName, info.Monat.ToString(monatJahrFormat));
                    str.Append(temp);
                }
                else
                {
                    String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description() + "2"), info.Mitarbeiter.FullName);
                    str.Append(temp);
                }

            }
            else if (info.GrundAbschlussverhinderung == AbschlussVerhinderungsgrund.KritischeFehler)
            {
                // Adds one message for each kind of critical issue, joined with no separator
                // between them. Each dated message uses the day stored for that issue.
                foreach (TimeTableDayIssue item in info.KritischeFehler.Keys)
                {
                    switch (item)
                    {
                        case TimeTableDayIssue.EinProjBewWeniger24Std:
                            TimeTableDay outValue;
                            if (info.KritischeFehler.TryGetValue(item, out outValue))
                            {
                                DateTime dat = outValue.Date.Date;
                                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description() + "1"), dat.ToShortDateString());
                                str.Append(temp);
                            }

                            break;
                        case TimeTableDayIssue.MehrAnzahlProjBew:
                            if (info.KritischeFehler.TryGetValue(item, out outValue))
                            {
                                DateTime dat = outValue.Date.Date;
                                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(info.GrundAbschlussverhinderung.Description() + "2"), dat.ToShortDateString());
                                str.Append(temp);
                            }
                            break;
                        case TimeTableDayIssue.AnzahlTage:
                            if (info.KritischeFehler.TryGetValue(item, out outValue))
                            {
                                // This issue uses the text of the FalscheAnzahlProjekt reason and
                                // has no arguments.
                                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString(AbschlussVerhinderungsgrund.FalscheAnzahlProjekt.Description()));
                                str.Append(temp);
                            }
                            break;
                        case TimeTableDayIssue.Max_Arbeitszeit_ueberschritten:
                            if (info.KritischeFehler.TryGetValue(item, out outValue))
                            {
                                // Uses a fixed resource, not one based on the reason's
                                // description.
                                String temp = string.Format((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("MsgOverMaximumWorkTimeWithEnd"));
                                str.Append(temp);
                            }
                            break;
                    }
                }
            }
            
            return str.ToString();
        }

        /// <summary>
        /// Checks the new balance with the wait cursor on. If the check fails, it shows the error
        /// and keeps the dialog open. Otherwise it saves the close with the balance, the comment
        /// and the surcharges. Setting DialogResult ends a modal dialog; after an exception it is
        /// set to false.
        /// </summary>
        private void btnAbschliessen_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                GuiValidatingResult result;
                using (new WaitCursor())
                {
                    result = ValidateAbschlusswerte();
                }

                // Eingaben und Berechtigungen          
                if (result.valide == false)
                {
                    Validator.Fehlermeldung(result);
                    return;
                }

                using (new WaitCursor())
                {
                    ZuschlagWerte zuschlagWerte = GetZuschlag();
                    // Parses the same text again; the check just before ensures it is a valid
                    // decimal.
                    MonatsabschlussGuiService.MonatAbschliessen(mitarbeiter, monat, Decimal.Parse(TxtNeuerKontostand.Text), TxtKommentar.Text, zuschlagWerte);
                    DialogResult = true;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, LogAppModul.None);
                DialogResult = false;
            }
        }

        /// <summary>
        /// Only checks that the new balance text parses as a decimal in the current culture. An
        /// empty or non-numeric text fails with the field's name and a focus target; an overflow is
        /// not caught here and reaches the caller's catch.
        /// </summary>
        private GuiValidatingResult ValidateAbschlusswerte()
        {
            GuiValidatingResult result = new GuiValidatingResult();
            result.valide = true;
            result.msg = "";
            result.targetName = "";
            result.focusTarget = null;
            result.targetType = null;

            // Neuen Kontostand prüfen
            if (result.valide == true)
            {
                try
                {
                    decimal dNeuerKontostand = Decimal.Parse(TxtNeuerKontostand.Text);
                }
                catch (FormatException exc)
                {
                    AppLogManager.Error(exc, LogAppModul.None);
                    result.valide = false;
                    result.msg = exc.Message;
                    result.focusTarget = TxtNeuerKontostand;
                    result.targetName = (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsabschlussBezeichnungStandardkontoNeu");
                    result.targetType = typeof(TextBox);
                }
            }
            return result;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void btnFreigeben_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Warnmeldung
                string message = String.Format(mainWindow.GetResourceString("TxtWarnungMonatsfreigabe"), Environment.NewLine);
                String caption = mainWindow.GetResourceString("BtnFreigeben");
                if (MessageBox.Show(message, caption, MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) == MessageBoxResult.OK)
                {
                    using (new WaitCursor())
                    {
                        // Saves a release for this employee and month on the standard account,
                        // with the comment from the text box.
                        List<UeberstundenStandDesMitarbeiters> statuslist = new List<UeberstundenStandDesMitarbeiters>();
                        UeberstundenStandDesMitarbeiters status = new UeberstundenStandDesMitarbeiters();
                        status.MitarbeiterId = mitarbeiter.ID;
                        status.Monat = monat;
                        status.KontoTyp = UeberstundenkontoTyp.Standardkonto;
                        status.Kommentar = TxtKommentar.Text;
                        statuslist.Add(status);
                        SingletonBusinessFacade.Instance.MonatsfreigabeSpeichern(statuslist, true);
                    }
                    // Message Box für Feld gespeichert
                    System.Windows.MessageBox.Show((System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsfreigabeMsgSpeicherungErfolgreich"), (System.Windows.Application.Current.MainWindow as MainWindow).GetResourceString("DialogMonatsfreigabeMsgGespeichert"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    // Reached only after the save and the success message, so the dialog reports
                    // true only after a stored release.
                    DialogResult = true;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, LogAppModul.None);
                DialogResult = false;
            }
        }

        /// <summary>
        /// Closes the month exactly as btnAbschliessen_Click does, then builds the monthly report
        /// PDF and opens it. If the PDF step throws, the month is already closed but the dialog
        /// returns false.
        /// </summary>
        private void btnAbschliessenUndPDF_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                GuiValidatingResult result;
                using (new WaitCursor())
                {
                    result = ValidateAbschlusswerte();
                }

                // Eingaben und Berechtigungen          
                if (result.valide == false)
                {
                    Validator.Fehlermeldung(result);
                    return;
                }

                using (new WaitCursor())
                {
                    ZuschlagWerte zuschlagWerte = GetZuschlag();
                    MonatsabschlussGuiService.MonatAbschliessen(mitarbeiter, monat, Decimal.Parse(TxtNeuerKontostand.Text), TxtKommentar.Text, zuschlagWerte);
                    // The report covers monat from its start to its end, with the same language,
                    // path and surcharge setting as the load.
                    AuswertungMonatsberichtParameter Params = new AuswertungMonatsberichtParameter() { mitarbeiter = mitarbeiter, Monat = monat, StartDay = DateTimeUtil.GetStartOfMonth(monat), EndDay = DateTimeUtil.GetEndOfMonth(monat) };
                    Params.Locale = ConfigurationManager.AppSettings["UILanguage"];
                    Params.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory;
                    bool isZuschlagAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
                    MonatsberichtGuiService.PDFMonatsberichtOeffnen(MonatsberichtGuiService.PDFMonatsberichtGenerieren(Params, isZuschlagAktiv, ""));
                    DialogResult = true;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, LogAppModul.None);
                DialogResult = false;
            }
        }
    }
}
