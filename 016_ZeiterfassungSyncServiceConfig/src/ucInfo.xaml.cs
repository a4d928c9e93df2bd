namespace Zeiterfassung.SyncServiceConfig
{
    using System;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Controls;
    using System.Reflection;
    using Evrolor.Common;

    /// <summary>
    /// Interaktionslogik für ucInfo.xaml
    /// </summary>
    public partial class ucInfo : UserControl
    {
        private MainWindow mainWindow;
        string URL_EVROLOR = "http://www.vendor.example";

        public ucInfo()
        {
            InitializeComponent();

            // Get Version-Information of current Assembly
            AssemblyTitleAttribute titleInfo = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute));
            // The product name is the assembly title attribute. The version is the four-part
            // version of the executing assembly.
            txtProduct.Text = titleInfo.Title;
            txtVersion.Text = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

            // Nothing allowed in Designmode
            if (System.ComponentModel.DesignerProperties.GetIsInDesignMode(this))
                return;

            // Same main window lookup as in the other controls; settingsPath is read through it.
            if (mainWindow == null)
            {
                mainWindow = Application.Current.MainWindow as MainWindow;
                foreach (Window w in Application.Current.Windows)
                    if (mainWindow == null && w.GetType() == typeof(MainWindow))
                    {
                        mainWindow = (MainWindow)w;
                        break;
                    }
            }

            // Refresh Configfile-Path as it is determined on Programm-Start
            string strPath = mainWindow.settingsPath;

            // Display the Path to the Service-Config-File
            txtConfPath.Text = strPath;
        }


        private void txtHomepage_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // The homepage text in the XAML and URL_EVROLOR are separate values, so they must be
            // changed together.
            FileUtil.DefaultLaunch(URL_EVROLOR);
        }
        private void txtConfPath_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // Uses the path exactly as displayed, i.e. the value read at Loaded.
            FileUtil.ExploreFile(txtConfPath.Text);
        }

        
    }
}
