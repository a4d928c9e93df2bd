/*
 * Settings panel for creating, editing and deleting time entry types through the business facade.
 * LoadTypes fills the list, and each list item keeps its TimeTableType in Tag. Selecting an item
 * calls EditType, which copies the type into the form and remembers it in currentType. BuildType
 * reads the form back into a new TimeTableType; save-new inserts it, and save-changes updates it
 * under currentType's ID. Delete, insert and update all check the user's entry-type permission
 * first and then reload the list, while colors go between stored ARGB integers and WPF colors
 * through System.Drawing.Color.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;


namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>
    /// Interaktionslogik für ucSettingsType.xaml
    /// </summary>
    public partial class ucSettingsType : UserControl
    {

        /// <summary>
        /// Taken once in the constructor from the application's main window; used for localized
        /// message strings and for the loginInfo check in the permission gates.
        /// </summary>
        MainWindow mainWindow;
        /// <summary>
        /// Type last loaded into the form by EditType; save-changes takes its ID, and it stays set
        /// after btnNewType clears the selection.
        /// </summary>
        TimeTableType currentType;

        public ucSettingsType()
        {
            InitializeComponent();
            this.mainWindow = Application.Current.MainWindow as MainWindow;

            // Initial button state: saving as new is possible right away, while save-changes stays
            // off until EditType enables it for a selected type.
            btnNewType.IsEnabled = false;
            btnSaveNew.IsEnabled = true;
            btnSaveChanges.IsEnabled = false;
            // Managing employee activities needs the global-settings admin right rather than the
            // entry-type right used by the other actions.
            btnMitarbeitertaetigkeitenVerwalten.IsEnabled = SingletonBusinessFacade.Instance.LoggedUserMayAdminGlobalSettings();

            // The demo grid is shown when either time recording or the types feature is not
            // activated.
            gridDemo.Visibility = (!SingletonBusinessFacade.Instance.IsZeiterfassungAktiviert() || !SingletonBusinessFacade.Instance.IsZETypesAktiviert()) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Load errors are logged and swallowed, so the control still appears with an empty list.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                LoadTypes();
            }
            catch (Exception ex)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Error(ex);
            }
        }

        private void LoadTypes()
        {
            // Cleared first because LoadTypes runs again after every save, delete and filter
            // change, and items would otherwise be duplicated.
            listTypes.Items.Clear();
            List<TimeTableType> types = null;

            if (SingletonBusinessFacade.Instance != null)
            {
                try
                {
                    // After logging, the exception is rethrown, so when called from
                    // UserControl_Loaded it is logged a second time there.
                    types = SingletonBusinessFacade.Instance.GetTimeTypes().ToList<TimeTableType>();
                }
                catch (Exception ex)
                {
                    EvroLor.Utils.Data.BL.AppLogManager.Error(ex);
                    throw ex;
                }
            }

            foreach(TimeTableType type in types )
            {
                // Check-in/out and pause types are never listed, so they cannot be edited or
                // deleted from this panel.
                if (!(type.IsCheckInOut || type.IsPause))
                {
                    // Disabled types are skipped only when the checkbox is explicitly unchecked; a
                    // null (indeterminate) IsChecked is not equal to false, so they are shown
                    // then.
                    if((type.IsEnabled == false) && (checkShowDeactivated.IsChecked == false))
                    {
                        continue;
                    }
                    itemSelect item = new itemSelect();

                    // White background and black text are the defaults whenever no color is
                    // stored.
                    item.rectBackground.Fill = new SolidColorBrush(System.Windows.Media.Colors.White);

                    if (type.BackColor.HasValue)
                    {
                        // The stored int is read as ARGB, e.g. 0xFF0000FF gives A 255, R 0, G 0, B
                        // 255, which is then rebuilt as an opaque blue WPF color.
                        System.Drawing.Color color = System.Drawing.Color.FromArgb(type.BackColor.Value);
                        System.Windows.Media.Color systemWindowsColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                        item.rectBackground.Fill = new SolidColorBrush(systemWindowsColor);
                    }

                    item.txtForeground.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Black);

                    if (type.ForeColor.HasValue)
                    {
                        System.Drawing.Color color = System.Drawing.Color.FromArgb(type.ForeColor.Value);
                        System.Windows.Media.Color systemWindowsColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                        item.txtForeground.Foreground = new SolidColorBrush(systemWindowsColor);
                    }

                    item.txtForeground.Text = type.Name;
                    // Tag carries the type itself, so selection and deletion can recover it
                    // without a lookup.
                    item.Tag = type;

                    listTypes.Items.Add(item);
                }
            }
        }

        private void listTypes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectionChanged also fires with no selection, for example when btnNewType sets
            // SelectedItem to null or LoadTypes clears the items; the form is left unchanged then.
            if (listTypes.SelectedItem == null)
            {
                return;
            }
            EditType((listTypes.SelectedItem as itemSelect).Tag as TimeTableType);
        }

        /// <summary>
        /// Public entry point that fills every form field from the given type and enables
        /// save-changes for it.
        /// </summary>
        public void EditType(TimeTableType timeType)
        {
            btnSaveChanges.IsEnabled = true;
            currentType = timeType;
            txtTypeName.Text = currentType.Name;
            // Absence types map to the pause-time radio button, all others to work time.
            if (currentType.IsAbsence == true)
            {
                radioPauseTime.IsChecked = true;
            }
            else
            {
                radioWorkTime.IsChecked = true;
            }
            checkOutOfOffice.IsChecked = currentType.IsOutOfOffice;
            // Visibility and enabled state are inverted because the checkboxes ask "don't show"
            // and "disable".
            checkDontShow.IsChecked = !currentType.IsVisible;
            checkDisableType.IsChecked = !currentType.IsEnabled;
            checkSyncExchange.IsChecked = currentType.SyncExchange;
            checkSendMail.IsChecked = currentType.SendMail;
            if (currentType.BackColor.HasValue)
            {
                System.Drawing.Color color = System.Drawing.Color.FromArgb(currentType.BackColor.Value);
                System.Windows.Media.Color systemWindowsColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                colorBackground.CurrentColor = new SolidColorBrush(systemWindowsColor);
            }
            else
            {
                colorBackground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.White);
            }
            if (currentType.ForeColor.HasValue)
            {
                System.Drawing.Color color = System.Drawing.Color.FromArgb(currentType.ForeColor.Value);
                System.Windows.Media.Color systemWindowsColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                colorForeground.CurrentColor = new SolidColorBrush(systemWindowsColor);
            }
            else
            {
                colorForeground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.Black);
            }
        }

        private TimeTableType BuildType()
        {
            // Reverse of the load conversion; e.g. white (255,255,255,255) gives ToArgb() == -1,
            // which is stored as ForeColor or BackColor.
            System.Windows.Media.Color systemWindowsColorForeground = colorForeground.CurrentColor.Color;
            System.Drawing.Color Foreground = System.Drawing.Color.FromArgb((int)systemWindowsColorForeground.A, (int)systemWindowsColorForeground.R, (int)systemWindowsColorForeground.G, (int)systemWindowsColorForeground.B);
            int ForeColor = Foreground.ToArgb();
            
            System.Windows.Media.Color systemWindowsColorBackground = colorBackground.CurrentColor.Color;
            System.Drawing.Color Background = System.Drawing.Color.FromArgb((int)systemWindowsColorBackground.A, (int)systemWindowsColorBackground.R, (int)systemWindowsColorBackground.G, (int)systemWindowsColorBackground.B);
            int BackColor = Background.ToArgb();

            // A fresh object every time with ID left at its default; the update path copies the ID
            // in afterwards.
            TimeTableType newType = new TimeTableType();
            newType.Name = txtTypeName.Text.Trim();
            // Comparing with true or false turns the nullable check states into bool; a null state
            // yields false for the true checks, and for the disable and don't-show checks a null
            // state yields IsEnabled and IsVisible false.
            newType.IsAbsence = (radioPauseTime.IsChecked == true) ? true : false;
            newType.IsOutOfOffice = (checkOutOfOffice.IsChecked == true) ? true : false;
            newType.IsEnabled = (checkDisableType.IsChecked == false) ? true : false;
            newType.IsVisible = (checkDontShow.IsChecked == false) ? true : false;
            // Every type saved from this panel is marked custom.
            newType.IsCustom = true;
            newType.SendMail = (checkSendMail.IsChecked == true) ? true : false;
            newType.SyncExchange = (checkSyncExchange.IsChecked == true) ? true : false;
            newType.ForeColor = ForeColor;
            newType.BackColor = BackColor;

            return newType;
        }

        private void menuDelete_Click(object sender, RoutedEventArgs e)
        {
            if (listTypes.SelectedItem == null)
            {
                return;
            }
            // Permission gate shared with both save handlers: a facade instance, a logged-in user
            // and the entry-type admin right are all required.
            if (SingletonBusinessFacade.Instance != null && mainWindow.loginInfo != null && SingletonBusinessFacade.Instance.LoggedUserMayAdminEntryTypes())
            {
                try
                {
                    // Answering No returns before the reload, so the list stays as it was.
                    if (MessageBox.Show(mainWindow.GetResourceString("MsgDeleteType"), "", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                    {
                        return;
                    }
                    // A false result means the facade refused the delete; an exception is shown by
                    // its message instead.
                    if (!SingletonBusinessFacade.Instance.DeleteTimeType((listTypes.SelectedItem as itemSelect).Tag as TimeTableType))
                    {
                        MessageBox.Show(mainWindow.GetResourceString("MsgTypeDeleteError"));
                    }
                }
                catch (Exception ex)
                {
                    EvroLor.Utils.Data.BL.AppLogManager.Error(ex);
                    System.Windows.MessageBox.Show(ex.Message);
                }

            }
            else
            {
                System.Windows.MessageBox.Show(mainWindow.GetResourceString("MsgUserHasNoPermission"));
            }
            // Reached after a deletion, a failure or a missing permission, so the list always
            // reflects the store afterwards.
            LoadTypes();
        }

        private void btnNewType_Click(object sender, RoutedEventArgs e)
        {
            // Clearing the selection raises SelectionChanged with null, which returns early, so
            // the defaults below are not overwritten.
            listTypes.SelectedItem = null;
            // Disabled so the new values can only be saved as a new type, not written over the
            // previously edited currentType.
            btnSaveChanges.IsEnabled = false;
            txtTypeName.Text = mainWindow.GetResourceString("TxtNewType");
            txtTypeName.Focus();
            radioWorkTime.IsChecked = true;
            checkOutOfOffice.IsChecked = false;
            checkDontShow.IsChecked = false;
            checkDisableType.IsChecked = false;
            checkSyncExchange.IsChecked = false;
            checkSendMail.IsChecked = false;
            colorBackground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.White);
            colorForeground.CurrentColor = new SolidColorBrush(System.Windows.Media.Colors.Black);
        }

        private void btnSaveNew_Click(object sender, RoutedEventArgs e)
        {
            // The form is read before the permission check, so a user without the right still gets
            // only the permission message.
            TimeTableType item4 = BuildType();

            if (SingletonBusinessFacade.Instance != null && mainWindow.loginInfo != null && SingletonBusinessFacade.Instance.LoggedUserMayAdminEntryTypes())
            {
                try
                {
                    SingletonBusinessFacade.Instance.InsertTimeType(item4);
                    MessageBox.Show(mainWindow.GetResourceString("DialogEinstellungenMsgSpeicherungErfolgreich"));
                }
                catch (Exception ex)
                {
                    EvroLor.Utils.Data.BL.AppLogManager.Error(ex);
                    System.Windows.MessageBox.Show(ex.Message);
                }

            }
            else
            {
                System.Windows.MessageBox.Show(mainWindow.GetResourceString("MsgUserHasNoPermission"));
            }
            LoadTypes();
        }

        private void btnSaveChanges_Click(object sender, RoutedEventArgs e)
        {
            if (currentType == null)
            {
                return;
            }
            TimeTableType item4 = BuildType();

            // Only the ID comes from the edited type; every other field is taken from the form, so
            // all properties are replaced.
            item4.ID = currentType.ID;

            if (SingletonBusinessFacade.Instance != null && mainWindow.loginInfo != null && SingletonBusinessFacade.Instance.LoggedUserMayAdminEntryTypes())
            {
                try
                {
                    SingletonBusinessFacade.Instance.UpdateTimeType(item4);
                    MessageBox.Show(mainWindow.GetResourceString("DialogEinstellungenMsgSpeicherungErfolgreich"));
                }
                catch (Exception ex)
                {
                    EvroLor.Utils.Data.BL.AppLogManager.Error(ex);
                    System.Windows.MessageBox.Show(ex.Message);
                }

            }
            else
            {
                System.Windows.MessageBox.Show(mainWindow.GetResourceString("MsgUserHasNoPermission"));
            }
            LoadTypes();
        }

        /// <summary>
        /// Reloading reapplies the show-deactivated filter in LoadTypes.
        /// </summary>
        private void checkShowDeactivated_Click(object sender, RoutedEventArgs e)
        {
            LoadTypes();
        }

        private void btnMitarbeitertaetigkeitenVerwalten_Click(object sender, RoutedEventArgs e)
        {
            // Modal; this handler returns only after the dialog is closed, and the type list is
            // not reloaded afterwards.
            var wnd = new wndMitarbeiterTypen();
            wnd.ShowDialog();
        }
    }
}
