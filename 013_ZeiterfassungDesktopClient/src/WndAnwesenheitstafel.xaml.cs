/*
 * Shows a tile for each currently employed and active user, refreshes every tile's status once a
 * minute, and lets the list be filtered by name. Window_Loaded builds the tiles, runs a first
 * status update and starts the timer. Timer_Tick repeats that update on the tiles already built.
 * The window closes together with the main window, and it detaches that handler and stops the
 * timer when it closes.
 */
using Evrolor.Zeiterfassung.Logic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using EvroLor.Utils.Data.BL;
using System.Printing;
using System.Windows.Threading;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Interaction logic for WndAnwesenheitstafel.xaml
    /// </summary>
    public partial class WndAnwesenheitstafel : Window
    {
        /// <summary>
        /// Its interval is set in the constructor, but the timer only starts at the end of
        /// Window_Loaded.
        /// </summary>
        public DispatcherTimer timer = new DispatcherTimer();
        MainWindow mainWindow;
        public WndAnwesenheitstafel()
        {
            InitializeComponent();
            // Removed again in OnClosed, so a closed window is not closed a second time when the
            // main window closes.
            App.Current.MainWindow.Closing += MainWindow_Closing;
            mainWindow = App.Current.MainWindow as MainWindow;
            timer.Interval = TimeSpan.FromSeconds(60);
            timer.Tick += Timer_Tick;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                txtErrorMsg.Text = "";
                Title = Title + " " + mainWindow.titleVersion;
                DateTimeOffset now = DateTimeOffset.Now;
                var visibleUsers = SingletonBusinessFacade.Instance.GetVisibleUsers();
                List<Evrolor.Zeiterfassung.Data.User> ZF_User_List = new List<Evrolor.Zeiterfassung.Data.User>();
                foreach (var User in visibleUsers)
                {
                    // A user counts as employed unless now is before the entry date or after the
                    // retirement date; a missing date sets no limit on that side.
                    bool isEmployed = true;
                    if (User.EntryDate.HasValue)
                    {
                        DateTime entryDate = User.EntryDate.Value;
                        // Both dates are read as local times in the current UTC offset. For
                        // example, a retirement date of midnight on some day excludes the user
                        // from any moment after that midnight.
                        DateTimeOffset offsetEntryDate = new DateTimeOffset(entryDate, now.Offset);
                        if (now < offsetEntryDate) { isEmployed = false; }
                    }
                    if (isEmployed)
                    {
                        if (User.RetirementDate.HasValue)
                        {
                            DateTime exitDate = User.RetirementDate.Value;
                            DateTimeOffset offsetExitDate = new DateTimeOffset(exitDate, now.Offset);
                            if (now > offsetExitDate) { isEmployed = false; }
                        }
                    }
                    if (isEmployed) { ZF_User_List.Add(User); }
                }
                // Tiles are added in this order: by org unit name, then by full name.
                ZF_User_List = ZF_User_List.OrderBy(x => x.OrgUnit.Name).ThenBy(x => x.FullName).ToList();
                foreach (var User in ZF_User_List)
                {
                    // Each user is loaded again by ID only to check IsActive; the tile itself is
                    // built from the user in the list.
                    var user = SingletonBusinessFacade.Instance.GetUserByID(User.ID, false, false, true, false, false);
                    if (user.IsActive == true)
                    {
                        itemAbwesenheit absence = new itemAbwesenheit(User);
                        wrapList.Children.Add(absence);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                txtErrorMsg.Text = "Fehler!";
            }

            // A separate try block, so tiles that were already built stay on screen and the timer
            // still starts when the status update fails.
            try
            {
                foreach (itemAbwesenheit item in wrapList.Children)
                {
                    item.UpdateStatus();
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                txtErrorMsg.Text = "Connection Fehler!";
            }
            timer.Start();
        }

        private void MainWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            this.Close();
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            try
            {
                // The timer is stopped during the update, so the next 60 seconds count from the
                // end of this refresh.
                timer.Stop();
                foreach (itemAbwesenheit item in wrapList.Children)
                {
                    item.UpdateStatus();
                }
                timer.Start();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                txtErrorMsg.Text = "Connection Fehler!";
            }
        }

        private void textSearch_TextChanged(object sender, TextChangedEventArgs e)
        {
            // TextChanged can fire during InitializeComponent, before wrapList exists.
            if (!this.IsInitialized)
            {
                return;
            }
            if (String.IsNullOrWhiteSpace(textSearch.Text))
            {
                foreach (itemAbwesenheit item in wrapList.Children)
                {
                    item.Visibility = Visibility.Visible;
                }
            }
            else
            {
                foreach (itemAbwesenheit item in wrapList.Children)
                {
                    // The match ignores case because both strings are lowered, and any substring
                    // of the full name matches.
                    if (item.user.FullName.ToLower().Contains(textSearch.Text.ToLower()))
                    {
                        item.Visibility = Visibility.Visible;
                    }
                    else
                    {
                        item.Visibility = Visibility.Collapsed;
                    }
                }
            }
        }

        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // For example, at width 500 the header text is hidden and the logo stays visible;
            // below 480 both are hidden.
            if (this.ActualWidth < 680)
            {
                TxtWindowheader.Visibility = Visibility.Collapsed;
                if (this.ActualWidth < 480)
                {
                    imgLogo.Visibility = Visibility.Collapsed;
                }
                else
                {
                    imgLogo.Visibility = Visibility.Visible;
                }
            }
            else
            {
                TxtWindowheader.Visibility = Visibility.Visible;
                imgLogo.Visibility = Visibility.Visible;
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        protected override void OnClosed(EventArgs e)
        {
            timer.Stop();
            App.Current.MainWindow.Closing -= MainWindow_Closing;
            base.OnClosed(e);
        }
    }
}
