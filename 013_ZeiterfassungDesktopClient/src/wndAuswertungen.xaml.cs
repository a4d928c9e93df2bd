/*
 * Shows one employee's monthly time bookings and overtime account, and exports that month as PDF
 * or Excel or opens it in a report preview or designer. Activating the employee tab runs
 * LoadTabMitarbeiter. It takes the month from the owning wndTimeTable, fills
 * monatsberichtParameter and calls DialogRefresh. DialogRefresh refills the employee combo, the
 * closing status, the per-day grid, the surcharge panel and the last closed month, all from a
 * single UeberstundenMonatswerte result. monatsberichtParameter, selectedMitarbeiter and
 * montgDisplayed are the shared state that the month buttons, date picker and combo update before
 * they refresh. The window registers itself on the main window as auswertungsfenster while open
 * and clears that link when closed.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Markup;
using System.Configuration;
using Zeiterfassung.DesktopClient.GuiLogic;
using Stimulsoft.Report.Export;
using Evrolor.Zeiterfassung.Logic.Service;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Common.WPF;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.UserManagement;
using Zeiterfassung.DesktopClient.Common;
using EvroLor.Utils;
using Microsoft.Win32;
using Stimulsoft.Report;
using EvroLor.Utils.Data.BL;
using System.Windows.Media;

namespace Zeiterfassung.DesktopClient {
	public partial class wndAuswertungen : Window {
		/// <summary>
		/// Main window, found by casting Application.Current.MainWindow. It supplies titleVersion
		/// for window and dialog titles and holds the back-reference to this window.
		/// </summary>
		private MainWindow mainWindow;
		/// <summary>
		/// Report parameters: employee, month, first and last day, locale and application path.
		/// LoadTabMitarbeiter creates a new instance each time, and every refresh and export reads
		/// it, so it is null until the employee tab has been activated once.
		/// </summary>
		public AuswertungMonatsberichtParameter monatsberichtParameter {
			get;
			set;
		}
		/// <summary>
		/// Grid rows built by FillDataGrid: one row per time booking, or one placeholder row for a
		/// day without bookings.
		/// </summary>
		public ObservableCollection<ZeitbuchungTag> zeitbuchungen {
			get {
				return _zeitbuchungen;
			}
		}
		private ObservableCollection<ZeitbuchungTag> _zeitbuchungen = new ObservableCollection<ZeitbuchungTag>();
		/// <summary>
		/// Items of ComboMitarbeiter; the constructor sets this collection as the combo's
		/// ItemsSource, so clearing and adding here changes the combo directly.
		/// </summary>
		private ObservableCollection<LoginUser> mitarbeiterliste = new ObservableCollection<LoginUser>();

		/// <summary>
		/// The cast needs the application's main window to be a MainWindow; otherwise mainWindow is
		/// null and the next line throws. Setting the thread's UI culture to the formatting culture
		/// matters because SetDatum reads CurrentUICulture to set the date picker's language.
		/// </summary>
		public wndAuswertungen() {
			InitializeComponent();

			mainWindow = Application.Current.MainWindow as MainWindow;
			mainWindow.auswertungsfenster = this;
			Thread.CurrentThread.CurrentUICulture = CultureInfo.CurrentCulture;

			ComboMitarbeiter.ItemsSource = mitarbeiterliste;
		}
		/// <summary>
		/// Tab selected last. TabsAuswertungen_SelectionChanged compares its name with the new
		/// selection so that a tab is only reloaded on a real change.
		/// </summary>
		private TabItem ActiveTab = null;
		/// <summary>
		/// Day-of-month plus weekday name, for example "05 (Monday)" under an English culture; used
		/// only on the first row of each day.
		/// </summary>
		private const string SPALTE_TAG_FORMAT = "dd (dddd)";
		private const string TAB_MITARBEITER = "TabMitarbeiter";
		private const string TAB_ABTEILUNGEN = "TabAbteilungen";
		private const string TAB_ALLGEMEIN = "TabAllgemein";
		/// <summary>
		/// Passed as the industrial-hours switch to every TimeSpanUtil formatting call in
		/// FillDataGrid; the checkbox handler updates it.
		/// </summary>
		public bool DauerInIndustriestundenAnzeigen = false;

		public List<Abteilung> abteilungen = null;

		/// <summary>
		/// Employee currently shown. It stays null until it is taken from the owner's user combo or
		/// from ComboMitarbeiter. SetMonatsberichtParameter copies it into
		/// monatsberichtParameter.mitarbeiter, and it survives a tab reload even though the
		/// parameter object does not.
		/// </summary>
		private Mitarbeiter selectedMitarbeiter = null;
		/// <summary>
		/// Month rendered by the last complete DialogRefresh. With the default check, DialogRefresh
		/// skips a month equal to this one, so callers that must redraw the same month pass false.
		/// </summary>
		private DateTime? montgDisplayed = null;

		/// <summary>
		/// Enables tabs according to the logged user's rights. In the designer it returns at once
		/// because the facade and main window are unavailable there.
		/// </summary>
		private void Window_Loaded(object sender, RoutedEventArgs e) {
			try {
				if (DesignerProperties.GetIsInDesignMode(this)) return;
				 
				Title += " " + mainWindow.titleVersion;

				int i=0;
				foreach (TabItem tabItem in this.TabsAuswertungen.Items) {
					if (tabItem.Name == TAB_MITARBEITER) {
						tabItem.IsEnabled = true;
					}
					else if (tabItem.Name == TAB_ABTEILUNGEN) {
						// The department tab is usable for user administrators or for users with
						// at least one organisational unit; otherwise it stays disabled.
						bool loggedUserIsAdmin = SingletonBusinessFacade.Instance.LoggedUserMayAdminUsers();
						OrganisationalUnitList organisationalUnits = SingletonBusinessFacade.Instance.GetOrganisationalUnitListOfLoggedUser();
						tabItem.IsEnabled = loggedUserIsAdmin || organisationalUnits.Count > 0;
					}
					else if (tabItem.Name == TAB_ALLGEMEIN) {
						// The general tab is both disabled and collapsed, so it is never shown.
						tabItem.IsEnabled = false;
						tabItem.Visibility = System.Windows.Visibility.Collapsed;
					}
					i++;
				}



				// The combo handler is attached only now. FillMitarbeiter later detaches and
				// re-attaches it around its own selection changes.
				ComboMitarbeiter.SelectionChanged += new SelectionChangedEventHandler(ComboMitarbeiter_SelectionChanged);
				TabAllgemein.IsEnabled = false;
			}
			catch (Exception ex) {
				// Any failure during loading is only logged; the window stays open with whatever
				// tab states were already set.
				AppLogManager.Error(ex);
			}
		}

		private void LoadTabAbteilungen() {
		}

		/// <summary>
		/// initializes the Tab "Mitarbeiter"
		/// </summary>
		private void LoadTabMitarbeiter() {
			// A new parameter object discards the previous month and employee, while
			// selectedMitarbeiter keeps the employee for FillMitarbeiter.
			monatsberichtParameter = new AuswertungMonatsberichtParameter();
			try {
				// The owner's month combo index is zero-based, so index 2 gives month 3, day 1.
				// The year comes from the owner's start date, or the current year when none is
				// set.
				int selIndex = ((wndTimeTable)Owner).comboMonth.SelectedIndex;
				DateTime? selDateYear = ((wndTimeTable)Owner).dateStart.SelectedDate;
				int year = DateTime.Now.Year;
				if (selDateYear != null) {
					year = selDateYear.Value.Year;
				}
				// If no month is selected (index -1), the month is 0 and the constructor throws;
				// the catch then logs it and falls back to today. An owner that is not a
				// wndTimeTable fails the same way.
				DateTime datum = new DateTime(year, selIndex + 1, 1);
				SetDatum(datum);
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
				SetDatum(DateTime.Now);
			}

			// Must run after the parameter object is created above, because it writes into it.
			SetApplicationPath();
			// Uses the default check, so if montgDisplayed already equals the new month the
			// refresh is skipped.
			DialogRefresh();
		}

		private void SetApplicationPath() {
			// The report locale comes from the UILanguage app setting and is null if that key is
			// absent. The base directory is passed as ApplicationPath.
			this.monatsberichtParameter.Locale = ConfigurationManager.AppSettings["UILanguage"];
			this.monatsberichtParameter.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory;
		}

		/// <summary>
		/// Rebuilds the employee list for the report month and restores the selection. The handler
		/// is detached while doing so because setting SelectedItem would otherwise run
		/// ComboMitarbeiter_SelectionChanged and start another DialogRefresh from inside this one.
		/// </summary>
		private void FillMitarbeiter() {
			try {
				ComboMitarbeiter.SelectionChanged -= new SelectionChangedEventHandler(ComboMitarbeiter_SelectionChanged);
				ComboMitarbeiter.SelectionChanged -= new SelectionChangedEventHandler(ComboMitarbeiter_SelectionChanged);

				mitarbeiterliste.Clear();

				// The viewable users depend on the first day of the report month, so switching
				// months can change who appears. Users flagged KeineZeitBuchungen are left out.
				List<LoginUser> cvdMitarbeiterList = LoginUserManager.CanViewUserList(DateTimeUtil.GetStartOfMonth(this.monatsberichtParameter.Monat));
				foreach (LoginUser user in cvdMitarbeiterList) {
					// Mitarbeiter ohne Zeitbuchungen (z.B. Live-Abteilungsleiter) nicht in Liste aufnehemen
					if (!user.KeineZeitBuchungen)
						mitarbeiterliste.Add(user);
				}

				// Matches by user id, converting UserId to ulong to compare it with the
				// Mitarbeiter ID. If the kept employee is not in the new list, the combo selection
				// is left unchanged.
				if (selectedMitarbeiter != null) {
					foreach (LoginUser user in mitarbeiterliste) {
						if (((ulong)user.UserId) == (selectedMitarbeiter.ID)) {
							ComboMitarbeiter.SelectedItem = user;
							break;
						}
					}
				} else {
					// On first load the employee comes from the owning window's user combo and is
					// loaded through the facade. It is written to both the field and the
					// parameter.
					LoginUser selectedUser = null;
					if (((wndTimeTable)Owner).comboUser.SelectedItem != null) {
						selectedUser = (LoginUser)((wndTimeTable)Owner).comboUser.SelectedItem;
						selectedMitarbeiter = SingletonBusinessFacade.Instance.GetMitarbeiter((ulong)selectedUser.UserId);
						monatsberichtParameter.mitarbeiter = selectedMitarbeiter;
						foreach (LoginUser user in mitarbeiterliste) {
							if (((ulong)user.UserId) == (selectedMitarbeiter.ID)) {
								ComboMitarbeiter.SelectedItem = user;
								break;
							}
						}
					} else {
						// With no employee anywhere, all three places are cleared so later calls
						// see no employee.
						this.monatsberichtParameter.mitarbeiter = null;
						selectedMitarbeiter = null;
						ComboMitarbeiter.SelectedItem = null;
					}
				}

				// Reads monatsberichtParameter.mitarbeiter, which matches selectedMitarbeiter
				// because SetDatum (through SetMonatsberichtParameter) or the owner-combo branch
				// above has already copied it.
				if (selectedMitarbeiter != null) {
					LblAbteilung.Text = monatsberichtParameter.mitarbeiter.OrgUnit.Name;
					LblPersonalnummer.Text = monatsberichtParameter.mitarbeiter.PersonnelNumber;
				}

				// Re-attaching only after all selection changes are done is what keeps the
				// selection changes above from triggering the handler.
				ComboMitarbeiter.SelectionChanged += new SelectionChangedEventHandler(ComboMitarbeiter_SelectionChanged);
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// The CalendarOpened handler is detached around the assignment so that setting the date
		/// does not run DateMonat_CalendarOpened. SetMonatsberichtParameter then copies the
		/// picker's date and the current employee into the parameters.
		/// </summary>
		private void SetDatum(DateTime monat) {
			DateMonat.Language = XmlLanguage.GetLanguage(CultureInfo.CurrentUICulture.IetfLanguageTag);

			//Unbind the Event and Set the Value
			DateMonat.CalendarOpened -= new RoutedEventHandler(DateMonat_CalendarOpened);
			DateMonat.SelectedDate = monat;
			DateMonat.CalendarOpened += new RoutedEventHandler(DateMonat_CalendarOpened);
			SetMonatsberichtParameter();
		}

		/// <summary>
		/// A null selection, which happens while the list is cleared, is ignored. The employee is
		/// reloaded only when its id differs from the current one.
		/// </summary>
		private void ComboMitarbeiter_SelectionChanged(object sender, SelectionChangedEventArgs e) {
			try {
				bool mitarbeiterChanged = false;
				if (ComboMitarbeiter.SelectedItem == null) return;
				if(selectedMitarbeiter == null || (long)selectedMitarbeiter.ID != ((LoginUser)ComboMitarbeiter.SelectedItem).UserId) {
					selectedMitarbeiter = SingletonBusinessFacade.Instance.GetMitarbeiter((ulong)((LoginUser)ComboMitarbeiter.SelectedItem).UserId);
					mitarbeiterChanged = true;
				}
				SetMonatsberichtParameter();

				LblAbteilung.Text = monatsberichtParameter.mitarbeiter.OrgUnit.Name;
				LblPersonalnummer.Text = monatsberichtParameter.mitarbeiter.PersonnelNumber;

				// When the employee changed, the month-equality check is bypassed. For example,
				// switching employee within the displayed month would otherwise return early
				// because montgDisplayed still equals Monat.
				DialogRefresh(!mitarbeiterChanged);
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Loads and renders the whole month. With mitPrufen it returns when no date is picked or
		/// the month is already displayed. There is no catch here, so exceptions reach the calling
		/// handler and montgDisplayed keeps its old value, which lets the next call retry.
		/// </summary>
		public void DialogRefresh(Boolean mitPrufen = true) {
			if (mitPrufen) {
				if (!DateMonat.SelectedDate.HasValue) return;
				if (montgDisplayed != null && this.monatsberichtParameter.Monat.CompareTo(montgDisplayed.Value) == 0) return;
			}

			Console.WriteLine("DialogRefresh");

			// Runs first so that monatsberichtParameter.mitarbeiter is set before the status and
			// overtime calls read mitarbeiterId.
			FillMitarbeiter();
			AbgeschlossenAnzeigeAktualisieren(monatsberichtParameter);


			bool zuschlagIsAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
			 // The global surcharge switch from GlobalCache goes into the calculation. The one
			 // result object feeds both the grid and the surcharge panel.
			 UeberstundenMonatswerte UeWerte = SingletonBusinessFacade.Instance.GetUeberstundenMonatswerte(monatsberichtParameter, zuschlagIsAktiv);

			FillDataGrid(UeWerte);
			FillZuschlag(UeWerte.zuschlagWerte);
			LetzteAbgeschlossenMonatAktualisieren(monatsberichtParameter);

			this.montgDisplayed = this.monatsberichtParameter.Monat;
		}

		/// <summary>
		/// Rebuilds the surcharge panel. It is cleared first so it stays empty when any gate fails:
		/// no surcharge license, the global switch off, or today's (not the report month's)
		/// surcharge type being Professional_nichtAktiv.
		/// </summary>
		private void FillZuschlag(ZuschlagWerte zuschlagWerte) {
			this.stackZsuschlag.Children.Clear();
			if(!SingletonBusinessFacade.Instance.IsZuschlagLizenzAktiviert()) {
				return;
			}
			if(!GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv) {
				return;
			}
			if(GlobalCache.Instance.ZuschlagEinstellungen.GetZuschlagTyp(DateTime.Now.Date) == ZuschlagTyp.Professional_nichtAktiv) {
				return;
			}
			TextBlock header = new TextBlock();
			header.Text = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogEinstellungenGlobalGroupHeaderExtraBezahlung");
			header.Margin = new Thickness(0, 5, 0, 5);
			header.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold);
			this.stackZsuschlag.Children.Add(header);
			string StundenAbk = ((MainWindow)Application.Current.MainWindow).GetResourceString("TxtHoursKurz");
			// The header is added before this check, so a null result shows only the header.
			if(zuschlagWerte == null) {
				return;
			}

			// Only non-zero durations get a row: a label looked up from the resource key
			// "LblZuschlag_" plus the key's ToString, then the hours formatted with the short
			// hours abbreviation.
			foreach(KeyValuePair<ZuschlagComb, TimeSpan> kvp in zuschlagWerte.GetValues()) {
				if(kvp.Value != TimeSpan.Zero) {
					StackPanel stackEntry = new StackPanel();
					stackEntry.Orientation = Orientation.Horizontal;
					TextBlock legend = new TextBlock();
					legend.Width = 155;
					legend.Text = ((MainWindow)Application.Current.MainWindow).GetResourceString("LblZuschlag_" + kvp.Key.ToString());
					header.Margin = new Thickness(10, 0, 0, 5);
					stackEntry.Children.Add(legend);
					TextBlock value = new TextBlock();
					value.Text = kvp.Value.ToString();
					value.Text = TimeSpanUtil.getTimeSpanStundenFormatted(kvp.Value, StundenAbk);
					stackEntry.Children.Add(value);
					this.stackZsuschlag.Children.Add(stackEntry);
				}
				
			}

		}

		/// <summary>
		/// Shows month name and year of the employee's last closed month in the current culture, or
		/// "-" when the facade returns none.
		/// </summary>
		private void LetzteAbgeschlossenMonatAktualisieren(AuswertungMonatsberichtParameter mp) {
			DateTimeOffset? lastAktiv = SingletonBusinessFacade.Instance.GetLetztenAbgeschlossenenMonat(mp.mitarbeiterId);
			if(lastAktiv.HasValue) {
				this.txtLastMonth.Text = lastAktiv.Value.DateTime.ToString("MMMM, yyyy");
			}
			else {
				this.txtLastMonth.Text = "-";
			}
		}
		/// <summary>
		/// Sets the closing label and status image for the report month, choosing between three
		/// states: before time recording, closed, or open.
		/// </summary>
		private void AbgeschlossenAnzeigeAktualisieren(AuswertungMonatsberichtParameter mp) {
			MitarbeiterEinstellungen mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen(mp.mitarbeiterId);
			UeberstundenStandDesMitarbeiters ueKontostand = new UeberstundenStandDesMitarbeiters();
			ueKontostand.MitarbeiterId = mp.mitarbeiterId;
			ueKontostand.Monat = mp.Monat;
			ueKontostand.KontoTyp = UeberstundenkontoTyp.UeberstundenkontoTyp_Standard;

			// True when time recording is off, or when the report month lies before the month
			// named in ZeiterfassungAktivSeit. For example, recording active from the 15th of a
			// month makes every earlier month count as before recording.
			bool keineZerf = !mitarbeiterEinstellungen.ZeiterfassungAktiv || ( mitarbeiterEinstellungen.ZeiterfassungAktiv && mitarbeiterEinstellungen.ZeiterfassungAktivSeit.HasValue && DateTimeUtil.IsMonthLess(ueKontostand.Monat, mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.Date));

			if(keineZerf) {
				LblAbgeschlossenAm.Text = "!!";
				imgMonatStatus.Source = new System.Windows.Media.Imaging.BitmapImage(new Uri("/Images/monat-status-vorZEAktivierung.png", UriKind.Relative));
			}
			else {
				if(SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(ueKontostand)) {
					// Reads the field monatsberichtParameter rather than mp; every shown caller
					// passes that same object. A closed month with no closing date leaves the
					// label empty.
					DateTime? stichtag = SingletonBusinessFacade.Instance.GetAbschlussdatumUeberstundenStandardkonto((long)monatsberichtParameter.mitarbeiterId, monatsberichtParameter.Monat);
					LblAbgeschlossenAm.Text = stichtag.HasValue ? stichtag.Value.ToShortDateString() : "";
					imgMonatStatus.Source = new System.Windows.Media.Imaging.BitmapImage(new Uri("/Images/monat-status-abgeschlossen.png", UriKind.Relative));
				} else {
					LblAbgeschlossenAm.Text = "-";
					imgMonatStatus.Source = new System.Windows.Media.Imaging.BitmapImage(new Uri("/Images/monat-status-nichtAbgeschlossen.png", UriKind.Relative));
				}
			}
			
		}

		/// <summary>
		/// Fills the day grid and the monthly summary labels. The month difference is NachEntnahme
		/// plus UeEntnommenArbeitszeit, in hours: -3.5 and 1.5 give -2 hours, which is shown in
		/// red.
		/// </summary>
		private void FillDataGrid(UeberstundenMonatswerte UeWerte) {
			TimeSpan istMinusSoll = TimeSpan.FromHours(UeWerte.NachEntnahme + UeWerte.UeEntnommenArbeitszeit);

			this.zeitbuchungen.Clear();

			// Without permission to see this user's time stamps, the grid stays empty and the
			// summary labels are blanked. txtLastMonth is written again by
			// LetzteAbgeschlossenMonatAktualisieren, which DialogRefresh calls after this method.
			if(!SingletonBusinessFacade.Instance.LoggedUserMayViewTimeStampsOfUser((long)monatsberichtParameter.mitarbeiterId)) {
				this.LblMonatIst.Text = "";
				this.LblMonatSoll.Text = "";
				this.LblMonatDiff.Text = "";
				this.LblMonatUebertrag.Text = "";
				this.BezGesamtSaldo.Text = "";
				this.LblGesamtSaldo.Text = "";
				this.txtVerfall.Text = "";
				this.txtAusZahlen.Text = "";
				this.LblAbgeschlossenAm.Text = "";
				this.txtLastMonth.Text = "";
				this.LblPersonalnummer.Text = "";
				return;
			}

			string HourAbk = ((MainWindow)Application.Current.MainWindow).GetResourceString("TxtHoursKurz");

			// NextDayString is set on the ZeitbuchungTag type itself, so it is shared by every row
			// and is set before any row is created.
			ZeitbuchungTag.NextDayString = ( (MainWindow)Application.Current.MainWindow).GetResourceString("TxtNachsterTag");

			
			// Each day yields one row per booking, or one placeholder row when it has none. Day
			// text, week values and week number are kept on at most one row per day.
			foreach (AuswertungMonatsberichtTagDto tag in UeWerte.MonatsberichtTage) {
				bool IsWeekend = tag.keineArbeitszeitGeplant;
				bool IsFeiertag = tag.feiertag;
				bool IsAnwesenheit = tag.anwesenheit;
				bool IsAbwesenheit = tag.abwesenheit;
				string abwesenheiten = tag.abwesenheitsdetailsKummuliert;
				string anwesenheiten = tag.anwesenheitsdetailsKummuliert;

				DateTime tagesdatum = tag.tagesdatum;
				string str_tag = tagesdatum.ToString(SPALTE_TAG_FORMAT, CultureInfo.CurrentCulture);
				bool IsMinusTagessaldo = tag.DiffTagesarbeitszeit.TotalMinutes < 0;

				// Week totals are formatted once per day and later blanked unless the day is
				// flagged IsWochensumme, so they show on that day's first row only.
				string WochenSum = TimeSpanUtil.getTimespanFormatted(tag.Wochensumme, DauerInIndustriestundenAnzeigen);
				string WochenSoll = TimeSpanUtil.getTimespanFormatted(tag.WochenSoll, DauerInIndustriestundenAnzeigen);
				string WochenDiff = TimeSpanUtil.getTimespanFormatted(tag.WochenDiff, DauerInIndustriestundenAnzeigen);
				;
				bool IsMinusWochensaldo = tag.WochenDiff.TotalMinutes < 0;

				bool IsWochensumme = tag.IsWochensumme;

				string kw = tag.KW.ToString();

				if (tag.zeitbuchungen.Count > 0) {
					int zeilenzahl = 1;
					foreach (Zeitbuchung zeitbuchung in tag.zeitbuchungen) {
						string soll = TimeSpanUtil.getTimespanFormatted(tag.SollTagesarbeitszeit, DauerInIndustriestundenAnzeigen);
						string tagesarbeitszeit = TimeSpanUtil.getTimespanFormatted(tag.Tagesarbeitszeit, DauerInIndustriestundenAnzeigen);
						string tagessaldo = TimeSpanUtil.getTimespanFormatted(tag.DiffTagesarbeitszeit, DauerInIndustriestundenAnzeigen);
						
						string automPausenabzug = "";
						// The automatic break deduction is shown only when it exists and is longer
						// than zero seconds; otherwise the cell stays empty.
						if (tag.DauerAutomatischerPausenabzug != null) {
							if (tag.DauerAutomatischerPausenabzug.Value.TotalSeconds > 0) {
								automPausenabzug =  TimeSpanUtil.getTimespanFormatted((TimeSpan)tag.DauerAutomatischerPausenabzug, DauerInIndustriestundenAnzeigen);
							}
						}
						
						
						// Continuation rows for the same day carry only the booking's own times
						// and flags. Day text, target, worked time, balance, break deduction, week
						// totals and week number are blanked.
						if (zeilenzahl > 1) {
							str_tag = "";
							soll = "";
							tagesarbeitszeit = "";
							tagessaldo = "";
							automPausenabzug = "";

							WochenSum = "";
							WochenSoll = "";
							WochenDiff = "";

							kw = "";
						}
						else {
							if (!IsWochensumme) {
								WochenSum = "";
								WochenSoll = "";
								WochenDiff = "";
							}
						}
						/*
						 * Die Woche in der die DataGridView-Row hinzugefügt wird muss der 
						 * im DataGridViewTextBoxColumn gefunden werden. Anhand des Datums
						 * des Montages in der aktuellen Woche kann die Woche bestimmt werden. 
						 */
						if (DateTimeUtil.GetFirstDayOfWeek(tagesdatum, CultureInfo.CurrentCulture) != tagesdatum) {
							// A month that starts in the middle of a week shows no week number for
							// that partial first week, because none of its days is the first day
							// of the week.
							kw = "";
						}

						// IsPauseInNextDay is computed per booking against this day's date. The
						// shared NextDayString set above presumably labels such rows.
						this.zeitbuchungen.Add(new ZeitbuchungTag {
							DateTag = tagesdatum,
							Tag = str_tag,
							Von = zeitbuchung.von.ToString("HH:mm:ss"),
							Bis = zeitbuchung.bis.ToString("HH:mm:ss"),
							Dauer = TimeSpanUtil.getTimespanFormatted(zeitbuchung.dauer, DauerInIndustriestundenAnzeigen),
							IsPause = zeitbuchung.zeittyp.Abwesenheit,
							IsKorrektur = zeitbuchung.korrekturbuchung,
							Kommentar = zeitbuchung.kommentar,
							KorrekturKommentar = zeitbuchung.kommentarKorrekturbuchung,
							Soll = soll,
							Tagesarbeitszeit = tagesarbeitszeit,
							Tagessaldo = tagessaldo,
							AutomPausenabzug = automPausenabzug,

							IsWochenende = IsWeekend,
							IsFeiertag = IsFeiertag,
							IsAnwesenheit = IsAnwesenheit,
							Anwesenheit = anwesenheiten,
							IsAbwesenheit = IsAbwesenheit,
							Abwesenheit = abwesenheiten,

							IsMinusTagessaldo = IsMinusTagessaldo,

							Wochensumme = WochenSum,
							WochenSoll = WochenSoll,
							WochenDiff = WochenDiff,

							IsMinusWochensaldo = IsMinusWochensaldo,

							KW = kw,

							IsWochensumme = IsWochensumme,
							IsAusGezahlt = tag.IsAusGezahtl,
							IsPauseInNextDay = zeitbuchung.IsPauseInNextDay(tagesdatum)
						});
						// Counts rows for the current day so that only the first keeps the
						// day-level values.
						zeilenzahl++;
					}


				}
				else {
					// Days without bookings follow the same week-number and week-total rules as
					// the first booking row.
					if (DateTimeUtil.GetFirstDayOfWeek(tagesdatum, CultureInfo.CurrentCulture) != tagesdatum) {
						kw = "";
					}
					if (!IsWochensumme) {
						WochenSum = "";
						WochenSoll = "";
						WochenDiff = "";
					}

					// The placeholder row has zero times and zero worked time but still shows the
					// day's target and balance from the day data.
					this.zeitbuchungen.Add(new ZeitbuchungTag {
						DateTag = tagesdatum,
						Tag = str_tag,
						Von = "00:00:00",
						Bis = "00:00:00",
						Dauer = TimeSpanUtil.getTimespanFormatted(TimeSpan.Zero, DauerInIndustriestundenAnzeigen),
						IsPause = false,
						IsKorrektur = false,
						Kommentar = "",
						Soll = TimeSpanUtil.getTimespanFormatted(tag.SollTagesarbeitszeit, DauerInIndustriestundenAnzeigen),
						Tagesarbeitszeit = TimeSpanUtil.getTimespanFormatted(TimeSpan.Zero, DauerInIndustriestundenAnzeigen),
						Tagessaldo = TimeSpanUtil.getTimespanFormatted(tag.DiffTagesarbeitszeit, DauerInIndustriestundenAnzeigen),
						AutomPausenabzug = "",

						IsWochenende = IsWeekend,
						IsFeiertag = IsFeiertag,
						IsAnwesenheit = IsAnwesenheit,
						Anwesenheit = anwesenheiten,
						IsAbwesenheit = IsAbwesenheit,
						Abwesenheit = abwesenheiten,

						IsMinusTagessaldo = IsMinusTagessaldo,

						Wochensumme = WochenSum,
						WochenSoll = WochenSoll,
						WochenDiff = WochenDiff,

						IsMinusWochensaldo = IsMinusWochensaldo,

						KW = kw,

						IsWochensumme = IsWochensumme,
						KorrekturKommentar = null,
						IsAusGezahlt = tag.IsAusGezahtl
					});
				}
			}

			// Month actual and target hours use the short hours abbreviation and honour the
			// industrial-hours setting.
			LblMonatIst.Text = TimeSpanUtil.getTimeSpanStundenFormatted(UeWerte.Arbeitszeit, HourAbk, DauerInIndustriestundenAnzeigen);
			LblMonatSoll.Text = TimeSpanUtil.getTimeSpanStundenFormatted(UeWerte.SollArbeitszeit, HourAbk, DauerInIndustriestundenAnzeigen);

			if (istMinusSoll.TotalHours < 0) {
				LblMonatDiff.Foreground = new SolidColorBrush(Colors.Red);
			}
			else {
				LblMonatDiff.Foreground = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FF196DB9"));
			}
			LblMonatDiff.Text = TimeSpanUtil.getTimeSpanStundenFormatted(istMinusSoll, HourAbk, DauerInIndustriestundenAnzeigen);

			Evrolor.Zeiterfassung.Data.User mitarbeiter = SingletonBusinessFacade.Instance.GetUserByID((long)monatsberichtParameter.mitarbeiterId, false, false, true, false, false);
			Dictionary<DateTime, TimeSpan> Vormonte = new Dictionary<DateTime, TimeSpan>();
			// Carry-over from earlier months. The dictionary passed by ref receives per-month
			// values from the call; only the returned total is shown.
			TimeSpan uebertragVondavor = SingletonBusinessFacade.Instance.GetUebertragFuerMonat(mitarbeiter, monatsberichtParameter.Monat, ref Vormonte);

			LblMonatUebertrag.Text = TimeSpanUtil.getTimeSpanStundenFormatted(uebertragVondavor, HourAbk, DauerInIndustriestundenAnzeigen);



			UeberstundenStandDesMitarbeiters ueKontostand = new UeberstundenStandDesMitarbeiters();
			ueKontostand.MitarbeiterId = monatsberichtParameter.mitarbeiterId;
			ueKontostand.Monat = monatsberichtParameter.Monat;
			ueKontostand.KontoTyp = UeberstundenkontoTyp.UeberstundenkontoTyp_Standard;

			// For a closed month the total is the stored balance of the standard overtime account.
			// For an open month it is the calculated StandardkontoNachKappung, and the caption
			// text changes to match.
			TimeSpan gesamtsaldo;
			if (SingletonBusinessFacade.Instance.IsMonatAbgeschlossen(ueKontostand)) {
				gesamtsaldo = TimeSpan.FromHours((double)SingletonBusinessFacade.Instance.GetKontostandUeberstundenStandardkonto((long)monatsberichtParameter.mitarbeiterId, monatsberichtParameter.Monat));
				this.BezGesamtSaldo.Text = ((MainWindow)Application.Current.MainWindow).GetResourceString("TxtGesamtSaldoAbgeschlossen") + ":";
			}
			else {
				gesamtsaldo = TimeSpan.FromHours(UeWerte.StandardkontoNachKappung);
				this.BezGesamtSaldo.Text = ((MainWindow)Application.Current.MainWindow).GetResourceString("TxtGesamtSaldo") + ":";
			}


			this.LblGesamtSaldo.Text = TimeSpanUtil.getTimeSpanStundenFormatted(gesamtsaldo, HourAbk, DauerInIndustriestundenAnzeigen);

			TimeSpan span = TimeSpanUtil.FromDoubleHours(UeWerte.Verfallen);
			this.txtVerfall.Text = TimeSpanUtil.getTimeSpanStundenFormatted(span, HourAbk, DauerInIndustriestundenAnzeigen);


			// The sign is flipped before formatting: a UeEntnommenArbeitszeit of 4 becomes a span
			// of -4 hours.
			span = TimeSpanUtil.FromDoubleHours(-UeWerte.UeEntnommenArbeitszeit);
			this.txtAusZahlen.Text = TimeSpanUtil.getTimeSpanStundenFormatted(span, HourAbk, DauerInIndustriestundenAnzeigen);


			// The expiry row is collapsed to zero height when EinstellungMonatVerfall is 0, and
			// takes one star share otherwise.
			if (UeWerte.EinstellungMonatVerfall == 0) {
				this.rowVerfall.Height = new GridLength(0);
			}
			else {
				this.rowVerfall.Height = new GridLength(1, GridUnitType.Star);
			}
		}

		#region event handler
		/// <summary>
		/// Normalises to day 1 before AddMonths, so stepping back from the 31st always lands on the
		/// 1st of the previous month. Because the month then differs from montgDisplayed,
		/// DialogRefresh does run.
		/// </summary>
		private void BtnBlaetternZurueck_Click(object sender, RoutedEventArgs e) {
			try {
				DateTime tempDate = new DateTime(this.monatsberichtParameter.Monat.Year, this.monatsberichtParameter.Monat.Month, 1, 0, 0, 0, 0);
				this.monatsberichtParameter.Monat = tempDate.AddMonths(-1);
				SetDatum(this.monatsberichtParameter.Monat);
				DialogRefresh();
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Same as the back button, stepping forward one month from day 1.
		/// </summary>
		private void BtnBlaetternVorwaerts_Click(object sender, RoutedEventArgs e) {
			try {
				DateTime tempDate = new DateTime(this.monatsberichtParameter.Monat.Year, this.monatsberichtParameter.Monat.Month, 1, 0, 0, 0, 0);
				this.monatsberichtParameter.Monat = tempDate.AddMonths(1);
				SetDatum(this.monatsberichtParameter.Monat);
				DialogRefresh();
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Generates the monthly PDF with an empty folder name and opens the resulting file.
		/// </summary>
		private void BtnPdfExport_Click(object sender, RoutedEventArgs e) {
			try {
				bool zuschlagIsAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
				MonatsberichtGuiService.PDFMonatsberichtOeffnen(MonatsberichtGuiService.PDFMonatsberichtGenerieren(monatsberichtParameter, zuschlagIsAktiv, ""));
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		private void listTimeTable_MouseDoubleClick(object sender, MouseButtonEventArgs e) {
		}

		private void listTimeTable_ContextMenuOpening(object sender, System.Windows.Controls.ContextMenuEventArgs e) {

		}

		/// <summary>
		/// Compares the report month with the picker's DisplayDate, not SelectedDate.
		/// SelectedDateChanged is detached while SetDatum assigns the date so the assignment does
		/// not run this handler again.
		/// </summary>
		private void DateMonat_SelectedDateChanged(object sender, SelectionChangedEventArgs e) {
			try {
				if (monatsberichtParameter.Monat.CompareTo(((DatePicker)sender).DisplayDate) != 0) {
					DateMonat.SelectedDateChanged -= new EventHandler<SelectionChangedEventArgs>(DateMonat_SelectedDateChanged);
					SetDatum(((DatePicker)sender).DisplayDate);
					DateMonat.SelectedDateChanged += new EventHandler<SelectionChangedEventArgs>(DateMonat_SelectedDateChanged);
					SetMonatsberichtParameter();
					DialogRefresh();
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}

		}

		/// <summary>
		/// Always copies the current employee. The month fields change only when a date is
		/// selected: StartDay and EndDay become that month's first and last day, and Monat takes
		/// the picked date as is.
		/// </summary>
		private void SetMonatsberichtParameter() {
			this.monatsberichtParameter.mitarbeiter = this.selectedMitarbeiter;
			if (DateMonat.SelectedDate != null) {
				this.monatsberichtParameter.StartDay = DateTimeUtil.GetFirstDayOfMonth(DateMonat.SelectedDate.Value);
				this.monatsberichtParameter.EndDay = DateTimeUtil.GetLastDayOfMonth(DateMonat.SelectedDate.Value);
				this.monatsberichtParameter.Monat = DateMonat.SelectedDate.Value;
			}
		}

		/// <summary>
		/// A left click opens the button's context menu by injecting a right mouse-up through the
		/// InputManager, but only when the menu is not already open. Marking the click handled
		/// stops it from going further.
		/// </summary>
		private void BtnExport_Click(object sender, RoutedEventArgs e) {
			try {
				if (!BtnExport.ContextMenu.IsOpen) {
					e.Handled = true;
					MouseButtonEventArgs args = new MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Right) { RoutedEvent = Mouse.MouseUpEvent, Source = sender };
					InputManager.Current.ProcessInput(args);
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		private void BtnBerichte_Click(object sender, RoutedEventArgs e) {
			try {
				if (!BtnBerichte.ContextMenu.IsOpen) {
					e.Handled = true;
					MouseButtonEventArgs args = new MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Right) { RoutedEvent = Mouse.MouseUpEvent, Source = sender };
					InputManager.Current.ProcessInput(args);
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}


		/// <summary>
		/// Setting DialogResult closes the window only when it was opened with ShowDialog; on a
		/// modeless window WPF throws InvalidOperationException, which is logged here.
		/// </summary>
		private void btnCancel_Click(object sender, RoutedEventArgs e) {
			try {
				this.DialogResult = false;
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// An indeterminate checkbox (IsChecked null) leaves the setting as it was before the
		/// refresh.
		/// </summary>
		private void ChkDauerInIndustriestunden_Click(object sender, RoutedEventArgs e) {
			try {
				if (ChkDauerInIndustriestunden.IsChecked != null) {
					DauerInIndustriestundenAnzeigen = (bool)ChkDauerInIndustriestunden.IsChecked;
				}
				DialogRefresh();
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Opens the month-closing dialog modally for the current employee and month. A true result
		/// refreshes only the closing status and last closed month, not the grid.
		/// </summary>
		private void BtnMonatsabschluss_Click(object sender, RoutedEventArgs e) {
			try {
				WndMonatsabschluss wndMA = new WndMonatsabschluss(monatsberichtParameter.mitarbeiter, monatsberichtParameter.Monat);
				wndMA.Owner = Window.GetWindow(this);
				bool? result = wndMA.ShowDialog();

				//Wenn es änderungen gab refresh wegen kappung
				if (result != null && ((bool)result)) {
					AbgeschlossenAnzeigeAktualisieren(monatsberichtParameter);
					LetzteAbgeschlossenMonatAktualisieren(monatsberichtParameter);
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// SelectionChanged is a routed event, so if it bubbles here from nested selectors, the tab
		/// name comparison keeps those from reloading the tab. The first selection always loads.
		/// </summary>
		private void TabsAuswertungen_SelectionChanged(object sender, SelectionChangedEventArgs e) {
			try {
				if (DesignerProperties.GetIsInDesignMode(this)) return;
				TabItem oldActiveTab = ActiveTab;
				ActiveTab = TabsAuswertungen.SelectedItem as TabItem;
				if (oldActiveTab != null) {
					if (!oldActiveTab.Name.Equals(ActiveTab.Name)) {
						WechselDesAktivenTabs();
					}
				} else {
					WechselDesAktivenTabs();
				}

			}

			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Dispatches by tab name; only the employee tab loads data.
		/// </summary>
		private void WechselDesAktivenTabs() {
			if (ActiveTab == null) return;
			if (ActiveTab.Name.Equals(TAB_MITARBEITER)) {
				LoadTabMitarbeiter();
			} else if (ActiveTab.Name.Equals(TAB_ABTEILUNGEN)) {
				LoadTabAbteilungen();
			} else if (ActiveTab.Name.Equals(TAB_ALLGEMEIN)) {

			}
		}
		private void ListeAbteilungen_SelectionChanged(object sender, SelectionChangedEventArgs e) {
		}


		/// <summary>
		/// Also opens the drop-down of DateMonatAbteilungen. It then finds the calendar inside the
		/// picker's PART_Popup and switches it to year view so the user picks a month rather than a
		/// day.
		/// </summary>
		private void DateMonat_CalendarOpened(object sender, RoutedEventArgs e) {
			try {
				DateMonatAbteilungen.IsDropDownOpen = true;

				DatePicker dp = sender as DatePicker;

				if (dp != null) {
					if (dp.Template.FindName("PART_Popup", dp) is Popup popup && popup.Child is System.Windows.Controls.Calendar cal) {

						cal.DisplayModeChanged += new EventHandler<CalendarModeChangedEventArgs>(DateMonat_DisplayModeChanged);
						cal.DisplayMode = CalendarMode.Year;
					}
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}
		/// <summary>
		/// A switch from year view to month view means a month was clicked. Its DisplayDate becomes
		/// the selected date and the drop-down closes, so no day has to be chosen.
		/// </summary>
		private void DateMonat_DisplayModeChanged(object sender, CalendarModeChangedEventArgs e) {
			try {
				if (e.OldMode == CalendarMode.Year && e.NewMode == CalendarMode.Month) {
					System.Windows.Controls.Calendar cal = sender as System.Windows.Controls.Calendar;
					if (cal != null) {
						DateMonat.SelectedDate = cal.DisplayDate;
						DateMonat.IsDropDownOpen = false;
					}
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		#region Kontentverlauf
		/// <summary>
		/// Builds the yearly account history under a wait cursor and takes the generated file's
		/// temporary path from the result. After the save dialog it copies that file to the chosen
		/// name, deletes the temporary file once the copy exists, and opens the copy. A missing
		/// "tempPath" key leaves an empty path, which makes File.Copy throw; that is caught and
		/// logged.
		/// </summary>
		private void BtnPdfKontenverlauf_Click(object sender, RoutedEventArgs e) {
			try {
				using(new WaitCursor()) {
					string tempPath = "";
					StringHashMap hash = SingletonBusinessFacade.Instance.GetJahresverlaufKontenPdf(monatsberichtParameter);
					if(hash.ContainsKey("tempPath")) {
						tempPath = (string)hash.Value("tempPath");
					}
					SaveFileDialog dlg = new SaveFileDialog();
					dlg.Title = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileTitle");
					dlg.Title += " " + mainWindow.titleVersion;
					dlg.FileName = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileFilenameKontenverlaufMitarbeiter") + " " + monatsberichtParameter.mitarbeiter.FullName + " " + monatsberichtParameter.Monat.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameJahrFormat")) + ".pdf";
					dlg.Filter = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavePdfFileFilter");
					dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
					dlg.FilterIndex = 1;
					bool? result = dlg.ShowDialog();
					if(result != null) {
						if(result.Value) {
							File.Copy(tempPath, dlg.FileName, true);
							if(File.Exists(dlg.FileName)) {
								File.Delete(tempPath);
								FileUtil.DefaultLaunch(dlg.FileName);
							}
						}
					}
				}
			}
			catch(Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Generates the account history again and opens the report object in the report designer
		/// when the result contains one.
		/// </summary>
		private void BtnDesignerKontenverlauf_Click(object sender, RoutedEventArgs e) {
			try {
				StringHashMap hash = SingletonBusinessFacade.Instance.GetJahresverlaufKontenPdf(monatsberichtParameter);
				string tempPath = "";
				if(hash.ContainsKey("tempPath")) {
					tempPath = (string)hash.Value("tempPath");
				}
				if(hash.ContainsKey("report")) {
					StiReport report = (StiReport)hash.Value("report");
					report.Design();
				}
			}
			catch(Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Exports the account history report object to the chosen .xls file with a one-page header
		/// and footer. The temporary file is deleted only after the export file exists.
		/// </summary>
		private void BtnExcelKontenverlauf_Click(object sender, RoutedEventArgs e) {
			try {
				string tempPath = "";
				StringHashMap hash = SingletonBusinessFacade.Instance.GetJahresverlaufKontenPdf(monatsberichtParameter);
				if(hash.ContainsKey("tempPath")) {
					tempPath = (string)hash.Value("tempPath");
				}
				if(hash.ContainsKey("report")) {
					StiReport report = (StiReport)hash.Value("report");
					SaveFileDialog dlg = new SaveFileDialog();
					dlg.Title = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileTitle");
					dlg.Title += " " + mainWindow.titleVersion;
					dlg.FileName = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileFilenameKontenverlaufMitarbeiter") + " " + monatsberichtParameter.mitarbeiter.FullName + " " + monatsberichtParameter.Monat.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameJahrFormat")) + ".xls";
					dlg.Filter = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveExcelFileFilter");
					dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
					dlg.FilterIndex = 1; // 1: "Excel-Worksheet (xls)|*.xls";
					bool? result = dlg.ShowDialog();
					if(result != null) {
						if(result.Value) {
							StiExcelExportSettings excelSettings = new StiExcelExportSettings();
							excelSettings.UseOnePageHeaderAndFooter = true;
							report.ExportDocument(StiExportFormat.Excel, dlg.FileName, excelSettings);
							if(File.Exists(dlg.FileName)) {
								File.Delete(tempPath);
								FileUtil.DefaultLaunch(dlg.FileName);
							}
						}
					}
				}
			}
			catch(Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Generates the account history and shows the report preview window.
		/// </summary>
		private void BtnVorschauKontenverlauf_Click(object sender, RoutedEventArgs e) {
			try {
				string tempPath = "";
				StringHashMap hash = SingletonBusinessFacade.Instance.GetJahresverlaufKontenPdf(monatsberichtParameter);
				if(hash.ContainsKey("tempPath")) {
					tempPath = (string)hash.Value("tempPath");
				}
				if(hash.ContainsKey("report")) {
					StiReport report = (StiReport)hash.Value("report");
					report.Show();
				}
			}
			catch(Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Opens the history button's context menu on left click, using the same injected right
		/// mouse-up as the export button.
		/// </summary>
		private void BtnKontenverlauf_Click(object sender, RoutedEventArgs e) {
			try {
				if(!BtnKontenverlauf.ContextMenu.IsOpen) {
					e.Handled = true;
					MouseButtonEventArgs args = new MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Right) { RoutedEvent = Mouse.MouseUpEvent, Source = sender };
					InputManager.Current.ProcessInput(args);
				}
			}
			catch(Exception ex) {
				AppLogManager.Error(ex);
			}
		}
		#endregion Kontentverlauf

		#region Export Kontoausweis
		/// <summary>
		/// Exports the monthly report to Excel. The default file name is built from resources, the
		/// employee's full name and the month, then the file is exported, the temporary file
		/// deleted and the result opened.
		/// </summary>
		private void BtnExcelExport_Click(object sender, RoutedEventArgs e) {
			try {

				string tempPath = "";
				bool zuschlagIsAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
				StringHashMap hash = SingletonBusinessFacade.Instance.GetMonatsberichtPdfPfad(monatsberichtParameter, zuschlagIsAktiv);
				if (hash.ContainsKey("tempPath")) {
					tempPath = (string)hash.Value("tempPath");
				}
				if (hash.ContainsKey("report")) {
					StiReport report = (StiReport)hash.Value("report");
					SaveFileDialog dlg = new SaveFileDialog();
					dlg.Title = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileTitle");
					dlg.Title += " " + mainWindow.titleVersion;
					dlg.FileName = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileFilename") + " " + monatsberichtParameter.mitarbeiter.FullName + " " + monatsberichtParameter.Monat.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameMonatFormat")) + ".xls";
					dlg.Filter = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveExcelFileFilter");
					dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
					dlg.FilterIndex = 1; // 1: "Excel-Worksheet (xls)|*.xls";
					bool? result = dlg.ShowDialog();
					if (result != null) {
						if (result.Value) {
							StiExcelExportSettings excelSettings = new StiExcelExportSettings();
							excelSettings.UseOnePageHeaderAndFooter = true;
							report.ExportDocument(StiExportFormat.Excel, dlg.FileName, excelSettings);
							if (File.Exists(dlg.FileName)) {
								File.Delete(tempPath);
								FileUtil.DefaultLaunch(dlg.FileName);
							}
						}
					}
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Generates the monthly report and opens its preview.
		/// </summary>
		private void BtnVorschauExport_Click(object sender, RoutedEventArgs e) {
			try {
				string tempPath = "";
				bool zuschlagIsAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
				StringHashMap hash = SingletonBusinessFacade.Instance.GetMonatsberichtPdfPfad(monatsberichtParameter, zuschlagIsAktiv);
				if (hash.ContainsKey("tempPath")) {
					tempPath = (string)hash.Value("tempPath");
				}
				if (hash.ContainsKey("report")) {
					StiReport report = (StiReport)hash.Value("report");
					report.Show();
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Generates the monthly report and opens it in the report designer.
		/// </summary>
		private void BtnDesignerExport_Click(object sender, RoutedEventArgs e) {
			try {
				string tempPath = "";
				bool zuschlagIsAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
				StringHashMap hash = SingletonBusinessFacade.Instance.GetMonatsberichtPdfPfad(monatsberichtParameter, zuschlagIsAktiv);
				if (hash.ContainsKey("tempPath")) {
					tempPath = (string)hash.Value("tempPath");
				}
				if (hash.ContainsKey("report")) {
					StiReport report = (StiReport)hash.Value("report");
					report.Design();
				}
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}
		#endregion

		#region Berichte

		/// <summary>
		/// Opens a modeless options window for the monthly attendance and absence report.
		/// </summary>
		private void BerichtMonatlichAnwesenheitenAbwesenheiten_Click(object sender, RoutedEventArgs e) {
			try {
				WndBerichtsoptionen wnd = new WndBerichtsoptionen(BerichtTyp.MonatsberichtAnwesenheitenAbwesenheiten);
				wnd.Show();
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}
		}

		/// <summary>
		/// Opens a modeless options window for the weekly report type.
		/// </summary>
		private void BerichtWochentlichKleinstarbeitnehmer_Click(object sender, RoutedEventArgs e) {
			try {
				WndBerichtsoptionen wnd = new WndBerichtsoptionen(BerichtTyp.WochenberichtKleinstarbeitnehmer);
				wnd.Show();
			}
			catch (Exception ex) {
				AppLogManager.Error(ex);
			}

		}
		#endregion

		#region Abteilungen


		private void panelAuswertungAbteilung_Loaded(object sender, RoutedEventArgs e) {
		}

		/// <summary>
		/// Exports one employee's monthly PDF into folderName for callers outside this window. It
		/// needs monatsberichtParameter to exist, that is, the employee tab must have been loaded
		/// once. A given date moves the month to its first day. DialogRefresh keeps its default
		/// check, so it skips rendering when that month is already displayed.
		/// </summary>
		public void BtnPdfExportAbteilungenEinzeln(ulong mitarbeiterID, string folderName, DateTime? dateTime) {
			if(dateTime != null) {
				this.monatsberichtParameter.Monat = DateTimeUtil.GetFirstDayOfMonth(((DateTime)dateTime));
				this.monatsberichtParameter.StartDay = DateTimeUtil.GetFirstDayOfMonth(((DateTime)dateTime));
				this.monatsberichtParameter.EndDay = DateTimeUtil.GetLastDayOfMonth(((DateTime)dateTime));
			}
			this.monatsberichtParameter.Locale = ConfigurationManager.AppSettings["UILanguage"];
			this.monatsberichtParameter.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory;
			this.monatsberichtParameter.mitarbeiter = SingletonBusinessFacade.Instance.GetMitarbeiter(mitarbeiterID);

			DialogRefresh();


			bool zuschlagIsAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
			MonatsberichtGuiService.PDFMonatsberichtOeffnen(MonatsberichtGuiService.PDFMonatsberichtGenerieren(this.monatsberichtParameter, zuschlagIsAktiv, folderName));
		}

		/// <summary>
		/// Exports one employee's monthly Excel file into folderName, keeping the current month.
		/// The file name is built the same way as in the interactive Excel export, and the file is
		/// opened after export.
		/// </summary>
		public void BtnExcelExportAbteilungenEinzeln(ulong mitarbeiterID, string folderName) {
			monatsberichtParameter.mitarbeiter = SingletonBusinessFacade.Instance.GetMitarbeiter(mitarbeiterID);
			DialogRefresh();

			string fileName = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileFilename") + " " + monatsberichtParameter.mitarbeiter.FullName + " " + monatsberichtParameter.Monat.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameMonatFormat")) + ".xls";
			string fullFile = Path.Combine(folderName, fileName);
			string tempPath = "";
			bool zuschlagIsAktiv = GlobalCache.Instance.GlobaleEinstellungen.ZuschlagIsAktiv;
			StringHashMap hash = SingletonBusinessFacade.Instance.GetMonatsberichtPdfPfad(monatsberichtParameter, zuschlagIsAktiv);
			if(hash.ContainsKey("tempPath")) {
				tempPath = (string)hash.Value("tempPath");
			}
			if(hash.ContainsKey("report")) {
				StiReport report = (StiReport)hash.Value("report");

				StiExcelExportSettings excelSettings = new StiExcelExportSettings();
				excelSettings.UseOnePageHeaderAndFooter = true;
				report.ExportDocument(StiExportFormat.Excel, fullFile, excelSettings);
				if(File.Exists(fullFile)) {
					File.Delete(tempPath);
					FileUtil.DefaultLaunch(fullFile);
				}
			}
		}

		#endregion


		private void listTimeTable_SelectionChanged(object sender, SelectionChangedEventArgs e) {
		}
		#endregion



		/// <summary>
		/// Removes this window from the main window's back-reference so it no longer points at a
		/// closed window.
		/// </summary>
		private void Window_Closed(object sender, EventArgs e) {
			try {
				mainWindow.auswertungsfenster = null;
			}
			catch(Exception ex) {
				AppLogManager.Error(ex);
			}
		}
	}
}
