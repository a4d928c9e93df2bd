/*
 * Drives the main time-tracking screen of the desktop client: button handlers book pauses, project
 * or type stops and the end of the working day through SingletonBusinessFacade, and open
 * time-table, correction and attendance windows. Each booking handler first attaches any text from
 * txtComment to the current stamp, then performs the booking, then calls CheckState to redraw.
 * CheckState reads the user's current status and chooses which grids, buttons and status texts are
 * visible, then reloads the user's entries. The control shares the MainWindow's loginInfo and
 * panels, and navigates by calling MainWindow.ShowPanel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Zeiterfassung.DesktopClient.Common;
using EvroLor.Utils.Data.Tools;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Data;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Interaktionslogik für ucMain.xaml
    /// </summary>
    public partial class ucMain : UserControl
    {
        /// <summary>
        /// Taken from Application.Current.MainWindow with an as-cast, so it is null if the
        /// application's main window is not a MainWindow; every handler dereferences it without a
        /// check.
        /// </summary>
        MainWindow mainWindow;
        /// <summary>
        /// Passed to LoadEntries4User in CheckState, which sets it to true before each load.
        /// </summary>
        bool ersteLogin;

        public ucMain()
        {
            InitializeComponent();

            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        private void btnWarning_Click(object sender, RoutedEventArgs e)
        {
            // Opens the time table modally with its error filter already ticked, so the list
            // starts on entries with warnings.
            wndTimeTable wnd = new wndTimeTable();
            wnd.checkFilterError.IsChecked = true;
            wnd.filterCheck = true;
            wnd.warningClick = true;
            wnd.ShowDialog();
        }

        private void btnSelectProject_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                AppLogManager.Info($"User hat <Projekte & Tätigkeiten> geklickt: {mainWindow.loginInfo.LoggedUser.FullName}, ID: {mainWindow.loginInfo.LoggedUser.ID}");

                // The flags below decide which selection panel opens. custHasProjects holds
                // whether any active customer with a non-zero ID exists, noProjects whether the
                // user has an enabled non-empty project, and withoutProject whether the
                // preselected customer has an enabled type that is neither check-in/out nor pause.
                List<Kunde> kunden = SingletonBusinessFacade.Instance.ErmittleKunden(true);
                bool custHasProjects = kunden.Any(knd => knd.ID != 0 && knd.Aktiv == true);
                bool noProjects = SingletonBusinessFacade.Instance.GetTimeProjectsUser().Any(proj => !proj.IsEmptyProject && proj.IsEnabled);
                bool withoutProject = false;                
                // withoutProject stays false when no customer is preselected on the project panel.
                if (mainWindow.panelSelectProject.currentCustomer != null)
                    withoutProject = SingletonBusinessFacade.Instance.GetTimeTypesUser((ulong)mainWindow.panelSelectProject.currentCustomer.ID).Any(typ => !typ.IsCheckInOut && !typ.IsPause && typ.IsEnabled);

                bool skipCustomer = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_DISABLE_SKIP_SELECTION", true).ToBoolOrDefault();                

                // With the global parameter set, the customer step is kept only if some customer
                // really has projects. Example: active customers exist and the user has projects,
                // but none belongs to any customer in the list; the loop leaves custHasProjects
                // false, so the project panel opens instead of the customer panel.
                if (custHasProjects && skipCustomer)
                {
                    if (noProjects)
                    {
                        custHasProjects = false;
                        // Stops at the first customer that has an enabled non-empty project.
                        foreach (var c in kunden)
                        {
                            custHasProjects = SingletonBusinessFacade.Instance.GetTimeProjectsUser(c).Any(proj => !proj.IsEmptyProject && proj.IsEnabled);
                            if (custHasProjects)
                                break;
                        }
                    }
                    else
                        custHasProjects = false;
                }

                // With no customer, project or type to choose, the click does nothing.
                if (!custHasProjects && !noProjects && !withoutProject)
                    return;

                if (custHasProjects)
                {
                    mainWindow.ShowPanel(mainWindow.panelSelectKunde);
                }
                else if (noProjects)
                {
                    // Clearing the customer makes the project panel list projects without a
                    // customer filter.
                    mainWindow.panelSelectProject.currentCustomer = null;
                    mainWindow.ShowPanel(mainWindow.panelSelectProject);
                }
                else
                {
                    mainWindow.panelSelectType.currentCustomer = null;
                    mainWindow.panelSelectType.currentProject = null;
                    mainWindow.ShowPanel(mainWindow.panelSelectType);
                }
                
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnSelectType_Click(object sender, RoutedEventArgs e)
        {
            // Clears any project or customer left from an earlier selection so the type panel
            // starts unfiltered.
            mainWindow.panelSelectType.currentProject = null;
            mainWindow.panelSelectType.currentCustomer = null;
            mainWindow.ShowPanel(mainWindow.panelSelectType);
        }

        private void btnPause_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Without a logged-in user the click is only logged and no pause is booked.
                if (!mainWindow.HasUserLogin)
                {
                    AppLogManager.Info("User 'Pause' error: mainWindow.HasUserLogin ist False");
                    return;
                }

                UserStatus us = SingletonBusinessFacade.Instance.GetCurrentStatus(mainWindow.loginInfo);

                // The comment goes to the last stamp only while a type is running, and it is
                // attached before the pause begins. The box is cleared so the same text is not
                // attached twice.
                if (us?.InType != null && !string.IsNullOrWhiteSpace(txtComment.Text))
                {
                    SingletonBusinessFacade.Instance.AddCommentToTimeStamp(mainWindow.loginInfo, us.LastStamp.ID, txtComment.Text);
                    txtComment.Clear();
                }

                SingletonBusinessFacade.Instance.StartPause(mainWindow.loginInfo);

                // Redraws the screen, which switches to the pause view once the status reports a
                // pause type.
                CheckState();

            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnCorrection_Click(object sender, RoutedEventArgs e)
        {
            try
            {
               wndTimeTable wndTT = new wndTimeTable();
                // Opens the time table without the error filter, unlike the warning button.
                wndTT.filterCheck = false;
                wndTT.ShowDialog();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnLeave_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Logs the user's name from loginInfo before the login check below.
                AppLogManager.Info($"User hat <gehen> geklickt: {mainWindow.loginInfo.LoggedUser.FullName}, ID: {mainWindow.loginInfo.LoggedUser.ID}");
                if (mainWindow.HasUserLogin)
                {
                    UserStatus us = SingletonBusinessFacade.Instance.GetCurrentStatus(mainWindow.loginInfo);

                    //add comment befor leaving
                    if (us?.InType != null && !string.IsNullOrWhiteSpace(txtComment.Text))
                    {
                        SingletonBusinessFacade.Instance.AddCommentToTimeStamp(mainWindow.loginInfo, us.LastStamp.ID, txtComment.Text);
                        txtComment.Clear();
                    }

                    // Ends the working day after the comment has been stored on the stamp that was
                    // running.
                    SingletonBusinessFacade.Instance.EndWorkDay(mainWindow.loginInfo);
                    // A correction text left in SharedDataZE by the end-of-day booking is shown
                    // once and then reset to empty, so it does not appear on a later leave.
                    if (SharedDataZE.NettoZeitKorrektur.Length > 0)
                    {
                        MessageBox.Show(SharedDataZE.NettoZeitKorrektur, "Zeiterfassung Gehen");
                        SharedDataZE.NettoZeitKorrektur = String.Empty;
                    }
                }
                else
                    AppLogManager.Info("User 'gehen' error: mainWindow.HasUserLogin ist False");
                // Returns to the start panel whether or not a user was logged in.
                mainWindow.ShowPanel(mainWindow.panelStart);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                // Unlike the other handlers, a failed leave is also shown to the user in a message
                // box.
                MessageBox.Show(ex.Message);
            }
        }

        private void btnComment_Click(object sender, RoutedEventArgs e)
        {
        }

        private void btnStatistics_Click(object sender, RoutedEventArgs e)
        {
        }

        private void txtComment_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // Shows the placeholder text only while the comment box is empty.
                if (String.IsNullOrEmpty(txtComment.Text))
                    txtInsertComment.Visibility = Visibility.Visible;
                else
                    txtInsertComment.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnStopProject_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UserStatus us = SingletonBusinessFacade.Instance.GetCurrentStatus(mainWindow.loginInfo);

                // Only a running type can be stopped; otherwise the attempt is logged as important
                // and only the screen is refreshed.
                if (us?.InType != null)
                {
                    if (!string.IsNullOrWhiteSpace(txtComment.Text))
                    {
                        SingletonBusinessFacade.Instance.AddCommentToTimeStamp(mainWindow.loginInfo, us.LastStamp.ID, txtComment.Text);
                        txtComment.Clear();
                    }
                        
                    SingletonBusinessFacade.Instance.EndProjectTimeStamp(mainWindow.loginInfo);
                    AppLogManager.Info($"Buchung 'Project Stop' von {mainWindow.loginInfo.LoggedUser.FullName}; Successful");
                }
                else
                    AppLogManager.Important("User 'StopProject' error: us?.InType ist Null");

                // Runs after both branches, so the buttons match the status after the stop.
                CheckState();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnStopType_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UserStatus us = SingletonBusinessFacade.Instance.GetCurrentStatus(mainWindow.loginInfo);

                if (us?.InType != null)
                {
                    if (!string.IsNullOrWhiteSpace(txtComment.Text))
                    {
                        SingletonBusinessFacade.Instance.AddCommentToTimeStamp(mainWindow.loginInfo, us.LastStamp.ID, txtComment.Text);
                        txtComment.Clear();
                    }
                        
                    // Ends the running stamp with the same call as the project stop; the
                    // difference lies in the panel shown afterwards.
                    SingletonBusinessFacade.Instance.EndProjectTimeStamp(mainWindow.loginInfo);
                    AppLogManager.Info($"Buchung 'Type Stop' von {mainWindow.loginInfo.LoggedUser.FullName}; Successful");
                }
                else
                    AppLogManager.Important("User 'StopType' error: us?.InType ist Null");

                //Projekt holen
                TimeTableProject tp = us.RunningProject;
                // If the status still names a project with a non-zero ID, the type panel opens
                // preset to that project and to a customer object carrying only the ID, so the
                // next type is chosen within the same project. Otherwise the screen is refreshed.
                if (tp != null && tp.ID != 0)
                {
                    mainWindow.panelSelectType.currentProject = tp;
                    mainWindow.panelSelectType.currentCustomer = new Kunde() { ID = us.CurrentKundeID };
                    mainWindow.ShowPanel(mainWindow.panelSelectType);
                }
                else
                {
                    AppLogManager.Important("User 'StopType' error: us?.InType ist Null or tp.ID ist Null");
                    CheckState();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnStopPause_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UserStatus us = SingletonBusinessFacade.Instance.GetCurrentStatus(mainWindow.loginInfo);

                if (!string.IsNullOrWhiteSpace(txtComment.Text))
                {
                    // Here the comment is attached without checking for a running type.
                    SingletonBusinessFacade.Instance.AddCommentToTimeStamp(mainWindow.loginInfo, us.LastStamp.ID, txtComment.Text);
                    txtComment.Clear();
                }

                SingletonBusinessFacade.Instance.EndPause(mainWindow.loginInfo);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
            // Outside the try block, so the screen is redrawn even when ending the pause fails.
            CheckState();
        }

        #region GUI Methods
        /// <summary>
        /// Redraws the control from the current user status and reloads the user's entries. The
        /// visibility blocks run in a fixed order, and later blocks override earlier ones: first
        /// the default of buttons visible and "-" as status, then the case with no projects and no
        /// ordinary types, then pause, then a running type.
        /// </summary>
        public void CheckState()
        {
            if (SingletonBusinessFacade.Instance == null)
                return;

            UserStatus us = null;

            try
            {
                // An error while reading the status is logged, and the method then returns without
                // changing the screen.
                us = SingletonBusinessFacade.Instance.GetCurrentStatus(mainWindow.loginInfo);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }

            if (us == null)
                return;

            // A user who is not at work sees the start panel instead of this control.
            if (!us.AtWork)
            {
                mainWindow.ShowPanel(mainWindow.panelStart);
                return;
            }

            //not pause or work
            gridComment.Visibility = Visibility.Collapsed;
            gridButtons.Visibility = Visibility.Visible;
            stackStatus.Visibility = Visibility.Visible;
            stackPause.Visibility = Visibility.Collapsed;
            txtStatusProject.Text = "-";
            txtStatusType.Text = "-";

            //if theres no project -> no btnStopProject
            if (!SingletonBusinessFacade.Instance.GetTimeProjects().Any(proj => !proj.IsEmptyProject))
            {
                // With neither non-empty projects nor ordinary types, the view shows the comment
                // area with pause enabled and no stop buttons.
                if (!SingletonBusinessFacade.Instance.GetTimeTypes().Any(type => !type.IsCheckInOut && !type.IsPause))
                {
                    gridComment.Visibility = Visibility.Visible;
                    gridButtons.Visibility = Visibility.Collapsed;
                    btnStopProject.Visibility = Visibility.Collapsed;
                    btnStopType.Visibility = Visibility.Collapsed;
                    stackStatus.Visibility = Visibility.Collapsed;
                    btnPause_Copy.IsEnabled = true;
                    btnStopPause.Visibility = Visibility.Collapsed;
                }
            }

            // During a pause only the stop-pause button and the pause panel remain; the pause
            // button is disabled.
            if (us.InType != null && us.InType.IsPause)
            {
                gridComment.Visibility = Visibility.Visible;
                gridButtons.Visibility = Visibility.Collapsed;
                btnPause_Copy.IsEnabled = false;
                btnStopPause.Visibility = Visibility.Visible;
                btnStopProject.Visibility = Visibility.Collapsed;
                btnStopType.Visibility = Visibility.Collapsed;
                stackStatus.Visibility = Visibility.Collapsed;
                stackPause.Visibility = Visibility.Visible;
            }

            // A running type with an ID above 1 shows both stop buttons and the type name. Because
            // this block comes after the pause block, its settings win whenever both conditions
            // hold.
            if (us.InType != null && us.InType.ID > 1)
            {
                gridComment.Visibility = Visibility.Visible;
                gridButtons.Visibility = Visibility.Collapsed;
                btnPause_Copy.IsEnabled = true;
                btnStopPause.Visibility = Visibility.Collapsed;
                btnStopProject.Visibility = Visibility.Visible;
                btnStopType.Visibility = Visibility.Visible;

                // Stop project is disabled when no project is active; only then does the project
                // name stay "-".
                if (!us.IsProjectActive)
                {
                    btnStopProject.IsEnabled = false;
                }
                else
                {
                    btnStopProject.IsEnabled = true;
                    txtStatusProject.Text = us.RunningProject.Name;
                }

                txtStatusType.Text = us.InType.Name;
            }

            TimeSettingManagerStatic.GetList((long)us.LoginStatus.LoggedUser.OrgUnit.ID, 3, false);

            // The correction buttons stay disabled while entries load. They are enabled again only
            // if LoadEntries4User returns normally, so an exception leaves them disabled and
            // passes to the caller.
            btnCorrection.IsEnabled = false;
            btnCorrection_Copy.IsEnabled = false;

            User user = us.LoginStatus.LoggedUser;
            DateTime entryDate = user.EntryDate.ToDateTimeOrDefault();
            DateTime now = DateTime.Now;
            // today is the current date at midnight, the upper bound passed for the entry load
            // that starts at the user's entry date.
            DateTime today = new DateTime(now.Year, now.Month, now.Day);

            bool showMessage = true;
            bool sendmessage = true;
            bool strSessionGuidIsNull = false;
            bool checkZeitgutschrift = false;
            ersteLogin = true;
            using (new Evrolor.Common.WPF.WaitCursor())
            {
                LoadEntrieClass.LoadEntries4User(user, mainWindow, entryDate, today, false, false, false, true, showMessage, sendmessage, strSessionGuidIsNull, ersteLogin, checkZeitgutschrift);
                btnCorrection.IsEnabled = true;
                btnCorrection_Copy.IsEnabled = true;
                spinningAuswertung.StopSpinning();
                // The main window's statistics timer is started after every successful load.
                mainWindow.statsTimer.Start();
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {if (!ZEDesktopInstanceManager.IsConnEmpty())
                {
                    // The attendance overview button becomes usable only when the instance manager
                    // reports a connection.
                    btnUserOverview.IsEnabled = true;
                    btnUserOverview.ToolTip = mainWindow.GetResourceString("TxtAbsenceOverview");
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // Skips the status refresh while the main window is closing.
                if (mainWindow.IsClosing)
                    return;

                // Each time the control becomes visible, the status and entries are reloaded.
                if (this.Visibility == Visibility.Visible)
                {
                    ersteLogin = true;
                    CheckState();
                    ersteLogin = false;
                }
            }
            catch (ApplicationException aex)
            {
                // An ApplicationException from the refresh is shown as a warning under the program
                // title and logged as important; any other exception is only logged.
                MessageBox.Show(aex.Message, mainWindow.GetResourceString("Programtitle"), MessageBoxButton.OK, MessageBoxImage.Warning);
                AppLogManager.Important(aex.Message);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }
        #endregion

        private void btnPendingEntries_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Opens the time table through its bool constructor with true.
                wndTimeTable wnd = new wndTimeTable(true);
                wnd.ShowDialog();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnUserOverview_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                WndAnwesenheitstafel anwesenheitsTafel = new WndAnwesenheitstafel();
                // Opened with Show rather than ShowDialog, so the attendance board stays open
                // beside the main window.
                anwesenheitsTafel.Show();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }
    }
}
