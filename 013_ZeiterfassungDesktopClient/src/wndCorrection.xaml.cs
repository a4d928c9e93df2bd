/*
 * The window is set up after construction and before ShowDialog by one of the three public calls,
 * which sets the mode and fills the fields. For existing entries, ShowEntry fetches the employee
 * and locks the type and start/end choice; deletion also locks the date and time. On OK, a
 * deletion goes straight to RemoveTimeStamp. Edit and New first combine the date with a parsed
 * hour:minute time into a local DateTimeOffset, then call EditTimeStamp or SetManualTimeStamp with
 * the comment. DialogResult true tells the caller to reload; any exception is logged and shown,
 * and the window stays open.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Corrects one time entry: moves it to another time (EditTimestamp), adds a manual entry
    /// (NewTimestamp) or deletes it (DeleteTimestamp), each with a comment. When the logged-in
    /// user may not decide the change himself, the logic layer stores it as a request.
    /// </summary>
    public partial class wndCorrection : Window
    {
        /// <summary>
        /// Until one of the public methods sets the mode, the field holds Edit, the enum's default
        /// value.
        /// </summary>
        private enum Mode { Edit, New, Delete }

        private MainWindow mainWindow;
        private Mode mode;
        /// <summary>
        /// Set only for Edit and Delete; it stays null in New mode, where user is set instead.
        /// </summary>
        private TimeTableEntry entry;
        /// <summary>
        /// In Edit and Delete it is looked up from the entry and may be null; in New it is the
        /// employee passed in and becomes the request's UserID.
        /// </summary>
        private User user;

        public wndCorrection()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        /// <summary>Shows the entry for a new time.</summary>
        public void EditTimestamp(TimeTableEntry timestamp)
        {
            mode = Mode.Edit;
            entry = timestamp;
            ShowEntry();
        }

        /// <summary>Shows the entry for its deletion; only the comment can be entered.</summary>
        public void DeleteTimestamp(TimeTableEntry timestamp)
        {
            mode = Mode.Delete;
            entry = timestamp;
            ShowEntry();
            dateEntry.IsEnabled = false;
            txtTime.IsEnabled = false;
            btnOk.Content = mainWindow.GetResourceString("BtnDeleteEntry");
        }

        /// <summary>A new manual entry of the employee on the day.</summary>
        public void NewTimestamp(User employee, DateTime day)
        {
            mode = Mode.New;
            user = employee;
            txtEmployee.Text = employee.FullName;
            // Offers only types that are enabled or are check-in/out types; the first one becomes
            // the default.
            comboType.ItemsSource = SingletonBusinessFacade.Instance.GetAvailableTimeTypes(employee.ID, 0).Where(t => t.IsEnabled || t.IsCheckInOut).ToList();
            comboType.SelectedIndex = 0;
            dateEntry.SelectedDate = day;
            // Defaults to the current time in the 24-hour HH:mm form that the OK handler parses
            // back.
            txtTime.Text = DateTime.Now.ToString("HH:mm");
        }

        private void ShowEntry()
        {
            // The entry carries only the user ID, so the user is fetched here; the
            // null-conditional keeps a missing user from throwing.
            user = SingletonBusinessFacade.Instance.GetUserByID(entry.UserID);
            txtEmployee.Text = user?.FullName;
            // The combo holds only the entry's own type so that it can display it. The type and
            // the start/end radios are locked because an existing entry can only change its time.
            comboType.ItemsSource = new[] { entry.Type };
            comboType.SelectedIndex = 0;
            comboType.IsEnabled = false;
            radioStart.IsChecked = entry.IsStart;
            radioEnd.IsChecked = !entry.IsStart;
            radioStart.IsEnabled = false;
            radioEnd.IsEnabled = false;
            // Shown in local time, which matches how the OK handler builds the new value.
            dateEntry.SelectedDate = entry.TimeStamp.LocalDateTime.Date;
            txtTime.Text = entry.TimeStamp.LocalDateTime.ToString("HH:mm");
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                LoginInfo session = mainWindow.loginInfo;
                if (mode == Mode.Delete)
                {
                    // A deletion needs no valid time, so it is handled before the parsing below.
                    SingletonBusinessFacade.Instance.RemoveTimeStamp(session, entry.ID, txtComment.Text);
                    DialogResult = true;
                    return;
                }

                TimeSpan time;
                // Accepts one- or two-digit hours with two-digit minutes, such as "7:05" or
                // "07:05"; a missing date or an unparsable time keeps the window open.
                if (dateEntry.SelectedDate == null || !TimeSpan.TryParseExact(txtTime.Text, new[] { @"h\:mm", @"hh\:mm" }, CultureInfo.InvariantCulture, out time))
                {
                    MessageBox.Show(mainWindow.GetResourceString("MsgInvalidTime"), Title, MessageBoxButton.OK, MessageBoxImage.Warning);
                    txtTime.Focus();
                    return;
                }
                // The combined DateTime is not marked as UTC, so the constructor treats it as
                // local time and uses the machine's offset for that date.
                DateTimeOffset value = new DateTimeOffset(dateEntry.SelectedDate.Value.Date + time);

                if (mode == Mode.Edit)
                {
                    SingletonBusinessFacade.Instance.EditTimeStamp(session, entry.ID, value, txtComment.Text);
                }
                else
                {
                    // Only New mode reaches this point; without a selected type the window stays
                    // open and shows no message.
                    TimeTableType type = comboType.SelectedItem as TimeTableType;
                    if (type == null)
                        return;
                    // IsStart comes from the start radio. The comment goes into the request and is
                    // also passed to the facade separately.
                    TimeTableEntryRequest request = new TimeTableEntryRequest
                    {
                        UserID = user.ID,
                        TypeID = type.ID,
                        TimeStamp = value,
                        IsStart = radioStart.IsChecked == true,
                        Comment = txtComment.Text
                    };
                    SingletonBusinessFacade.Instance.SetManualTimeStamp(session, request, txtComment.Text);
                }
                // Set only after the facade call has returned. Setting it closes the dialog, and
                // the caller reloads when it is true.
                DialogResult = true;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message, mainWindow.GetResourceString("TxtError"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
