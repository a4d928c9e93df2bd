/*
 * Lists the payment and time-off ("Gezahlt"/"Abgefeiert") calendar entries of one employee,
 * filtered by kind, date range and a zero-hours flag. Entries can be created, edited and deleted,
 * and reports can be produced from the same filter. On load, the window fills the employee and
 * kind lists, sets the default dates, selects a kind and runs the first search. Every search,
 * report button and refresh reads its filter straight from the controls, so a kind must be
 * selected in comboArt before any of them runs. The edit right is read per employee in SetButtons
 * and cached for the context menu.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Logic;
using Microsoft.Win32;
using Stimulsoft.Report;
using Stimulsoft.Report.Export;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Interaktionslogik für WndZahlungsuebersicht.xaml
    /// </summary>
    public partial class WndZahlungsuebersicht : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Taken from the application's main window. It supplies localized resource strings, the
        /// title suffix and the logged-in user.
        /// </summary>
        private MainWindow mainWindow;
        /// <summary>
        /// The kind filter held apart from the combo box. comboArt_SelectionChanged keeps it in
        /// sync, and SetSelectedArt writes it back into the combo.
        /// </summary>
        private UberstundenEintragArt AusgewaehlteArt;
        public Evrolor.Zeiterfassung.Data.Mitarbeiter AusgewaehlterMitarbeiter { get; set; }
        private List<LabelValueObject> ArtListe = new List<LabelValueObject>();
        private GridViewColumnHeader listViewSortCol = null;
        private Common.SortAdorner listViewSortAdorner = null;
        /// <summary>
        /// The column and direction of the last header click, passed to the PDF report. The initial
        /// sort by "Tag" does not set them, so until a header is clicked the column is null and the
        /// direction is the enum default, Ascending.
        /// </summary>
        string aktSortColumn;
        ListSortDirection aktSortDirection;
        /// <summary>
        /// The employee to preselect, given by the caller. Zero means no preselection.
        /// </summary>
        private ulong firstSelectedUserId;
        /// <summary>
        /// Cached by SetButtons for the selected employee and read when the context menu opens. It
        /// stays false until an employee has been selected.
        /// </summary>
        private bool loggedUserMayEditUserZahlungs = false;

        public event PropertyChangedEventHandler PropertyChanged;

        public ObservableCollection<EvroLor.Utils.CalendarEntry> GezahltUndAbgefeiert { get; set; } = new ObservableCollection<EvroLor.Utils.CalendarEntry>();
        public ObservableCollection<Evrolor.Zeiterfassung.Data.Mitarbeiter> MitarbeiterListe { get; set; } = new ObservableCollection<Evrolor.Zeiterfassung.Data.Mitarbeiter>();

        /// <summary>
        /// These initial values are replaced in Window_Loaded by a wider range. They match the
        /// range that ResetZeitraum restores.
        /// </summary>
        private DateTime ZeitraumVon = DateTime.Now.AddMonths(-1);
        private DateTime ZeitraumBis = DateTime.Now;

        public WndZahlungsuebersicht(ulong userId)
        {
            this.InitializeComponent();

            mainWindow = System.Windows.Application.Current.MainWindow as MainWindow;
            firstSelectedUserId = userId;
        }

        /// <summary>
        /// Builds the three kind choices with localized labels. It appends without clearing, so a
        /// second call would duplicate the entries.
        /// </summary>
        private void FillArtListe()
        {
            var ArtAlle = new LabelValueObject(this.mainWindow.GetResourceString(Evrolor.Zeiterfassung.Data.Overtime.UberstundenEintragArt.Alle.Description()), UberstundenEintragArt.Alle);
            var ArtGezahlt = new LabelValueObject(this.mainWindow.GetResourceString(Evrolor.Zeiterfassung.Data.Overtime.UberstundenEintragArt.Gezahlt.Description()), UberstundenEintragArt.Gezahlt);
            var ArtAbgefeiert = new LabelValueObject(this.mainWindow.GetResourceString(Evrolor.Zeiterfassung.Data.Overtime.UberstundenEintragArt.Abgefeiert.Description()), UberstundenEintragArt.Abgefeiert);

            ArtListe.Add(ArtAlle);
            ArtListe.Add(ArtGezahlt);
            ArtListe.Add(ArtAbgefeiert);
        }

        /// <summary>
        /// The order matters. ItemsSource must be set before SetSelectedArt can find an item, and
        /// ExecuteSearch casts comboArt.SelectedItem, so it needs that selection.
        /// FillComboMitarbeiter runs first so the preselected employee exists before the search.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            this.Title = this.Title + " " + mainWindow.titleVersion;
            FillComboMitarbeiter();
            FillArtListe();
            // Opens with a three-month window around today. For example, loaded on 15 March, the
            // range is 15 January to 15 April.
            SetZeitraumVon();
            SetZeitraumBis();
            comboArt.ItemsSource = ArtListe;
            VonDatePicker.SelectedDate = ZeitraumVon;
            BisDatePicker.SelectedDate = ZeitraumBis;
            SetSelectedArt();
            ExecuteSearch();
            // Sets only the view's SortDescriptions. No header adorner is created and
            // listViewSortCol stays null, so the first header click always sorts ascending.
            SetInitialSortingMitarbeiter("Tag", ListSortDirection.Ascending);
        }

        private void SetZeitraumBis()
        {
            ZeitraumBis = System.DateTime.Now.AddMonths(1);
        }

        private void SetZeitraumVon()
        {
            ZeitraumVon = System.DateTime.Now.AddMonths(-2);
        }

        /// <summary>
        /// Called from the reset and on every employee change, so both also uncheck the "all
        /// employees" and zero-hours boxes and re-enable the employee combo.
        /// </summary>
        private void SetButtons()
        {
            chkAlleMitarbeiter.IsChecked = false;
            chkNullStunden.IsChecked = false;

            comboMitarbeiter.IsEnabled = true;
            btnNewOvertimeEntry.IsEnabled = true;


            // Without a selected employee the edit right is not read and the buttons keep the
            // states set above. From the selection handler, an exception here is only logged.
            if (this.AusgewaehlterMitarbeiter == null)
                return;
            this.loggedUserMayEditUserZahlungs = SingletonBusinessFacade.Instance.LoggedUserMayEditUserZahlungs(this.AusgewaehlterMitarbeiter.ID);
            this.btnNewOvertimeEntry.IsEnabled = this.loggedUserMayEditUserZahlungs;

            // The report button is also enabled when an employee views their own entries without
            // the edit right. The ulong ID is cast to long to compare with the login ID.
            BtnBericht.IsEnabled = this.loggedUserMayEditUserZahlungs || (long)AusgewaehlterMitarbeiter.ID == this.mainWindow.loginInfo.LoggedUser.ID;
        }

        /// <summary>
        /// Selects the first combo item whose value equals AusgewaehlteArt. If none matches, the
        /// selection is left as it was.
        /// </summary>
        private void SetSelectedArt()
        {
            foreach (LabelValueObject item in comboArt.Items)
            {
                if ((UberstundenEintragArt)item.Value == AusgewaehlteArt)
                {
                    comboArt.SelectedItem = item;
                    break;
                }
            }
        }

        /// <summary>
        /// Offers only employees who appear in both the full employee search (an empty
        /// MitarbeiterSuche) and the payment user list for the current date. Matching is by ID,
        /// cast to long.
        /// </summary>
        private void FillComboMitarbeiter()
        {
            List<LoginUser> userList;
            userList = Common.LoginUserManager.CabZahlungUserList(DateTime.Now);

            List<Evrolor.Zeiterfassung.Data.Mitarbeiter> MitarbeiterListeImDienstraum = SingletonBusinessFacade.Instance.SucheMitarbeiter(new Evrolor.Zeiterfassung.Data.MitarbeiterSuche()).FindAll(m => userList.Exists(m2 => m2.UserId == (long)m.ID));
            // Uses string.Compare, so the list is ordered by full name under the current culture.
            MitarbeiterListeImDienstraum.Sort((m1, m2) => string.Compare(m1.FullName, m2.FullName));

            foreach (Evrolor.Zeiterfassung.Data.Mitarbeiter item in MitarbeiterListeImDienstraum)
            {
                // Each entry is a reduced copy holding the names, the ID and a new org unit with
                // only ID and name. The source entry's OrgUnit must therefore not be null.
                var m = new Evrolor.Zeiterfassung.Data.Mitarbeiter
                {
                    FirstName = item.FirstName,
                    SurName = item.SurName,
                    ID = item.ID,
                    OrgUnit = new Evrolor.Zeiterfassung.Data.OrganisationalUnit
                    {
                        ID = item.OrgUnit.ID,
                        Name = item.OrgUnit.Name
                    }
                };
                this.MitarbeiterListe.Add(m);
            }

            if(this.firstSelectedUserId != 0)
            {
                foreach (var item in this.MitarbeiterListe)
                {
                    if(item.ID == this.firstSelectedUserId)
                    {
                        this.AusgewaehlterMitarbeiter = item;
                        // The auto-property does not notify by itself, so the event is raised by
                        // hand. This lets a binding on AusgewaehlterMitarbeiter show the
                        // preselected employee.
                        this.PropertyChanged(this, new PropertyChangedEventArgs(nameof(this.AusgewaehlterMitarbeiter)));
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Clears the list first. When "all employees" has disabled the combo, or no employee is
        /// selected, the list therefore ends up empty instead of keeping stale rows. An unset
        /// zero-hours box counts as false, and null dates are passed on unchanged.
        /// </summary>
        private void ExecuteSearch()
        {
            var Art = (int)((LabelValueObject)comboArt.SelectedItem).Value;
            var VonDatum = VonDatePicker.SelectedDate;
            var BisDatum = BisDatePicker.SelectedDate;

            GezahltUndAbgefeiert.Clear();

            if (comboMitarbeiter.IsEnabled)
                if (AusgewaehlterMitarbeiter != null)
                {
                    foreach (CalendarEntry item in SingletonBusinessFacade.Instance.GetPaymentsAndLeisureBalancing(AusgewaehlterMitarbeiter, Art, VonDatum, BisDatum, chkNullStunden.IsChecked.HasValue ? chkNullStunden.IsChecked.Value : false))
                    {
                        GezahltUndAbgefeiert.Add(item);
                    }
                }

        }

        /// <summary>
        /// SetButtons runs first; it also unchecks both filter boxes.
        /// </summary>
        private void ResetSearch()
        {
            // The reset does not search again. The list keeps its rows until Suchen is clicked.
            SetButtons();
            ResetZeitraum();
            ResetSelectedArt();
        }

        private void ResetZeitraum()
        {
            // Restores the narrower one-month range ending now, for example 15 February to 15
            // March, not the opening range from Window_Loaded.
            ZeitraumVon = DateTime.Now.AddMonths(-1);
            ZeitraumBis = DateTime.Now;
            VonDatePicker.SelectedDate = ZeitraumVon;
            BisDatePicker.SelectedDate = ZeitraumBis;
        }

        private void ResetSelectedArt()
        {
            AusgewaehlteArt = UberstundenEintragArt.Alle;
            SetSelectedArt();
        }

        #region Events

        private void Window_ContentRendered(object sender, EventArgs e)
        {
            
        }

        private void btnAbbrechen_Click(object sender, System.Windows.RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Entries in a closed month (MonatAbgeschlossen) can be neither edited nor deleted.
        /// Otherwise both menu entries follow the cached edit right. With no selection only Löschen
        /// is disabled, but the edit handler rechecks the selection itself.
        /// </summary>
        private void lstGezahltUndAbgefeiert_ContextMenuOpening(object sender, System.Windows.Controls.ContextMenuEventArgs e)
        {
            try
            {
                this.menuEntryLoeschen.IsEnabled = false;

                if (this.lstGezahltUndAbgefeiert.SelectedItem != null)
                {
                    if (((EvroLor.Utils.CalendarEntry)this.lstGezahltUndAbgefeiert.SelectedItem).MonatAbgeschlossen == false)
                    {
                        this.menuEntryBearbeiten.IsEnabled = loggedUserMayEditUserZahlungs;
                        this.menuEntryLoeschen.IsEnabled = loggedUserMayEditUserZahlungs;

                    }
                    else
                    {
                        this.menuEntryBearbeiten.IsEnabled = false;
                        this.menuEntryLoeschen.IsEnabled = false;
                    }

                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnSuchen_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            ExecuteSearch();
        }

        private void btnZuruecksetzen_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            ResetSearch();
        }

        private void VonDatePicker_SelectedDateChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
        }

        private void BisDatePicker_SelectedDateChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
        }

        private void comboArt_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            if (comboArt.SelectedItem != null)
                AusgewaehlteArt = (UberstundenEintragArt)((LabelValueObject)comboArt.SelectedItem).Value;
        }
        #endregion

        private void SetInitialSortingMitarbeiter(string spalte, ListSortDirection richtung)
        {
            lstGezahltUndAbgefeiert.Items.SortDescriptions.Clear();
            lstGezahltUndAbgefeiert.Items.SortDescriptions.Add(new SortDescription(spalte, richtung));
        }

        /// <summary>
        /// Sorts by the Tag of the clicked header. A second click on the same column flips
        /// Ascending to Descending, and any other click, including a third on the same column,
        /// sorts ascending. The old arrow adorner is removed from the previous header before the
        /// new one is added.
        /// </summary>
        private void listHeader_Click(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader column = (sender as GridViewColumnHeader);
            string sortBy = column.Tag.ToString();

            if (listViewSortCol != null)
            {
                AdornerLayer.GetAdornerLayer(listViewSortCol).Remove(listViewSortAdorner);
            }
            lstGezahltUndAbgefeiert.Items.SortDescriptions.Clear();

            ListSortDirection newDir = ListSortDirection.Ascending;
            // listViewSortAdorner is only read when listViewSortCol is set, and both are assigned
            // together below, so it is not null here.
            if (listViewSortCol == column && listViewSortAdorner.Direction == newDir)
            {
                newDir = ListSortDirection.Descending;
            }

            listViewSortCol = column;
            listViewSortAdorner = new Common.SortAdorner(listViewSortCol, newDir);
            AdornerLayer.GetAdornerLayer(listViewSortCol).Add(listViewSortAdorner);
            lstGezahltUndAbgefeiert.Items.SortDescriptions.Add(new SortDescription(sortBy, newDir));

            this.aktSortColumn = sortBy;
            this.aktSortDirection = newDir;
        }

        /// <summary>
        /// Deletes only after a Yes confirmation, and only for entries outside a closed month. Any
        /// failure is logged and the dialog closes without a message.
        /// </summary>
        private void menuEntryLoeschen_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (this.lstGezahltUndAbgefeiert.SelectedItem != null)
            {
                CalendarEntry calEntry = (CalendarEntry)this.lstGezahltUndAbgefeiert.SelectedItem;
                if (!calEntry.MonatAbgeschlossen)
                {

                    try
                    {

                        if (MessageBox.Show(((MainWindow)Application.Current.MainWindow).GetResourceString("MsgDeleteEntry"), "", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            using (new Evrolor.Common.WPF.WaitCursor())
                            {
                                SingletonBusinessFacade.Instance.DeleteCalendarEntryInUM4(calEntry.ID);
                                // The shadow balance is recalculated for the entry's user from the
                                // entry's start date after the delete, so the recalculation no
                                // longer counts the removed entry.
                                SingletonBusinessFacade.Instance.SchattenArbeitszeitsaldoPflegen(calEntry.User.ID, calEntry.EntryStart); //Schattenberechnung Mitarbeiter
                                // Refreshes the list before the result message, so the deleted row
                                // is already gone when the dialog appears.
                                ExecuteSearch();
                                String msg = SingletonBusinessFacade.Instance.GetLastActionInfoMessage();
                                // An empty follow-up message from the facade gives a plain success
                                // notice. Otherwise that message is appended to the success text
                                // and shown with a warning icon.
                                if (msg.Equals(String.Empty))
                                {
                                    MessageBox.Show(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogUeberstundenGeleaschtErfolgreich"), ((MainWindow)Application.Current.MainWindow).GetResourceString("TxtInformationen"), MessageBoxButton.OK, MessageBoxImage.Information);
                                }
                                else
                                {
                                    MessageBox.Show(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogUeberstundenGeleaschtErfolgreich") + Environment.NewLine + Environment.NewLine + msg, ((MainWindow)Application.Current.MainWindow).GetResourceString("TxtInformationen"), MessageBoxButton.OK, MessageBoxImage.Warning);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        AppLogManager.Error(ex);
                    }
                }
            }
        }

        /// <summary>
        /// Opens the overtime dialog for the selected employee and refreshes the list only when the
        /// dialog returns true. Cancelling leaves the list unchanged.
        /// </summary>
        private void btnNewOvertimeEntry_Click(object sender, RoutedEventArgs e)
        {
            if (this.AusgewaehlterMitarbeiter == null)
                return;

            var wnd = new wndOvertime(AusgewaehlterMitarbeiter)
            {
                Owner = this
            };

            var result = wnd.ShowDialog();
            if (result.HasValue && result.Value == true)
                ExecuteSearch(); //neu suchen um die Einträge der Zahlungsübersicht zu aktualisieren
        }

        /// <summary>
        /// Disabling the employee combo makes the search and every report button do nothing,
        /// because each one checks comboMitarbeiter.IsEnabled first.
        /// </summary>
        private void chkAlleMitarbeiter_Click(object sender, RoutedEventArgs e)
        {
            if (chkAlleMitarbeiter.IsChecked.HasValue && chkAlleMitarbeiter.IsChecked.Value == true)
            {
                comboMitarbeiter.IsEnabled = false;
            }
            else
            {
                comboMitarbeiter.IsEnabled = true;
            }
        }

        /// <summary>
        /// Opens the button's context menu on a left click. It does this by feeding a synthesized
        /// right-button mouse-up from the button into the input manager, and marks the click
        /// handled so it goes no further.
        /// </summary>
        private void BtnBericht_Click(object sender, RoutedEventArgs e)
        {
            if (!BtnBericht.ContextMenu.IsOpen)
            {
                e.Handled = true;
                var mouseUpEventArgs = new MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Right)
                {
                    RoutedEvent = Mouse.MouseUpEvent,
                    Source = sender
                };
                InputManager.Current.ProcessInput(mouseUpEventArgs);
            }
        }

        /// <summary>
        /// Unlike the other report handlers, this one has no try/catch. The current list sort
        /// column and direction are passed to the report service together with the filter.
        /// </summary>
        private void BtnPdfBericht_Click(object sender, RoutedEventArgs e)
        {
            var Art = (int)((LabelValueObject)comboArt.SelectedItem).Value;
            var VonDatum = VonDatePicker.SelectedDate;
            var BisDatum = BisDatePicker.SelectedDate;

            if (comboMitarbeiter.IsEnabled)
                if (AusgewaehlterMitarbeiter != null)
                {
                    var tempPath = Zeiterfassung.DesktopClient.GuiLogic.ZahlungsuebersichtGuiService.PdfBerichtGenerieren(
                        AusgewaehlterMitarbeiter,
                        Art,
                        VonDatum,
                        BisDatum,
                        this.aktSortColumn,
                        this.aktSortDirection,
                        chkNullStunden.IsChecked.HasValue ? chkNullStunden.IsChecked.Value : false
                        );
                    Zeiterfassung.DesktopClient.GuiLogic.ZahlungsuebersichtGuiService.PdfBerichtOeffnen(tempPath);
                }
        }

        private void BtnExcelBericht_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var Art = (int)((LabelValueObject)comboArt.SelectedItem).Value;
                var VonDatum = VonDatePicker.SelectedDate;
                var BisDatum = BisDatePicker.SelectedDate;

                if (comboMitarbeiter.IsEnabled)
                    if (AusgewaehlterMitarbeiter != null)
                    {
                        String tempPath = "";

                        // The facade returns a map whose "report" and "tempPath" keys are each
                        // optional. Without "report" nothing is exported, and without "tempPath"
                        // the path stays an empty string.
                        StringHashMap reportPdfData = SingletonBusinessFacade.Instance.GetZahlungsuebersichtBerichtPdfPfad(AusgewaehlterMitarbeiter, Art, VonDatum, BisDatum, chkNullStunden.IsChecked.HasValue ? chkNullStunden.IsChecked.Value : false, false);
                        if (reportPdfData.ContainsKey("tempPath")) tempPath = (string)reportPdfData.Value("tempPath");

                        if (reportPdfData.ContainsKey("report"))
                        {
                            StiReport report = (StiReport)reportPdfData.Value("report");

                            SaveFileDialog dlg = new SaveFileDialog();
                            dlg.Title = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileTitle");
                            dlg.Title = dlg.Title + " " + mainWindow.titleVersion;

                            if (AusgewaehlterMitarbeiter != null)
                            {
                                // Builds the file name as the localized prefix, the employee's
                                // full name, Von and Bis formatted with the localized month
                                // format, and ".xls". A missing date is written as "x".
                                dlg.FileName = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileFilenameZahlungsuebersicht") + " " + AusgewaehlterMitarbeiter.FullName + " " + (VonDatum != null ? VonDatum.Value.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameMonatFormat")) : "x") + " - " + (BisDatum != null ? BisDatum.Value.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameMonatFormat")) : "x") + ".xls";
                            }
                            else
                            {
                                dlg.FileName = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveFileFilenameZahlungsuebersicht") + " " + (VonDatum != null ? VonDatum.Value.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameMonatFormat")) : "x") + " - " + (BisDatum != null ? BisDatum.Value.ToString(((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSavefileFilenameMonatFormat")) : "x") + ".xls";
                            }

                            dlg.Filter = ((MainWindow)Application.Current.MainWindow).GetResourceString("DialogSaveExcelFileFilter");
                            // The dialog starts in the user's documents folder. FilterIndex is
                            // 1-based, so the first filter of the localized filter string is
                            // preselected.
                            dlg.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                            dlg.FilterIndex = 1;

                            Nullable<Boolean> t = dlg.ShowDialog();
                            if (t == true)
                            {

                                StiExcelExportSettings exportSettings = new StiExcelExportSettings();
                                // One page header and footer is used for the whole sheet rather
                                // than one per report page.
                                exportSettings.UseOnePageHeaderAndFooter = true;
                                report.ExportDocument(StiExportFormat.Excel, dlg.FileName, exportSettings);

                                // Only once the export file exists is the temporary file deleted
                                // and the exported file opened with its default application.
                                if (System.IO.File.Exists(dlg.FileName))
                                {
                                    File.Delete(tempPath);
                                    Evrolor.Common.FileUtil.DefaultLaunch(dlg.FileName);
                                }
                            }
                        }
                    }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        /// <summary>
        /// Builds the same report as the Excel export and opens it in the report viewer. Errors are
        /// logged.
        /// </summary>
        private void BtnVorschauBericht_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var Art = (int)((LabelValueObject)comboArt.SelectedItem).Value;
                var VonDatum = VonDatePicker.SelectedDate;
                var BisDatum = BisDatePicker.SelectedDate;

                if (comboMitarbeiter.IsEnabled)
                    if (AusgewaehlterMitarbeiter != null)
                    {
                        String tempPath = "";
                        StringHashMap reportPdfData = SingletonBusinessFacade.Instance.GetZahlungsuebersichtBerichtPdfPfad(AusgewaehlterMitarbeiter, Art, VonDatum, BisDatum, chkNullStunden.IsChecked.HasValue ? chkNullStunden.IsChecked.Value : false, false);
                        if (reportPdfData.ContainsKey("tempPath")) tempPath = (string)reportPdfData.Value("tempPath");

                        if (reportPdfData.ContainsKey("report"))
                        {
                            ((StiReport)reportPdfData.Value("report")).Show();
                        }
                    }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        /// <summary>
        /// Builds the same report and opens it in the report designer instead of the viewer.
        /// </summary>
        private void BtnDesignerBericht_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var Art = (int)((LabelValueObject)comboArt.SelectedItem).Value;
                var VonDatum = VonDatePicker.SelectedDate;
                var BisDatum = BisDatePicker.SelectedDate;

                if (comboMitarbeiter.IsEnabled)
                    if (AusgewaehlterMitarbeiter != null)
                    {
                        String tempPath = "";

                        StringHashMap reportPdfData = SingletonBusinessFacade.Instance.GetZahlungsuebersichtBerichtPdfPfad(AusgewaehlterMitarbeiter, Art, VonDatum, BisDatum, chkNullStunden.IsChecked.HasValue ? chkNullStunden.IsChecked.Value : false, false);
                        if (reportPdfData.ContainsKey("tempPath")) tempPath = (string)reportPdfData.Value("tempPath");

                        if (reportPdfData.ContainsKey("report"))
                        {
                            ((StiReport)reportPdfData.Value("report")).Design();
                        }
                    }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        /// <summary>
        /// Opens the overtime dialog for the selected entry unless its month is closed. The list is
        /// refreshed only when the dialog returns true.
        /// </summary>
        private void menuEntryBearbeiten_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (this.lstGezahltUndAbgefeiert.SelectedItem != null)
            {
                CalendarEntry calEntry = (CalendarEntry)this.lstGezahltUndAbgefeiert.SelectedItem;
                if (!calEntry.MonatAbgeschlossen)
                {
                    try
                    {
                        var wnd = new wndOvertime(calEntry)
                        {
                            Owner = this
                        };

                        var result = wnd.ShowDialog();
                        if (result.HasValue && result.Value == true)
                            ExecuteSearch(); //neu suchen um die Einträge der Zahlungsübersicht zu aktualisieren
                    }
                    catch (Exception ex)
                    {
                        AppLogManager.Error(ex);
                    }
                }
            }
        }

        private void lstGezahltUndAbgefeiert_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // A double-click reuses the edit handler, including its selection and closed-month
            // checks.
            this.menuEntryBearbeiten.RaiseEvent(new RoutedEventArgs(System.Windows.Controls.MenuItem.ClickEvent));
        }

        private void chkNullStunden_Click(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Re-reads the edit right for the newly selected employee. Because SetButtons also
        /// unchecks both filter boxes, changing the employee resets those filters. An exception
        /// here is logged rather than raised.
        /// </summary>
        private void comboMitarbeiter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                SetButtons();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }
    }
}
