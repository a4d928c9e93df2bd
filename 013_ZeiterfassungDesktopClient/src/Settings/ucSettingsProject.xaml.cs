/*
 * Lists the time-tracking projects from the business facade as coloured items and lets an
 * authorised user edit, create or delete them. LoadProjects fills the list and runs again after
 * every change; a selection copies the chosen project into the form through EditProject.
 * BuildProject reads the form back into a new project object, which the save handlers insert, or
 * update under the selected project's ID. Colours are stored as ARGB integers and converted
 * between System.Drawing and WPF colour types in both directions. Every write checks the login and
 * project-admin permission first.
 */
using EvroLor.Utils.Data.BL;
using System;
using Evrolor.Zeiterfassung.Logic;
using Evrolor.Zeiterfassung.Data;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>
    /// Interaction logic for ucSettingsProject.xaml
    /// </summary>
    public partial class ucSettingsProject : UserControl
    {
        /// <summary>
        /// Cast from the application's main window; used for login info and for localized message
        /// strings.
        /// </summary>
        private MainWindow mainWindow;
        /// <summary>
        /// Project last chosen in the list; its ID is what btnSaveChanges_Click updates, and it
        /// stays set after a new-project reset.
        /// </summary>
        private TimeTableProject currentProject;

        #region Initialisierung

        public ucSettingsProject()
        {
            this.InitializeComponent();

            this.mainWindow = Application.Current.MainWindow as MainWindow;

            this.btnNewProject.IsEnabled = false;
            this.btnSaveNew.IsEnabled = true;
            this.btnSaveChanges.IsEnabled = false;

            // Both management buttons depend on the global-settings permission, not on the
            // project-admin permission used for saving.
            this.btnKundenprojekteVerwalten.IsEnabled = SingletonBusinessFacade.Instance.LoggedUserMayAdminGlobalSettings();
            this.btnProjektmitarbeiterVerwalten.IsEnabled = SingletonBusinessFacade.Instance.LoggedUserMayAdminGlobalSettings();

            // The demo grid is shown when either time tracking or the projects feature is not
            // activated.
            bool bViewAvailable = (!SingletonBusinessFacade.Instance.IsZeiterfassungAktiviert() || !SingletonBusinessFacade.Instance.IsZEProjectsAktiviert());
            this.gridDemo.Visibility = bViewAvailable ? Visibility.Visible : Visibility.Collapsed;
        }

        #endregion

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // LoadProjects rethrows facade errors after logging, so they are caught and logged
                // again here.
                this.LoadProjects();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void LoadProjects()
        {
            // Clearing the items drops the selection, which raises SelectionChanged with nothing
            // selected.
            this.listProjects.Items.Clear();

            List<TimeTableProject> projects = null;
            if (SingletonBusinessFacade.Instance != null)
            {
                try
                {
                    projects = SingletonBusinessFacade.Instance.GetTimeProjects().ToList();
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    throw;
                }
            }

            foreach (TimeTableProject project in projects)
            {
                // Empty placeholder projects are never listed.
                if (project.IsEmptyProject == true)
                    continue;

                // Disabled projects are hidden only when the checkbox is explicitly unchecked; an
                // indeterminate (null) state still shows them.
                if (!project.IsEnabled && this.checkShowDeactivated.IsChecked == false)
                    continue;

                itemSelect item = new itemSelect();

                item.rectBackground.Fill = new SolidColorBrush(System.Windows.Media.Colors.White);
                if (project.BackColor != null)
                {
                    // The stored int is a packed ARGB value, e.g. -16777216 is 0xFF000000, giving
                    // A=255 and R=G=B=0, opaque black; it is split into channels for the WPF
                    // colour.
                    System.Drawing.Color bkC = System.Drawing.Color.FromArgb(project.BackColor.Value);
                    System.Windows.Media.Color col = System.Windows.Media.Color.FromArgb(bkC.A, bkC.R, bkC.G, bkC.B);
                    item.rectBackground.Fill = new SolidColorBrush(col);
                }

                item.txtForeground.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Black);
                if (project.ForeColor != null)
                {
                    System.Drawing.Color bkC = System.Drawing.Color.FromArgb(project.ForeColor.Value);
                    System.Windows.Media.Color col = System.Windows.Media.Color.FromArgb(bkC.A, bkC.R, bkC.G, bkC.B);
                    item.txtForeground.Foreground = new SolidColorBrush(col);
                }

                item.txtForeground.Text = project.Name;

                // The project object travels with the list item so selection and delete handlers
                // can read it back from Tag.
                item.Tag = project;
                this.listProjects.Items.Add(item);
            }
        }

        private void listProjects_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Returns when nothing is selected, as after the list is rebuilt or reset for a new
            // project.
            if (this.listProjects.SelectedItem == null)
                return;

            //selekierte Projekt bearbeiten
            this.EditProject((TimeTableProject)((itemSelect)this.listProjects.SelectedItem).Tag);
        }

        private void EditProject(TimeTableProject timeProject)
        {
            // Saving changes only makes sense with a project loaded, so the button is enabled here
            // and disabled again for a new entry.
            this.btnSaveChanges.IsEnabled = true;
            this.currentProject = timeProject;
            this.txtTypeName.Text = this.currentProject.Name;
            // The checkboxes are phrased negatively, so the stored flags are inverted;
            // BuildProject inverts them back.
            this.checkDontShow.IsChecked = !this.currentProject.IsVisible;
            this.checkDisableType.IsChecked = !this.currentProject.IsEnabled;

            if (this.currentProject.BackColor != null)
            {
                System.Drawing.Color bkC = System.Drawing.Color.FromArgb(this.currentProject.BackColor.Value);
                System.Windows.Media.Color col = System.Windows.Media.Color.FromArgb(bkC.A, bkC.R, bkC.G, bkC.B);
                this.colorBackground.CurrentColor = new SolidColorBrush(col);
            }
            else
            {
                // Missing colours fall back to white background and black text, the same defaults
                // LoadProjects uses.
                this.colorBackground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.White);
            }

            if (this.currentProject.ForeColor != null)
            {
                System.Drawing.Color bkC = System.Drawing.Color.FromArgb(this.currentProject.ForeColor.Value);
                System.Windows.Media.Color col = System.Windows.Media.Color.FromArgb(bkC.A, bkC.R, bkC.G, bkC.B);
                this.colorForeground.CurrentColor = new SolidColorBrush(col);
            }
            else
            {
                this.colorForeground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.Black);
            }
        }

        private TimeTableProject BuildProject()
        {
            // Reverses the load conversion: WPF channels are packed into one ARGB int through
            // System.Drawing.Color.ToArgb.
            System.Windows.Media.Color mediaCol = this.colorForeground.CurrentColor.Color;
            System.Drawing.Color sysBkC = System.Drawing.Color.FromArgb(mediaCol.A, mediaCol.R, mediaCol.G, mediaCol.B);
            int intFgCol = sysBkC.ToArgb();
            mediaCol = this.colorBackground.CurrentColor.Color;
            sysBkC = System.Drawing.Color.FromArgb(mediaCol.A, mediaCol.R, mediaCol.G, mediaCol.B);
            int intBgCol = sysBkC.ToArgb();

            // A fresh object without an ID is built every time; the absence, out-of-office, mail
            // and exchange flags are left null and the project is marked custom.
            TimeTableProject project = new TimeTableProject()
            {
                Name = this.txtTypeName.Text.Trim(),
                IsAbsence = null,
                IsOutOfOffice = null,
                IsEnabled = checkDisableType.IsChecked == false,
                IsVisible = checkDontShow.IsChecked == false,
                IsCustom = true,
                SendMail = null,
                SyncExchange = null,
                ForeColor = intFgCol,
                BackColor = intBgCol
            };

            return project;
        }

        private void menuDelete_Click(object sender, RoutedEventArgs e)
        {
            if (this.listProjects.SelectedItem == null)
                return;

            if (SingletonBusinessFacade.Instance != null && this.mainWindow.loginInfo != null &&
                SingletonBusinessFacade.Instance.LoggedUserMayAdminProjects())
            {
                try
                {
                    // Declining the confirmation returns straight away, so the list is not
                    // reloaded in that case.
                    if (MessageBox.Show(mainWindow.GetResourceString("MsgDeleteProject"), "", MessageBoxButton.YesNo,
                            MessageBoxImage.Question) != MessageBoxResult.Yes)
                        return;

                    // A false result from the facade means the delete did not happen and shows an
                    // error message; exceptions are logged and their message shown.
                    if (!SingletonBusinessFacade.Instance.DeleteTimeProject((TimeTableProject) ((itemSelect) this.listProjects.SelectedItem).Tag))
                        MessageBox.Show(mainWindow.GetResourceString("MsgProjectDeleteError"));
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    MessageBox.Show(ex.Message);
                }
            }
            else
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgUserHasNoPermission"));
            }
            // Reloads after success, failure or missing permission so the list reflects the stored
            // state.
            this.LoadProjects();
        }

        private void btnNewProject_Click(object sender, RoutedEventArgs e)
        {
            // Clearing the selection resets the edit context; currentProject stays set, but its
            // save button is disabled so it cannot be overwritten.
            this.listProjects.SelectedItem = null;
            this.btnSaveChanges.IsEnabled = false;
            // The name field gets a localized placeholder and focus so the user can type over it.
            this.txtTypeName.Text = this.mainWindow.GetResourceString("TxtNewProject");
            this.txtTypeName.Focus();
            this.checkDontShow.IsChecked = false;
            this.checkDisableType.IsChecked = false;
            this.colorBackground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.White);
            this.colorForeground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.Black);
        }

        private void btnSaveNew_Click(object sender, RoutedEventArgs e)
        {
            // The project is built before the permission check, so the form is read even if saving
            // is refused.
            TimeTableProject project = this.BuildProject();

            if (SingletonBusinessFacade.Instance != null && this.mainWindow.loginInfo != null &&
                SingletonBusinessFacade.Instance.LoggedUserMayAdminProjects())
            {
                try
                {
                    // Inserts as a new record; the form is not cleared afterwards, so pressing
                    // again would insert another copy.
                    SingletonBusinessFacade.Instance.InsertTimeProject(project);
                    MessageBox.Show(this.mainWindow.GetResourceString("DialogEinstellungenMsgSpeicherungErfolgreich"));
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    MessageBox.Show(ex.Message);
                }
            }
            else
            {
                MessageBox.Show(this.mainWindow.GetResourceString("MsgUserHasNoPermission"));
            }
            this.LoadProjects();
        }

        private void btnSaveChanges_Click(object sender, RoutedEventArgs e)
        {
            if (this.currentProject == null)
                return;

            TimeTableProject project = this.BuildProject();
            // Copying the ID makes the update target the selected record; every other value comes
            // from the form.
            project.ID = this.currentProject.ID;

            if (SingletonBusinessFacade.Instance != null && this.mainWindow.loginInfo != null &&
                SingletonBusinessFacade.Instance.LoggedUserMayAdminProjects())
            {
                try
                {
                    // Fields that BuildProject leaves null are sent as null in the update as well.
                    SingletonBusinessFacade.Instance.UpdateTimeProject(project);
                    MessageBox.Show(this.mainWindow.GetResourceString("DialogEinstellungenMsgSpeicherungErfolgreich"));
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    MessageBox.Show(ex.Message);
                }
            }
            else
            {
                MessageBox.Show(this.mainWindow.GetResourceString("MsgUserHasNoPermission"));
            }
            this.LoadProjects();
        }

        private void checkShowDeactivated_Click(object sender, RoutedEventArgs e)
        {
            // Toggling the filter rebuilds the list with disabled projects included or excluded.
            this.LoadProjects();
        }

        private void btnKundenprojekteVerwalten_Click(object sender, RoutedEventArgs e)
        {
            wndKundenProjekte wnd = new wndKundenProjekte();
            // Opens modally; the project list is not reloaded when the dialog closes.
            wnd.ShowDialog();
        }

        private void btnProjektmitarbeiterVerwalten_Click(object sender, RoutedEventArgs e)
        {
            wndProjektMitarbeiter wnd = new wndProjektMitarbeiter();
            wnd.ShowDialog();
        }
    }
}
