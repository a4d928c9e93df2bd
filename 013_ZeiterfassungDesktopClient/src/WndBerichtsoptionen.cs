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
    public class WndBerichtsoptionen : Window
    {
        /// <summary>The report columns that are not calendar entry types.</summary>
        private static readonly string[] StandardSpalten = { "Mitarbeitername", "Personalnummer", "Abteilung", "Urlaubsabzuege", "Resturlaubsanspruch" };

        private readonly BerichtTyp typ;
        private readonly MainWindow mainWindow;
        private readonly ListBox listMitarbeiter = new ListBox { Height = 200, SelectionMode = SelectionMode.Extended, DisplayMemberPath = "FullName" };
        private readonly ListBox listSpalten = new ListBox { Height = 150 };
        private readonly DatePicker dateVon = new DatePicker();
        private readonly DatePicker dateBis = new DatePicker();

        public WndBerichtsoptionen(BerichtTyp typ)
        {
            this.typ = typ;
            mainWindow = Application.Current.MainWindow as MainWindow;
            Owner = mainWindow;
            Title = mainWindow.GetResourceString(typ == BerichtTyp.WochenberichtKleinstarbeitnehmer ? "TitleBerichtKleinstarbeitnehmer" : "TitleBerichtAnAbwesenheit") + " " + mainWindow.titleVersion;
            Width = 420;
            SizeToContent = SizeToContent.Height;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;

            StackPanel panel = new StackPanel { Margin = new Thickness(10) };
            panel.Children.Add(new TextBlock { Text = mainWindow.GetResourceString("TxtEmployee") });
            panel.Children.Add(listMitarbeiter);
            DateTime firstOfMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            if (typ == BerichtTyp.WochenberichtKleinstarbeitnehmer)
            {
                listMitarbeiter.SelectionMode = SelectionMode.Single;
                panel.Children.Add(new TextBlock { Text = mainWindow.GetResourceString("TxtDayInWeek"), Margin = new Thickness(0, 5, 0, 0) });
                dateVon.SelectedDate = DateTime.Today;
                panel.Children.Add(dateVon);
            }
            else
            {
                panel.Children.Add(new TextBlock { Text = mainWindow.GetResourceString("TxtFrom"), Margin = new Thickness(0, 5, 0, 0) });
                dateVon.SelectedDate = firstOfMonth;
                panel.Children.Add(dateVon);
                panel.Children.Add(new TextBlock { Text = mainWindow.GetResourceString("TxtTo") });
                dateBis.SelectedDate = firstOfMonth.AddMonths(1).AddDays(-1);
                panel.Children.Add(dateBis);
                panel.Children.Add(new TextBlock { Text = mainWindow.GetResourceString("TxtColumns"), Margin = new Thickness(0, 5, 0, 0) });
                panel.Children.Add(listSpalten);
            }
            StackPanel buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 8, 0, 0) };
            Button btnPdf = new Button { Content = mainWindow.GetResourceString("BtnPdfBericht"), MinWidth = 80, Margin = new Thickness(0, 0, 5, 0), IsDefault = true };
            btnPdf.Click += BtnPdf_Click;
            Button btnClose = new Button { Content = mainWindow.GetResourceString("BtnClose"), MinWidth = 80, IsCancel = true };
            btnClose.Click += (s, e) => Close();
            buttons.Children.Add(btnPdf);
            buttons.Children.Add(btnClose);
            panel.Children.Add(buttons);
            Content = panel;

            Loaded += WndBerichtsoptionen_Loaded;
        }

        /// <summary>The employees whose times the user may see; for the monthly report also the columns.</summary>
        private void WndBerichtsoptionen_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                listMitarbeiter.ItemsSource = SingletonBusinessFacade.Instance.ErmittleMitarbeiter()
                    .Where(m => SingletonBusinessFacade.Instance.LoggedUserMayViewTimeStampsOfUser((long)m.ID))
                    .OrderBy(m => m.FullName).ToList();
                if (typ == BerichtTyp.WochenberichtKleinstarbeitnehmer)
                    return;
                foreach (string spalte in StandardSpalten)
                    listSpalten.Items.Add(new CheckBox { Content = mainWindow.GetResourceString("BerichtSpalte_" + spalte), Tag = new EvrolorAnAbwesenheitPresentationElement { Name = spalte, Type = spalte == "Urlaubsabzuege" || spalte == "Resturlaubsanspruch" ? "System.Decimal" : "System.String", IsStandardAttribute = true }, IsChecked = true });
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
                optionen.Lang.Add(BerichtLang.HESITANTSECURITYREASONS.ToString(), " " + mainWindow.GetResourceString("TxtHesitantSecurityReasons"));

                // The report texts, keyed by the names the report service reads.
                StringHashMap i18n = new StringHashMap();
                foreach (MonatsberichtConst key in new[] { MonatsberichtConst.HEADER, MonatsberichtConst.HEADER_TABLE_FIRST_CELL, MonatsberichtConst.FOOTER, MonatsberichtConst.FOOTER_BIS,
                    MonatsberichtConst.FOOTER_SUMMENZEILE, MonatsberichtConst.TITLE_VON, MonatsberichtConst.TITLE_BIS, MonatsberichtConst.TITLE_ERSTELLER, MonatsberichtConst.TITLE_DRUCKDATUM })
                    i18n.Add(key.ToString(), mainWindow.GetResourceString(key == MonatsberichtConst.HEADER && typ == BerichtTyp.WochenberichtKleinstarbeitnehmer ? "TitleBerichtKleinstarbeitnehmer" : "Bericht_" + key));

                StringHashMap result;
                using (new Evrolor.Common.WPF.WaitCursor())
                {
                    result = SingletonBusinessFacade.Instance.GetBericht(optionen, i18n);
                }
                if (result.ContainsKey("tempPath"))
                    FileUtil.DefaultLaunch((string)result.Value("tempPath"));
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message, mainWindow.GetResourceString("TxtError"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
