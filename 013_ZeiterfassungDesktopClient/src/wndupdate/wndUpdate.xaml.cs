/*
 * Shows the installed and the released client version and enables the install button only when an
 * update can actually be run. On load it reads the global parameters ZE_NETWORK_UPDATE,
 * ZE_NETWORK_UPDATE_PATH and ZE_NETWORK_UPDATE_VERSION through the UM4 manager and checks them in
 * that order. Only when every check passes does it store the installer path in setupPath, which
 * btnInstall_Click later starts. Any exception during the check is logged, and its message is
 * shown in place of a result.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils.Data.BL;
using Zeiterfassung.DesktopClient;

namespace Evrolor.Zeiterfassung.DesktopClient.wndupdate
{
    /// <summary>
    /// Looks for a newer client in the update share: the version released there
    /// (ZE_NETWORK_UPDATE_VERSION) against this program's version; offers to run the installer
    /// ZEClientSetup.exe of the share with the stored setup parameters.
    /// </summary>
    public partial class wndUpdate : Window
    {
        private MainWindow mainWindow;
        /// <summary>
        /// Set by Window_Loaded only on the path that enables btnInstall, so the click handler
        /// always gets the path that was checked to exist.
        /// </summary>
        private string setupPath;

        public wndUpdate()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Version installed = Assembly.GetExecutingAssembly().GetName().Version;
                txtInstalledVersion.Text = mainWindow.GetResourceString("TxtInstalledVersion") + ": " + installed;

                var am = SingletonBusinessFacade.Instance.UM4Manager;
                string released = am.GetGlobalParameter("ZE_NETWORK_UPDATE_VERSION", true);
                string sharePath = am.GetGlobalParameter("ZE_NETWORK_UPDATE_PATH", true);
                txtReleasedVersion.Text = mainWindow.GetResourceString("TxtReleasedVersion") + ": " + (string.IsNullOrWhiteSpace(released) ? "-" : released);

                // The share is used only when ZE_NETWORK_UPDATE is exactly "1" and a path is set.
                // Otherwise the released version is still shown, but no comparison is made.
                if (am.GetGlobalParameter("ZE_NETWORK_UPDATE", true) != "1" || string.IsNullOrWhiteSpace(sharePath))
                {
                    txtResult.Text = mainWindow.GetResourceString("MsgNoUpdateSource");
                    return;
                }

                Version releasedVersion;
                if (string.IsNullOrWhiteSpace(released) || !Version.TryParse(released, out releasedVersion) || releasedVersion <= installed)
                {
                    txtResult.Text = mainWindow.GetResourceString("MsgNoUpdate");
                    return;
                }

                setupPath = Path.Combine(sharePath, "ZEClientSetup.exe");
                if (!File.Exists(setupPath))
                {
                    txtResult.Text = mainWindow.GetResourceString("MsgUpdateSetupMissing") + " " + setupPath;
                    return;
                }

                txtResult.Text = mainWindow.GetResourceString("MsgUpdateAvailable");
                btnInstall.IsEnabled = true;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                txtResult.Text = ex.Message;
            }
        }

        /// <summary>Starts the installer and ends the program, so that the installer can replace it.</summary>
        private void btnInstall_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string parameter = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_NETWORK_UPDATE_PARAMETER", true);
                // A null parameter becomes an empty argument string. Shutdown runs only if
                // Process.Start returned without throwing; a failed start is logged and shown, and
                // the client stays open.
                Process.Start(setupPath, parameter ?? "");
                Application.Current.Shutdown();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }
    }
}
