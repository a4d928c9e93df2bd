/*
 * The constructor adapts the dialog to its BerichtTyp. On load, the dialog fills the employees the
 * user may view and, for the monthly report, the column check boxes. The PDF button builds the
 * options and the text map and calls GetBericht under a wait cursor, which blocks the UI thread.
 * It then opens the file whose path the result returns under tempPath.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Common.Core.Zeiterfassung.Berichte;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// The options of a report of the evaluations window, then its PDF: the monthly presence and
    /// absence report (employees, months, columns) or the weekly report of marginal employees
    /// (one employee, one week).
    /// </summary>
    public partial class WndBerichtsoptionen : Window
    {
        /// <summary>The report columns that are not calendar entry types.</summary>
        private static readonly string[] StandardSpalten = { "Mitarbeitername", "Personalnummer", "Abteilung", "Urlaubsabzuege", "Resturlaubsanspruch" };

        private readonly BerichtTyp typ;
        private readonly MainWindow mainWindow;

        public WndBerichtsoptionen(BerichtTyp typ)
        {
            InitializeComponent();
            this.typ = typ;
            // Precondition: the main window is the MainWindow; its texts and version are used
            // throughout.
            mainWindow = Application.Current.MainWindow as MainWindow;
            Owner = mainWindow;
            Title = mainWindow.GetResourceString(typ == BerichtTyp.WochenberichtKleinstarbeitnehmer ? "TitleBerichtKleinstarbeitnehmer" : "TitleBerichtAnAbwesenheit") + " " + mainWindow.titleVersion;

            DateTime firstOfMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            if (typ == BerichtTyp.WochenberichtKleinstarbeitnehmer)
            {
                // Single selection because the weekly report takes only the first selected
                // employee.
                listMitarbeiter.SelectionMode = SelectionMode.Single;
                // A resource reference rather than a copied string, so the label follows the
                // DynamicResource of the loaded language.
                lblVon.SetResourceReference(TextBlock.TextProperty, "TxtDayInWeek");
                dateVon.SelectedDate = DateTime.Today;
                panelMonat.Visibility = Visibility.Collapsed;
            }
            else
            {
                dateVon.SelectedDate = firstOfMonth;
                // One month on from the 1st, minus a day, gives the month's last day, e.g. the 1st
                // of a 31-day month yields the 31st.
                dateBis.SelectedDate = firstOfMonth.AddMonths(1).AddDays(-1);
            }
        }

        private void BtnClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>The employees whose times the user may see; for the monthly report also the columns.</summary>
        private void WndBerichtsoptionen_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Employees the logged user may not view are dropped; ID is cast to long for the
                // permission check.
                listMitarbeiter.ItemsSource = SingletonBusinessFacade.Instance.ErmittleMitarbeiter()
                    .Where(m => SingletonBusinessFacade.Instance.LoggedUserMayViewTimeStampsOfUser((long)m.ID))
                    .OrderBy(m => m.FullName).ToList();
                // The weekly report has no column choice, so it stops before the columns are
                // built.
                if (typ == BerichtTyp.WochenberichtKleinstarbeitnehmer)
                    return;
                // Urlaubsabzuege and Resturlaubsanspruch are typed System.Decimal, the other
                // standard columns System.String; all start checked, and a missing caption text
                // shows its key.
                foreach (string spalte in StandardSpalten)
                    listSpalten.Items.Add(new CheckBox { Content = mainWindow.GetResourceString("BerichtSpalte_" + spalte), Tag = new EvrolorAnAbwesenheitPresentationElement { Name = spalte, Type = spalte == "Urlaubsabzuege" || spalte == "Resturlaubsanspruch" ? "System.Decimal" : "System.String", IsStandardAttribute = true }, IsChecked = true });
                // One decimal column for each distinct non-empty AbsName among the calendar entry
                // types, flagged as a presence or absence type.
                foreach (string absName in SingletonBusinessFacade.Instance.UM4Manager.GetCalendarEntryTypes().Cast<CalendarEntryType>().Select(t => t.AbsName).Where(n => !string.IsNullOrEmpty(n)).Distinct())
                    listSpalten.Items.Add(new CheckBox { Content = absName, Tag = new EvrolorAnAbwesenheitPresentationElement { Name = absName, Type = "System.Decimal", IsAnwAbwType = true }, IsChecked = true });
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }

        private void BtnPdf_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                List<Mitarbeiter> ausgewaehlt = listMitarbeiter.SelectedItems.Cast<Mitarbeiter>().ToList();
                // For both reports an employee and a start date are required; dateBis is checked
                // only for the monthly report.
                if (ausgewaehlt.Count == 0 || dateVon.SelectedDate == null)
                {
                    MessageBox.Show(mainWindow.GetResourceString("MsgSelectEmployee"), Title);
                    return;
                }

                BasisBerichtOptionen optionen;
                if (typ == BerichtTyp.WochenberichtKleinstarbeitnehmer)
                {
                    optionen = new BerichtOptionenWochentlichKleinstarbeitnehmer { TagInDerWoche = dateVon.SelectedDate.Value, MaAusgewaehlt = ausgewaehlt[0] };
                }
                else
                {
                    // A missing end date ends the click without a message.
                    if (dateBis.SelectedDate == null)
                        return;
                    optionen = new BerichtOptionenMonatlichAnwesenheitAbwesenheit
                    {
                        Von = dateVon.SelectedDate.Value,
                        Bis = dateBis.SelectedDate.Value,
                        AnAbwesenheiten = listSpalten.Items.OfType<CheckBox>().Where(c => c.IsChecked == true).Select(c => (EvrolorAnAbwesenheitPresentationElement)c.Tag).ToList()
                    };
                }
                optionen.Typ = typ;
                optionen.Mitarbeiter = new ObservableCollection<Mitarbeiter>(ausgewaehlt);
                // The text is stored with a leading space.
                optionen.Lang.Add(BerichtLang.HESITANTSECURITYREASONS.ToString(), " " + mainWindow.GetResourceString("TxtHesitantSecurityReasons"));

                // The report texts, keyed by the names the report service reads.
                StringHashMap i18n = new StringHashMap();
                foreach (MonatsberichtConst key in new[] { MonatsberichtConst.HEADER, MonatsberichtConst.HEADER_TABLE_FIRST_CELL, MonatsberichtConst.FOOTER, MonatsberichtConst.FOOTER_BIS,
                    MonatsberichtConst.FOOTER_SUMMENZEILE, MonatsberichtConst.TITLE_VON, MonatsberichtConst.TITLE_BIS, MonatsberichtConst.TITLE_ERSTELLER, MonatsberichtConst.TITLE_DRUCKDATUM })
                    i18n.Add(key.ToString(), mainWindow.GetResourceString(key == MonatsberichtConst.HEADER && typ == BerichtTyp.WochenberichtKleinstarbeitnehmer ? "TitleBerichtKleinstarbeitnehmer" : "Bericht_" + key));

                StringHashMap result;
                // The wait cursor is disposed after the call, even when GetBericht throws.
                using (new Evrolor.Common.WPF.WaitCursor())
                {
                    result = SingletonBusinessFacade.Instance.GetBericht(optionen, i18n);
                }
                // Without tempPath in the result no file is opened and nothing is shown.
                if (result.ContainsKey("tempPath"))
                    FileUtil.DefaultLaunch((string)result.Value("tempPath"));
            }
            catch (Exception ex)
            {
                // Any failure, from building the options to opening the file, is logged and shown
                // as an error box.
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message, mainWindow.GetResourceString("TxtError"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
