using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Xml;
using Evrolor.Common;

namespace Zeiterfassung.SyncServiceConfig
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml. Hosts the settings pages; they reach this window
    /// through Application.Current.MainWindow for texts, error messages, the settings path and the
    /// version.
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>The settings file that Save writes, shown by ucInfo.</summary>
        public string settingsPath;

        /// <summary>The program version, appended to the window titles.</summary>
        public string titleVersion;

        private XmlDataProvider resourceLanguage;

        public MainWindow()
        {
            // Same file as Settings.SaveSettings writes.
            settingsPath = RemoteSettingsPath.Instance.path;
            if (settingsPath == null)
                settingsPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EvroLor Solutions", "Zeiterfassung", "SyncSettings.xml");
            titleVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();

            // The texts must be there before the pages load, because ucGeneral reads one then.
            resourceLanguage = (XmlDataProvider)Application.Current.FindResource("ResourceLanguage");
            resourceLanguage.DataChanged += (s, e) => { Title = GetResourceString("TitleMain") + " " + titleVersion; };
            string file = FindLanguageFile();
            if (file != null)
                resourceLanguage.Source = new Uri(file, UriKind.Absolute);
            Title = GetResourceString("TitleMain") + " " + titleVersion;

            InitializeComponent();
        }

        /// <summary>
        /// The file in Resources whose @LCID is the stored language, or the system language when
        /// none is stored; else the German one (1031); else null.
        /// </summary>
        private string FindLanguageFile()
        {
            int lcid = CultureInfo.CurrentUICulture.LCID;
            if (Settings.Instance.LCID != 0)
                lcid = Settings.Instance.LCID;
            string resDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources");
            if (!Directory.Exists(resDir))
                return null;
            string fallback = null;
            foreach (string file in Directory.GetFiles(resDir, "*.xml"))
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    doc.Load(file);
                    int fileLcid = Convert.ToInt32(doc.DocumentElement.SelectSingleNode("@LCID").Value, 10);
                    if (fileLcid == lcid)
                        return file;
                    if (fileLcid == 1031 && fallback == null)
                        fallback = file;
                }
                catch (Exception) { }
            }
            return fallback;
        }

        /// <summary>
        /// The text of key in the current language file. An unknown key comes back as it is, so a
        /// message passed in place of a key is still shown.
        /// </summary>
        public string GetResourceString(string key)
        {
            try
            {
                XmlNode node = resourceLanguage.Document.SelectSingleNode("/Lang/" + key);
                if (node != null)
                    return node.InnerText;
            }
            catch (Exception) { }
            return key;
        }

        public void Fehlermeldung(Exception ex)
        {
            MessageBox.Show(this, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error);
        }

        private void tabMain_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            UIElement[] pages = { pageGeneral, pageConnect, pageWawiConnect, pageImportSettings, pageInfo };
            for (int i = 0; i < pages.Length; i++)
                if (pages[i] != null)
                    pages[i].Visibility = (i == tabMain.SelectedIndex) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Each page copies its fields into Settings, then the file is written.
        /// </summary>
        private void btnSave_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                pageGeneral.OnSave_Click();
                pageConnect.OnSave_Click();
                pageWawiConnect.OnSave_Click();
                pageImportSettings.OnSave_Click();
                Settings.Instance.SaveSettings();
                MessageBox.Show(this, GetResourceString("MsgSaveSuccess"), Title);
            }
            catch (Exception ex)
            {
                Fehlermeldung(ex);
            }
        }

        private void btnLiveLog_Click(object sender, RoutedEventArgs e)
        {
            new wndLiveLog() { Owner = this }.Show();
        }
    }
}
