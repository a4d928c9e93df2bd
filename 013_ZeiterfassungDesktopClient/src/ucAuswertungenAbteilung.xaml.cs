/*
 * Lists the departments the logged-in user may see the first time the control becomes visible.
 * Choosing a department fills a list of checkboxes with the employees of that department whose
 * time stamps the user may view, all checked by default. Export gathers the checked employees, the
 * picked date and a folder from a folder dialog, then calls the enclosing evaluations window once
 * per employee. The PDF export passes the date as picked; the Excel export first writes the
 * month's bounds into that window's shared month report parameters. Loading errors are only
 * logged, while export errors are logged and shown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// The departments tab of the evaluations: the employees of a department whose times the
    /// user may see, exported one by one as month report (PDF or Excel) into a folder through the
    /// evaluations window.
    /// </summary>
    public partial class ucAuswertungenAbteilung : UserControl
    {
        /// <summary>
        /// Set before the facade call in LadeAbteilungen, so departments are fetched at most once
        /// even when that call throws; a failed load is not retried on later visibility changes.
        /// </summary>
        private bool geladen;

        public ucAuswertungenAbteilung()
        {
            InitializeComponent();
            // Defaults to today. The Excel path reduces this date to its month's first and last
            // day, while the PDF path receives the date exactly as picked.
            dateMonat.SelectedDate = DateTime.Today;
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // IsVisibleChanged also fires when the control is hidden; the geladen check keeps
            // later showings from reloading.
            if (IsVisible && !geladen)
                LadeAbteilungen();
        }

        private void comboAbteilung_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ZeigeMitarbeiter();
        }

        private void btnPdf_Click(object sender, RoutedEventArgs e)
        {
            Exportieren(true);
        }

        private void btnExcel_Click(object sender, RoutedEventArgs e)
        {
            Exportieren(false);
        }

        private void LadeAbteilungen()
        {
            try
            {
                geladen = true;
                // Sorted by name so the combo lists departments alphabetically. ToList
                // materialises the query once instead of leaving it for the combo to run.
                comboAbteilung.ItemsSource = SingletonBusinessFacade.Instance.GetVisibleOrganisationalUnits().OrderBy(o => o.Name).ToList();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void ZeigeMitarbeiter()
        {
            // Cleared first, so a deselected department or a failed load leaves an empty list
            // rather than the previous department's employees.
            listMitarbeiter.Items.Clear();
            OrganisationalUnit abteilung = comboAbteilung.SelectedItem as OrganisationalUnit;
            if (abteilung == null)
                return;
            try
            {
                // Applies two filters: the units' visible users from the facade, then one rights
                // check per user. Each employee becomes a checked checkbox that carries the User
                // in Tag, which Exportieren reads back.
                foreach (User user in SingletonBusinessFacade.Instance.GetVisibleUsersInOrganisationalUnit(abteilung)
                    .Where(u => SingletonBusinessFacade.Instance.LoggedUserMayViewTimeStampsOfUser(u.ID)).OrderBy(u => u.FullName))
                    listMitarbeiter.Items.Add(new CheckBox { Content = user.FullName, Tag = user, IsChecked = true });
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        /// <summary>The month report of each checked employee into the chosen folder.</summary>
        private void Exportieren(bool pdf)
        {
            wndAuswertungen auswertungen = Window.GetWindow(this) as wndAuswertungen;
            // Only boxes whose IsChecked is exactly true count; the null (indeterminate) state is
            // treated as unchecked.
            List<User> users = listMitarbeiter.Items.OfType<CheckBox>().Where(c => c.IsChecked == true).Select(c => (User)c.Tag).ToList();
            // Returns silently when the control is not hosted in a wndAuswertungen, nothing is
            // checked, no date is picked, or that window has no month report parameters.
            if (auswertungen == null || users.Count == 0 || dateMonat.SelectedDate == null || auswertungen.monatsberichtParameter == null)
                return;

            // A WinForms dialog used from WPF; any result other than OK cancels the whole export.
            System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog();
            if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                return;

            DateTime monat = dateMonat.SelectedDate.Value;
            try
            {
                // One wait cursor covers the whole loop. An exception for one employee ends the
                // loop, so the remaining employees are not exported, and its message is shown
                // once.
                using (new Evrolor.Common.WPF.WaitCursor())
                {
                    foreach (User user in users)
                    {
                        if (pdf)
                        {
                            auswertungen.BtnPdfExportAbteilungenEinzeln((ulong)user.ID, dialog.SelectedPath, monat);
                        }
                        else
                        {
                            // These parameters belong to the evaluations window and are
                            // overwritten on every pass. For example, any day in March sets Monat
                            // and StartDay to the 1st of March and EndDay to the 31st.
                            auswertungen.monatsberichtParameter.Monat = DateTimeUtil.GetFirstDayOfMonth(monat);
                            auswertungen.monatsberichtParameter.StartDay = DateTimeUtil.GetFirstDayOfMonth(monat);
                            auswertungen.monatsberichtParameter.EndDay = DateTimeUtil.GetLastDayOfMonth(monat);
                            auswertungen.BtnExcelExportAbteilungenEinzeln((ulong)user.ID, dialog.SelectedPath);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }
    }
}
