using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Threading;
using System.Xml;
using EvroLor.Common;
using Evrolor.Common;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Licence;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Zeiterfassung.DesktopClient.Common;
using Zeiterfassung.DesktopClient.Settings;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml. Hosts the panels (connection, login, start, booking,
    /// selection, settings), of which one is shown at a time, and holds the session that the
    /// screens reach through Application.Current.MainWindow.
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>The logged-in session; null before login and after logoff.</summary>
        public LoginInfo loginInfo;

        /// <summary>The program version, appended to the window titles.</summary>
        public string titleVersion;

        /// <summary>Set while the window closes, so that the panels no longer ask the logic layer.</summary>
        public bool IsClosing;

        /// <summary>The open evaluations window (it registers and clears itself).</summary>
        public wndAuswertungen auswertungsfenster;

        /// <summary>Refreshes the clock and the day figures of the booking panel once a minute.</summary>
        public DispatcherTimer statsTimer = new DispatcherTimer { Interval = TimeSpan.FromMinutes(1) };

        /// <summary>The licence check of the current database passed (CheckLicence).</summary>
        private bool isLicenceValid;

        private XmlDocument languageDocument;

        /// <summary>The connection and login choice of this Windows user, beside the saved connection profiles.</summary>
        private readonly string localSettingsFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EvroLor Solutions", "Zeiterfassung", "DesktopClient.xml");

        public MainWindow()
        {
            titleVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString(3);
            // The texts must be there before the panels are built, because they read them; the
            // logic layer takes its texts (messages, net-time refusals) from the same file.
            LoadLanguage();
            DataLocalizer.Instance.ResourceGetter = new ResourceGetterUtil();
            InitializeComponent();
            Title = GetResourceString("Programtitle") + " " + titleVersion;
            statsTimer.Tick += statsTimer_Tick;
        }

        public bool HasUserLogin
        {
            get { return loginInfo != null && loginInfo.LoggedUser != null; }
        }

        /// <summary>The warning button of the booking panel, shown while the user's entries have errors.</summary>
        public bool IsBtnWarningVisible
        {
            get { return panelMain.btnWarning.Visibility == Visibility.Visible; }
            set { panelMain.btnWarning.Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }

        #region Language

        /// <summary>
        /// Reads Lang\&lt;UILanguage&gt;.xml (German when that file is missing) and adds each text to
        /// the application resources, where the XAML finds it as DynamicResource.
        /// </summary>
        private void LoadLanguage()
        {
            string language = ConfigurationManager.AppSettings["UILanguage"];
            if (string.IsNullOrWhiteSpace(language))
                language = CultureInfo.CurrentUICulture.Name;
            string langDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang");
            string file = Path.Combine(langDir, language + ".xml");
            if (!File.Exists(file))
                file = Path.Combine(langDir, "de-DE.xml");
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.Load(file);
                languageDocument = doc;
                foreach (XmlNode node in doc.DocumentElement.ChildNodes)
                {
                    if (node.NodeType == XmlNodeType.Element)
                        Application.Current.Resources[node.Name] = node.InnerText;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        /// <summary>
        /// The text of key in the language file. An unknown key comes back as it is.
        /// </summary>
        public string GetResourceString(string key)
        {
            try
            {
                XmlNode node = languageDocument?.SelectSingleNode("/Lang/" + key);
                if (node != null)
                    return node.InnerText;
            }
            catch (Exception) { }
            return key;
        }

        #endregion

        #region Panels

        /// <summary>Shows panel and hides the others.</summary>
        public void ShowPanel(FrameworkElement panel)
        {
            FrameworkElement[] panels = { panelConnect, panelLogin, panelStart, panelMain, panelSelectKunde, panelSelectProject, panelSelectType, panelSettings };
            // Hidden first, so that the shown panel's IsVisibleChanged runs after the others.
            foreach (FrameworkElement p in panels)
                if (p != panel)
                    p.Visibility = Visibility.Collapsed;
            panel.Visibility = Visibility.Visible;
            stackMenu.Visibility = HasUserLogin && panel != panelConnect && panel != panelLogin ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// After a login: the booking panel when the user is at work, else the start panel.
        /// </summary>
        public void ShowUserPanel()
        {
            UserStatus us = SingletonBusinessFacade.Instance.GetCurrentStatus(loginInfo);
            if (us != null && us.AtWork)
                ShowPanel(panelMain);
            else
                ShowPanel(panelStart);
        }

        #endregion

        #region Start, connection, licence

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            string connection = ReadLocalSetting("ConnectionString");
            if (!string.IsNullOrEmpty(connection))
            {
                try
                {
                    connection = new Cryptor().Decrypt(connection);
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    connection = null;
                }
            }

            // Without a stored connection, or when the database cannot be reached, the user sets
            // it up first.
            if (string.IsNullOrEmpty(connection) || !ZEDesktopInstanceManager.AppStart(connection))
            {
                ShowPanel(panelConnect);
                return;
            }

            panelLogin.InitLogin();
            ShowPanel(panelLogin);
            CheckLicence();

            if (isLicenceValid && ReadLocalSetting("AutoLogin") == "true")
                panelLogin.LoginWindowsUser();
        }

        /// <summary>Stores the connection of the connection panel's OK, encrypted, for the next start.</summary>
        public void SaveSqlConnection(string connectionString)
        {
            WriteLocalSetting("ConnectionString", new Cryptor().Encrypt(connectionString));
        }

        /// <summary>After a connection change the next start asks for the login again.</summary>
        public void OffAutoLogin()
        {
            WriteLocalSetting("AutoLogin", "false");
        }

        /// <summary>The Windows login of the login panel is taken again at the next start.</summary>
        public void OnAutoLogin()
        {
            WriteLocalSetting("AutoLogin", "true");
        }

        /// <summary>
        /// Checks the licence of the connected database through the logic layer: time tracking
        /// must be licensed and within its validity, and the active users within the licensed
        /// number. Otherwise the user is told why and no one can log in.
        /// </summary>
        public void CheckLicence()
        {
            isLicenceValid = false;
            try
            {
                SingletonBusinessFacade bf = SingletonBusinessFacade.Instance;
                if (!bf.IsZeiterfassungAktiviert())
                {
                    string msg = GetResourceString("MsgLicenceInvalid");
                    DateTime limit = bf.GetValidityLimit(ProduktList.Zeiterfassung);
                    if (limit != DateTime.MinValue && !bf.GetValidityAlways(ProduktList.Zeiterfassung))
                        msg += "\r\n" + GetResourceString("TxtLicenceValidUntil") + ": " + limit.ToShortDateString();
                    MessageBox.Show(this, msg, GetResourceString("Programtitle"), MessageBoxButton.OK, MessageBoxImage.Warning);
                }
                else if (bf.GetUsedActiveUserCount() > bf.GetActiveUserCount(ProduktList.Zeiterfassung))
                {
                    MessageBox.Show(this, string.Format(GetResourceString("MsgLicenceUserCount"), bf.GetUsedActiveUserCount(), bf.GetActiveUserCount(ProduktList.Zeiterfassung)),
                        GetResourceString("Programtitle"), MessageBoxButton.OK, MessageBoxImage.Warning);
                }
                else
                {
                    isLicenceValid = true;
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(this, GetResourceString("MsgLicenceInvalid"), GetResourceString("Programtitle"), MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>Whether a user may log in (the licence check passed).</summary>
        public bool IsLicenceValid
        {
            get { return isLicenceValid; }
        }

        private string ReadLocalSetting(string name)
        {
            try
            {
                if (!File.Exists(localSettingsFile))
                    return null;
                XmlDocument doc = new XmlDocument();
                doc.Load(localSettingsFile);
                return doc.DocumentElement.SelectSingleNode(name)?.InnerText;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                return null;
            }
        }

        private void WriteLocalSetting(string name, string value)
        {
            XmlDocument doc = new XmlDocument();
            if (File.Exists(localSettingsFile))
                doc.Load(localSettingsFile);
            else
            {
                Directory.CreateDirectory(Path.GetDirectoryName(localSettingsFile));
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", null));
                doc.AppendChild(doc.CreateElement("DesktopClient"));
            }
            XmlNode node = doc.DocumentElement.SelectSingleNode(name);
            if (node == null)
                node = doc.DocumentElement.AppendChild(doc.CreateElement(name));
            node.InnerText = value;
            doc.Save(localSettingsFile);
        }

        #endregion

        #region Login and logoff

        /// <summary>Takes over a successful login and shows the user's panel.</summary>
        public void SetLogin(LoginInfo info)
        {
            loginInfo = info;
            AppLogManager.Info($"Login: {info.LoggedUser.FullName}, ID: {info.LoggedUser.ID}");
            statsTimer_Tick(null, null);
            ShowUserPanel();
        }

        private void Logoff()
        {
            statsTimer.Stop();
            if (auswertungsfenster != null)
                auswertungsfenster.Close();
            loginInfo = null;
            tabSettings.Items.Clear();
            ZEDesktopInstanceManager.LogOff();
            panelLogin.InitLogin();
            ShowPanel(panelLogin);
        }

        #endregion

        #region Menu

        private void btnMenuPayments_Click(object sender, RoutedEventArgs e)
        {
            WndZahlungsuebersicht wnd = new WndZahlungsuebersicht((ulong)loginInfo.LoggedUser.ID);
            wnd.Owner = this;
            wnd.ShowDialog();
        }

        private void btnMenuSettings_Click(object sender, RoutedEventArgs e)
        {
            if (tabSettings.Items.Count == 0)
            {
                tabSettings.Items.Add(new System.Windows.Controls.TabItem { Header = GetResourceString("TabSettingsProjects"), Content = new ucSettingsProject() });
                tabSettings.Items.Add(new System.Windows.Controls.TabItem { Header = GetResourceString("TabSettingsTypes"), Content = new ucSettingsType() });
                tabSettings.Items.Add(new System.Windows.Controls.TabItem { Header = GetResourceString("TabSettingsUpdate"), Content = new ucSettingsUpdate() });
            }
            ShowPanel(panelSettings);
        }

        private void btnSettingsClose_Click(object sender, RoutedEventArgs e)
        {
            ShowUserPanel();
        }

        private void btnMenuConnect_Click(object sender, RoutedEventArgs e)
        {
            Logoff();
            ShowPanel(panelConnect);
        }

        private void btnMenuLogoff_Click(object sender, RoutedEventArgs e)
        {
            Logoff();
        }

        #endregion

        private void statsTimer_Tick(object sender, EventArgs e)
        {
            try
            {
                panelMain.currentDate.Text = DateTime.Now.ToLongDateString();
                panelMain.currentTime.Text = DateTime.Now.ToShortTimeString();
                if (HasUserLogin)
                {
                    panelMain.txtUserName.Text = loginInfo.LoggedUser.FullName;
                    ShowDayFigures();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        /// <summary>
        /// The figures of the booking panel: today's worked time and balance, the time account,
        /// the total balance, the remaining leave (blank while the user's time tracking is off)
        /// and the number of requests awaiting the user's decision.
        /// </summary>
        private void ShowDayFigures()
        {
            SingletonBusinessFacade bf = SingletonBusinessFacade.Instance;
            Dictionary<DateTime, TimeSpan> saldenDerMonate = new Dictionary<DateTime, TimeSpan>();
            UserAccountStats stats = bf.GetCurrentUserAccountStats(loginInfo.LoggedUser, ref saldenDerMonate);
            panelMain.txtDaySum.Text = Figure("TxtDaySum", stats?.TodayActualWorkTime);
            panelMain.txtDayBalance.Text = Figure("TxtDayBalance", stats?.TodayWorkTimeBalance);
            panelMain.txtTimeAccount.Text = Figure("TxtTimeAccount", stats?.AccumulatedWorkTimeBalance);
            panelMain.txtTotalAccount.Text = Figure("TxtGesamtSaldo", stats?.CurrentWorkTimeBalance);
            panelMain.txtRemainingLeave.Text = stats?.RemainingLeaveInDays == null ? ""
                : GetResourceString("TxtRemainingLeave") + ": " + stats.RemainingLeaveInDays.Value.ToString("0.##") + " " + GetResourceString("TxtDays");
            panelMain.txtMailCount.Text = bf.GetPendingTimeTableActionsForApproval().Count().ToString();
        }

        /// <summary>"caption: hours" of a figure, blank without a value.</summary>
        private string Figure(string captionKey, TimeSpan? value)
        {
            return value == null ? "" : GetResourceString(captionKey) + ": " + TimeSpanUtil.getTimeSpanStundenFormatted(value.Value, GetResourceString("TxtHoursKurz"));
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            IsClosing = true;
            statsTimer.Stop();
        }
    }
}
