/*
 * Lets the user view and change the import directory. On load the text box shows
 * Settings.Instance.ImportDir and a folder dialog can fill it. OnSave_Click copies the text back
 * into the shared settings object without writing the file.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Zeiterfassung.SyncServiceConfig
{
    /// <summary>
    /// Interaction logic for ucImportSettings.xaml
    /// </summary>
    public partial class ucImportSettings : UserControl
    {
        private MainWindow mainWindow;

        public ucImportSettings()
        {
            InitializeComponent();

            // Prefers the application's MainWindow; if that is not a MainWindow, takes the first
            // open window of exactly that type. The reference supplies localized strings.
            mainWindow = Application.Current.MainWindow as MainWindow;
            foreach (Window w in Application.Current.Windows)
            {
                if (mainWindow == null && w.GetType() == typeof(MainWindow))
                {
                    mainWindow = (MainWindow)w; break;
                }
            }
        }


        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (System.ComponentModel.DesignerProperties.GetIsInDesignMode(this)) return;
            // Repeats the lookup when none was found at construction time.
            if (mainWindow == null)
            {
                mainWindow = Application.Current.MainWindow as MainWindow;
                foreach (Window w in Application.Current.Windows)
                {
                    if (mainWindow == null && w.GetType() == typeof(MainWindow))
                    {
                        mainWindow = (MainWindow)w; break;
                    }
                }
            }

            txtImportDir.Text = Settings.Instance.ImportDir;
        }

        /// <summary>
        /// Public, for the owning window to call; only the in-memory value changes until
        /// SaveSettings runs.
        /// </summary>
        public void OnSave_Click()
        {
            Settings.Instance.ImportDir = txtImportDir.Text;
        }

        private void btnDir_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                using (System.Windows.Forms.FolderBrowserDialog fbd = new System.Windows.Forms.FolderBrowserDialog())
                {
                    fbd.ShowNewFolderButton = true;
                    fbd.Description = mainWindow.GetResourceString("DialogImportSettingsMsgBrowserDialog");

                    // Cancel or a blank selection leaves the current text unchanged.
                    if (fbd.ShowDialog() == System.Windows.Forms.DialogResult.OK && !String.IsNullOrWhiteSpace(fbd.SelectedPath))
                    {
                        txtImportDir.Text = fbd.SelectedPath;
                    }
                }

            }
            catch (Exception ex)
            {
                // The exception message is passed to GetResourceString as a resource key.
                MessageBox.Show(mainWindow.GetResourceString(ex.Message));
            }
        }
    }
}
