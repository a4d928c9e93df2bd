/*
 * Fills in the logged-in user's name and today's date whenever the panel becomes visible. The
 * start button records the start of the work day through the business facade and then switches the
 * main window to its main panel; a refusal keeps this panel open and shows the exception's
 * message.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// The panel of a logged-in user who is not at work: starts the work day.
    /// </summary>
    public partial class ucStart : UserControl
    {
        private MainWindow mainWindow;

        public ucStart()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Leaves the fields untouched while the panel is hidden or nobody is logged in,
            // because loginInfo is read just below.
            if (this.Visibility != Visibility.Visible || !mainWindow.HasUserLogin)
                return;
            txtUserName.Text = mainWindow.loginInfo.LoggedUser.FullName;
            txtDate.Text = DateTime.Now.ToLongDateString();
            txtError.Text = "";
        }

        private void btnStartDay_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (!mainWindow.HasUserLogin)
                    return;
                // Logged before the facade call, so the click is recorded even when the check-in
                // is refused.
                AppLogManager.Info($"User hat <kommen> geklickt: {mainWindow.loginInfo.LoggedUser.FullName}, ID: {mainWindow.loginInfo.LoggedUser.ID}");
                SingletonBusinessFacade.Instance.StartWorkDay(mainWindow.loginInfo);
                // Reached only when StartWorkDay returned without throwing.
                mainWindow.ShowPanel(mainWindow.panelMain);
            }
            catch (Exception ex)
            {
                // A refused check-in (e.g. after the net-time end) says why.
                AppLogManager.Error(ex);
                txtError.Text = ex.Message;
            }
        }
    }
}
