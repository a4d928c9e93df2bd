using System;
using System.Security.Principal;
using System.Windows;
using System.Windows.Controls;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// The login panel: by login name and password, or as the Windows user (optionally again at
    /// every start). Logging in needs a started database connection and a passed licence check.
    /// </summary>
    public partial class ucLogin : UserControl
    {
        private MainWindow mainWindow;

        public ucLogin()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        /// <summary>Empties the fields for a new login (after a connection change or a logoff).</summary>
        public void InitLogin()
        {
            txtLoginName.Clear();
            pwdPassword.Clear();
            txtLoginError.Text = "";
            checkAutoLogin.IsChecked = false;
        }

        private bool MayLogin()
        {
            if (ZEDesktopInstanceManager.IsConnEmpty())
            {
                mainWindow.ShowPanel(mainWindow.panelConnect);
                return false;
            }
            // Without a valid licence (MainWindow.CheckLicence) no one logs in.
            if (!mainWindow.IsLicenceValid)
            {
                txtLoginError.Text = mainWindow.GetResourceString("MsgLicenceInvalid");
                return false;
            }
            return true;
        }

        private void btnLogin_Click(object sender, RoutedEventArgs e)
        {
            if (!MayLogin())
                return;
            try
            {
                LoginInfo info = SingletonBusinessFacade.Instance.LoginManual(new ManualLoginCredentials { Name = txtLoginName.Text, Password = pwdPassword.Password });
                pwdPassword.Clear();
                mainWindow.SetLogin(info);
            }
            catch (LoginException lex)
            {
                txtLoginError.Text = mainWindow.GetResourceString("MsgLoginFailed") + " " + lex.Message;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                txtLoginError.Text = mainWindow.GetResourceString("MsgLoginFailed") + " " + ex.Message;
            }
        }

        private void btnLoginWindows_Click(object sender, RoutedEventArgs e)
        {
            if (!MayLogin())
                return;
            if (LoginWindowsUser())
            {
                if (checkAutoLogin.IsChecked == true)
                    mainWindow.OnAutoLogin();
            }
        }

        /// <summary>Logs the current Windows user in by his SID; false (and the reason shown) when that fails.</summary>
        public bool LoginWindowsUser()
        {
            if (!MayLogin())
                return false;
            try
            {
                LoginInfo info = SingletonBusinessFacade.Instance.LoginWithNTSID(WindowsIdentity.GetCurrent().User.Value);
                mainWindow.SetLogin(info);
                return true;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                txtLoginError.Text = mainWindow.GetResourceString("MsgLoginFailed") + " " + ex.Message;
                return false;
            }
        }

        private void btnConnect_Click(object sender, RoutedEventArgs e)
        {
            mainWindow.ShowPanel(mainWindow.panelConnect);
        }
    }
}
