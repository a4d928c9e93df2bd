/*
 * Loads the update-related global parameters through the facade's UM4Manager into checkboxes and
 * text boxes when the control is loaded, and writes them back on Save. Loading also reads the
 * product version of ZEClientSetup.exe in the configured network folder. It enables the release
 * button only when that version differs from the last released one. Saving and releasing both need
 * a facade instance, login info on the main window and rights to administer global settings. The
 * skip-selection flag is written, and a sync object pushed, only after its checkbox was clicked
 * since the last load or save.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;

using Evrolor.Common;
using Evrolor.Zeiterfassung.Logic;

using EvroLor.Utils.Data.BL;
using EvroLor.Utils;

using Evrolor.Zeiterfassung.DesktopClient.wndupdate;

namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>
    /// Interaction logic for ucSettingsUpdate.xaml
    /// </summary>
    public partial class ucSettingsUpdate : UserControl
    {
        #region Fields

        /// <summary>
        /// Taken from Application.Current.MainWindow by a cast and stays null if that window is not
        /// a MainWindow; it supplies loginInfo and the resource strings used in messages.
        /// </summary>
        private MainWindow mainWindow = null;

        /// <summary>
        /// Set by checkDisableSkipProjects_Click and cleared on load and after a save that writes
        /// the flag; it gates both the ZE_DISABLE_SKIP_SELECTION write and the sync broadcast.
        /// </summary>
        private bool isDisableSkipSelectionChanged = false;

        #endregion

        #region Constructor

        public ucSettingsUpdate()
        {
            InitializeComponent();

            this.mainWindow = Application.Current.MainWindow as MainWindow;

            // Release stays disabled until UserControl_Loaded finds a network setup version that
            // differs from the last released one.
            btnReleaseVersion.IsEnabled = false;
        }

        #endregion

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Returns before any facade access when the control is hosted by the XAML designer.
            if (DesignerProperties.GetIsInDesignMode(this)) return;

            string autoUpdate = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_AUTO_UPDATE", true);
            string localUpdate = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_NETWORK_UPDATE", true);
            string localPath = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_NETWORK_UPDATE_PATH", true);
            string setupParameter = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_NETWORK_UPDATE_PARAMETER", true);

            // Controls are reset first so that a reload does not keep earlier values; only the
            // exact string "1" turns a checkbox on, so "0", "true" or a missing value leave it
            // off.
            this.checkAutoUpdate.IsChecked = false;
            this.checkLocalUpdate.IsChecked = false;
            this.txtLocalPath.Text = null;

            if (!string.IsNullOrWhiteSpace(autoUpdate))
            {
                if (autoUpdate == "1") this.checkAutoUpdate.IsChecked = true;
            }

            if (!string.IsNullOrWhiteSpace(localUpdate))
            {
                if (localUpdate == "1") this.checkLocalUpdate.IsChecked = true;
            }

            if (!string.IsNullOrWhiteSpace(localPath))
            {
                this.txtLocalPath.Text = localPath;
            }

            // The default "/qb+!" is filled in only when both the path and the parameter are
            // blank; with a path but no parameter the text box keeps whatever it already held.
            if (!string.IsNullOrWhiteSpace(setupParameter))
            {
                this.txtSetupParam.Text = setupParameter;
            }
            else if(string.IsNullOrWhiteSpace(localPath) && string.IsNullOrWhiteSpace(setupParameter))
            {
                this.txtSetupParam.Text = "/qb+!";
            }

            if (!string.IsNullOrWhiteSpace(localPath))
            {
                // A folder F gives F\ZEClientSetup.exe; nothing is shown if the file is absent.
                string setupPath = System.IO.Path.Combine(localPath, "ZEClientSetup.exe");

                if (System.IO.File.Exists(setupPath))
                {
                    // If ProductVersion is null or not a dotted number, no network version is
                    // shown and the rest of this handler still runs.
                    Version version;

                    if (Version.TryParse(System.Diagnostics.FileVersionInfo.GetVersionInfo(setupPath).ProductVersion, out version))
                        this.txtNetworkVersion.Text = version.ToString() + ".0";
                }
            }

            if (!string.IsNullOrWhiteSpace(this.txtNetworkVersion.Text))
            {
                string lastBroadcastVersion = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_NETWORK_UPDATE_VERSION", true);

                // Plain string comparison: when no version was ever released the stored value is
                // empty, differs from the shown one, and the button is enabled.
                if (lastBroadcastVersion != this.txtNetworkVersion.Text) this.btnReleaseVersion.IsEnabled = true;
            }

            string disableSkipSelection = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_DISABLE_SKIP_SELECTION", true);

            if (!string.IsNullOrWhiteSpace(disableSkipSelection))
            {
                if (disableSkipSelection == "1") this.checkDisableSkipProjects.IsChecked = true;
            }

            // Cleared after IsChecked was set in code, because setting IsChecked does not raise
            // Click, so loading never counts as a user change.
            this.isDisableSkipSelectionChanged = false;
        }

        private void btnSave_Click(object sender, RoutedEventArgs e)
        {
            // The checks short-circuit in order, so LoggedUserMayAdminGlobalSettings is called
            // only when a facade instance and login info exist.
            if (SingletonBusinessFacade.Instance != null && this.mainWindow.loginInfo != null && SingletonBusinessFacade.Instance.LoggedUserMayAdminGlobalSettings())
            {
                try
                {
                    // Every value is written even when unchanged, and blank text boxes are stored
                    // as an empty string; if one write throws, the writes before it stay stored
                    // while the error is logged and shown.
                    if (this.checkAutoUpdate.IsChecked == true)
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_AUTO_UPDATE", "1");
                    }
                    else
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_AUTO_UPDATE", "0");
                    }

                    if (this.checkLocalUpdate.IsChecked == true)
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE", "1");
                    }
                    else
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE", "0");
                    }

                    if (!string.IsNullOrWhiteSpace(this.txtLocalPath.Text))
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE_PATH", this.txtLocalPath.Text);
                    }
                    else
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE_PATH", "");
                    }

                    if (this.isDisableSkipSelectionChanged)
                    {
                        if (this.checkDisableSkipProjects.IsChecked == true)
                        {
                            SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_DISABLE_SKIP_SELECTION", "1");
                        }
                        else
                        {
                            SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_DISABLE_SKIP_SELECTION", "0");
                        }

                        // Reset before the sync push, so if the push throws, the flag is already
                        // stored and the next save will not push again unless the checkbox is
                        // clicked again.
                        this.isDisableSkipSelectionChanged = false;

                        // Only a change of the skip flag raises this GlobalSettingsChanged
                        // application sync object; the other settings saved here push nothing.
                        SyncObject synObject = new SyncObject();
                        synObject.SubTyp = (int)ZeSyncAppTyp.GlobalSettingsChanged;
                        synObject.SyncTyp = SyncTypEnum.Application;

                        SyncManager.UpdateSyncObject(synObject);
                    }

                    if (!string.IsNullOrWhiteSpace(this.txtSetupParam.Text))
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE_PARAMETER", this.txtSetupParam.Text);
                    }
                    else
                    {
                        SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE_PARAMETER", "");
                    }

                    MessageBox.Show(mainWindow.GetResourceString("DialogEinstellungenMsgSpeicherungErfolgreich"));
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
        }

        private void btnSearch_Click(object sender, RoutedEventArgs e)
        {
            // Shown modally, owned by the window that hosts this control.
            wndUpdate wnd = new wndUpdate();
            wnd.Owner = Window.GetWindow(this);
            wnd.ShowDialog();
        }

        private void btnNetworkPath_Click(object sender, RoutedEventArgs e)
        {
            string folderPath = null;

            System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog();

            // Cancelling the dialog returns and leaves the path text unchanged.
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                folderPath = dialog.SelectedPath;
            }
            else
            {
                return;
            }

            // The chosen folder is passed through FileUtil.GetUNCPath before it is shown; it is
            // stored only when Save is clicked.
            this.txtLocalPath.Text = FileUtil.GetUNCPath(folderPath);
        }

        private void btnReleaseVersion_Click(object sender, RoutedEventArgs e)
        {
            if (SingletonBusinessFacade.Instance != null && this.mainWindow.loginInfo != null && SingletonBusinessFacade.Instance.LoggedUserMayAdminGlobalSettings())
            {
                wndReleaseUpdate wnd = new wndReleaseUpdate();

                // Only a true dialog result stores the displayed network version, the user's full
                // name and the local time in the sortable "s" form yyyy-MM-ddTHH:mm:ss. Disabling
                // the button stops a second release of the same version; on the next load it stays
                // disabled, because the stored version then equals the shown one.
                if (wnd.ShowDialog() == true)
                {
                    SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE_VERSION", this.txtNetworkVersion.Text);
                    SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE_USER", this.mainWindow.loginInfo.LoggedUser.FullName);
                    SingletonBusinessFacade.Instance.UM4Manager.SetGlobalParameter("ZE_NETWORK_UPDATE_DATE", DateTime.Now.ToString("s"));

                    this.btnReleaseVersion.IsEnabled = false;
                }
            }
            else
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgUserHasNoPermission"));
            }
        }

        private void checkDisableSkipProjects_Click(object sender, RoutedEventArgs e)
        {
            // Any click counts, even two clicks that restore the original state, so saving may
            // rewrite the flag with its old value and still push a sync object.
            this.isDisableSkipSelectionChanged = true;
        }
    }
}
