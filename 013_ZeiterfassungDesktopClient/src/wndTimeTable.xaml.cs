/*
 * Works in one of two modes fixed at construction. Normally it shows one employee's entries for a
 * period. In pending mode it hides the filters and editing buttons and lists the open requests
 * instead. In normal mode, Window_Loaded takes the employee and month from the link override
 * fields, or else the logged-in user and today. While the controls are filled, settingPeriod keeps
 * their change handlers from loading, so the list is loaded exactly once. After that, every
 * filter, period or employee change reloads through LoadEntries, which lets LoadEntrieClass check
 * the entries and then reads its CurrentListEntries. Selecting a row enables buttons according to
 * the entry and the user's rights, and lists the entry's messages. Edits open wndCorrection
 * dialogs and reload on success, and decisions go through HyperlinkHandler.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Zeiterfassung.DesktopClient.Common;
using Zeiterfassung.DesktopClient.GuiLogic;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// The time table: the entries of an employee in a period, checked for errors
    /// (LoadEntrieClass), with corrections, deletions, decisions on requests and the messages of
    /// an entry with their links. With pending set it lists the requests that await the
    /// logged-in user's decision instead.
    /// </summary>
    public partial class wndTimeTable : Window
    {
        private MainWindow mainWindow;
        /// <summary>
        /// Fixed by the constructor. Window_Loaded and LoadEntries both branch on it, so a window
        /// never switches modes.
        /// </summary>
        private readonly bool pending;
        /// <summary>Set while the period controls are set in code, so that they load only once.</summary>
        private bool settingPeriod;

        /// <summary>The error filter is on (as checkFilterError).</summary>
        public bool filterCheck;
        /// <summary>Opened from the warning button: the errors are checked anew.</summary>
        public bool warningClick;

        /// <summary>The employee whose entries are shown.</summary>
        public User selectedtUser;
        /// <summary>The employees of comboUser.</summary>
        public List<LoginUser> availableUser = new List<LoginUser>();

        /// <summary>Set by a link: employee, day and entry to show when the window opens.</summary>
        public User overrideUserOnLoad;
        public DateTimeOffset? overrideDateOnLoad;
        /// <summary>
        /// After the first load, the row with this entry ID is selected and scrolled into view; the
        /// value is ignored when no listed row matches.
        /// </summary>
        public long? overrideEntryIdOnLoad;

        /// <summary>
        /// The parameterless constructor opens the normal time table, not the pending list.
        /// </summary>
        public wndTimeTable() : this(false)
        {
        }

        public wndTimeTable(bool pending)
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
            this.pending = pending;
            // Owned only when the main window exists and is visible, so the table is kept above it
            // and closed with it. A caller can still set Owner after construction.
            if (Owner == null && mainWindow != null && mainWindow.IsVisible)
                Owner = mainWindow;
            // The current culture's month names, twelve of them, taken from the thirteen-entry
            // array. Combo index i stands for month i+1, which SetMonth and
            // comboMonth_SelectionChanged rely on.
            string[] months = CultureInfo.CurrentCulture.DateTimeFormat.MonthNames;
            for (int i = 0; i < 12; i++)
                comboMonth.Items.Add(months[i]);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Title = Title + " " + mainWindow.titleVersion;
                if (pending)
                {
                    // Approve and reject stay visible, since deciding is all this mode is for. The
                    // method returns before the period setup, so the date pickers and the employee
                    // combo stay unset.
                    panelFilter.Visibility = Visibility.Collapsed;
                    panelChecks.Visibility = Visibility.Collapsed;
                    btnNew.Visibility = Visibility.Collapsed;
                    btnEdit.Visibility = Visibility.Collapsed;
                    btnDelete.Visibility = Visibility.Collapsed;
                    btnEvaluations.Visibility = Visibility.Collapsed;
                    btnPayments.Visibility = Visibility.Collapsed;
                    LoadPendingActions();
                    return;
                }

                // Either a caller setting filterCheck before the window is shown, or the checkbox
                // state from XAML, turns the filter on; the checkbox is then synced to the result.
                filterCheck = filterCheck || checkFilterError.IsChecked == true;
                checkFilterError.IsChecked = filterCheck;

                // Only the year and month of this day matter, through SetMonth.
                DateTimeOffset day = overrideDateOnLoad ?? DateTimeOffset.Now;
                selectedtUser = overrideUserOnLoad ?? mainWindow.loginInfo.LoggedUser;

                // SetMonth and FillUsers change controls whose handlers would each call
                // LoadEntries; the flag makes those handlers return, so only the load below runs.
                settingPeriod = true;
                SetMonth(day.DateTime);
                FillUsers();
                settingPeriod = false;

                // With false, the errors are checked anew instead of being taken from the local
                // error cache.
                LoadEntries(false);

                if (overrideEntryIdOnLoad.HasValue)
                {
                    // Rows are matched by EntryID. LoadEntries has just set ItemsSource, so Items
                    // holds EntryListItemObject rows.
                    var row = listEntries.Items.OfType<EntryListItemObject>().FirstOrDefault(r => r.EntryID == overrideEntryIdOnLoad.Value);
                    if (row != null)
                    {
                        listEntries.SelectedItem = row;
                        listEntries.ScrollIntoView(row);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message, mainWindow.GetResourceString("TxtError"), MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        #region Period and employee

        private void SetMonth(DateTime day)
        {
            // The month index is 0-based. For a day in March the index is 2, start is the 1st, and
            // end is the 1st of April minus one day, the 31st; a leap-year February ends on the
            // 29th.
            comboMonth.SelectedIndex = day.Month - 1;
            dateStart.SelectedDate = new DateTime(day.Year, day.Month, 1);
            dateEnd.SelectedDate = new DateTime(day.Year, day.Month, 1).AddMonths(1).AddDays(-1);
        }

        /// <summary>The employees the logged-in user may see, with the shown one selected.</summary>
        private void FillUsers()
        {
            // Detached so that replacing ItemsSource and SelectedItem does not trigger a reload;
            // it is attached again at the end.
            comboUser.SelectionChanged -= comboUser_SelectionChanged;
            // Which employees may be seen is judged at the period's start date, or today when no
            // start is set.
            availableUser = LoginUserManager.CanViewUserList(dateStart.SelectedDate ?? DateTime.Today);
            if (!availableUser.Any(u => u.UserId == selectedtUser.ID))
            {
                // The user himself may always see his own entries.
                availableUser.Insert(0, new LoginUser { UserId = selectedtUser.ID, Firstname = selectedtUser.FirstName, Surname = selectedtUser.SurName });
            }
            comboUser.ItemsSource = availableUser;
            // First cannot fail here, because the shown employee was inserted above when missing.
            comboUser.SelectedItem = availableUser.First(u => u.UserId == selectedtUser.ID);
            comboUser.SelectionChanged += comboUser_SelectionChanged;
        }

        public void comboUser_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            LoginUser item = comboUser.SelectedItem as LoginUser;
            if (item == null || settingPeriod)
                return;
            // The combo holds LoginUser items, so the full User is fetched by ID before loading.
            selectedtUser = SingletonBusinessFacade.Instance.GetUserByID(item.UserId, false, false, true);
            LoadEntries(false);
        }

        public void comboMonth_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (settingPeriod || comboMonth.SelectedIndex < 0)
                return;
            // Keeps the year of the current start date and takes the month from the combo. For
            // example, index 10 gives November of that year.
            int year = (dateStart.SelectedDate ?? DateTime.Today).Year;
            settingPeriod = true;
            // Guarded so that setting the two date pickers does not reload twice; the single load
            // follows below.
            SetMonth(new DateTime(year, comboMonth.SelectedIndex + 1, 1));
            settingPeriod = false;
            LoadEntries(false);
        }

        /// <summary>
        /// Only the explicit period change reloads; the month combo is not adjusted to a
        /// hand-picked start date.
        /// </summary>
        public void dateStart_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            if (settingPeriod)
                return;
            LoadEntries(false);
        }

        public void dateEnd_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            if (settingPeriod)
                return;
            LoadEntries(false);
        }

        public void checkFilterError_Click(object sender, RoutedEventArgs e)
        {
            // LoadEntries reads the field, not the checkbox, so the state is copied here first.
            filterCheck = checkFilterError.IsChecked == true;
            LoadEntries(false);
        }

        private void checkFilter_Click(object sender, RoutedEventArgs e)
        {
            LoadEntries(false);
        }

        #endregion

        #region Loading

        /// <summary>
        /// Loads and checks the entries of the shown employee and period; with onlyFromLocalCache
        /// the errors come from the local error cache where it covers the period.
        /// </summary>
        public void LoadEntries(bool onlyFromLocalCache)
        {
            if (pending)
            {
                LoadPendingActions();
                return;
            }
            // Nothing is loaded until an employee and both dates are set, which Window_Loaded
            // ensures before its first call.
            if (selectedtUser == null || dateStart.SelectedDate == null || dateEnd.SelectedDate == null)
                return;

            using (new Evrolor.Common.WPF.WaitCursor())
            {
                DateTime start = dateStart.SelectedDate.Value.Date;
                DateTime end = dateEnd.SelectedDate.Value.Date;
                // The outcome arrives in two ways: a failure comes back as a returned exception
                // instead of being thrown, and the rows are left in the static CurrentListEntries,
                // which is read below.
                Exception ex = LoadEntrieClass.LoadEntries4User(selectedtUser, mainWindow, start, end, false,
                    checkFilterProjects.IsChecked == true, checkFilterRequest.IsChecked == true, filterCheck,
                    onlyFromLocalCache, false, warningClick, false, false);
                // A one-shot flag: after the first load following a warning-button opening, later
                // reloads no longer force a new check.
                warningClick = false;
                if (ex != null)
                    MessageBox.Show(ex.Message, mainWindow.GetResourceString("TxtError"), MessageBoxButton.OK, MessageBoxImage.Error);

                // Rows are sorted by time. Any error shown above does not stop the list from being
                // filled with whatever was loaded.
                listEntries.ItemsSource = LoadEntrieClass.CurrentListEntries.OrderBy(r => r.Time).ToList();
            }

            // New is allowed with edit rights on the employee or for the user's own entries. Edit,
            // Delete, Approve and Reject are set per row in UpdateButtons.
            bool mayEdit = SingletonBusinessFacade.Instance.LoggedUserMayEditTimeStampsOfUser(selectedtUser.ID);
            btnNew.IsEnabled = mayEdit || selectedtUser.ID == mainWindow.loginInfo.LoggedUser.ID;
            UpdateButtons();
        }

        /// <summary>The requests (corrections, deletions, manual entries) that the logged-in user may decide.</summary>
        private void LoadPendingActions()
        {
            // Time falls back from the requested new value, to the entry's current time stamp, to
            // when the request was made. Entry and target may be null, hence the null-conditional
            // accesses.
            var rows = new List<EntryListItemObject>();
            using (new Evrolor.Common.WPF.WaitCursor())
            {
                foreach (TimeTableAction action in SingletonBusinessFacade.Instance.GetPendingTimeTableActionsForApproval())
                {
                    TimeTableEntry entry = SingletonBusinessFacade.Instance.GetTimeStampByID(action.TimeTableEntryID);
                    User target = SingletonBusinessFacade.Instance.GetUserByID(action.TargetUserID);
                    rows.Add(new EntryListItemObject
                    {
                        Entry = entry,
                        TimeStampID = action.TimeTableEntryID,
                        Action = action,
                        ActionState = action.ActionState,
                        Time = action.NewEntryValue ?? entry?.TimeStamp ?? action.ActionInitiatedTimeStamp,
                        EmployeeName = target?.FullName,
                        UserID = action.TargetUserID,
                        TypeName = entry?.Type?.Name,
                        ActionInfo = action.ActionType.ToString(),
                        CorrectionInfo = action.Comment
                    });
                }
            }
            listEntries.ItemsSource = rows.OrderBy(r => r.Time).ToList();
            UpdateButtons();
        }

        #endregion

        #region Entries

        private EntryListItemObject SelectedRow
        {
            // Null when nothing is selected.
            get { return listEntries.SelectedItem as EntryListItemObject; }
        }

        /// <summary>The open request of the selected row: its own (pending list) or the entry's latest pending one.</summary>
        private TimeTableAction SelectedPendingAction()
        {
            EntryListItemObject row = SelectedRow;
            if (row == null)
                return null;
            // Rows of the pending list carry their own action. Entry rows ask LoadEntrieClass for
            // the entry's pending action.
            if (row.Action != null && row.Action.ActionState == TimeTableActionStates.Pending)
                return row.Action;
            if (row.EntryID.HasValue)
                return LoadEntrieClass.GetTimePendingAction(row.EntryID.Value);
            return null;
        }

        private void UpdateButtons()
        {
            EntryListItemObject row = SelectedRow;
            // Only an EntryID above 0 counts as an entry for Edit and Delete.
            bool hasEntry = row != null && row.EntryID.HasValue && row.EntryID.Value > 0;
            btnEdit.IsEnabled = hasEntry;
            btnDelete.IsEnabled = hasEntry;
            // Looked up only when the row has an entry or an action of its own. Both decision
            // buttons require the user's right to decide that action type for the target employee.
            TimeTableAction action = hasEntry || row?.Action != null ? SelectedPendingAction() : null;
            bool mayDecide = action != null && SingletonBusinessFacade.Instance.LoggedUserMayDecideAction(action.ActionType, action.TargetUserID);
            btnApprove.IsEnabled = mayDecide;
            btnReject.IsEnabled = mayDecide;
        }

        private void listEntries_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                UpdateButtons();
                ShowMessages();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void listEntries_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Double-click does nothing in pending mode; otherwise it acts like Edit, and only
            // while Edit is enabled.
            if (!pending && btnEdit.IsEnabled)
                btnEdit_Click(sender, e);
        }

        private void btnNew_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                wndCorrection wnd = new wndCorrection { Owner = this };
                // The new entry's default day is the selected row's date, else the period start,
                // else today.
                wnd.NewTimestamp(selectedtUser, SelectedRow?.Time.Date ?? dateStart.SelectedDate ?? DateTime.Today);
                if (wnd.ShowDialog() == true)
                    LoadEntries(false);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }

        private void btnEdit_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                EntryListItemObject row = SelectedRow;
                if (row?.EntryID == null)
                    return;
                wndCorrection wnd = new wndCorrection { Owner = this };
                // The entry is fetched anew by ID rather than taken from the row, so the dialog
                // starts from the stored data.
                wnd.EditTimestamp(SingletonBusinessFacade.Instance.GetTimeStampByID(row.EntryID.Value));
                if (wnd.ShowDialog() == true)
                    LoadEntries(false);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>Deletes the entry, or asks for its deletion when the user may not decide it himself.</summary>
        private void btnDelete_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                EntryListItemObject row = SelectedRow;
                if (row?.EntryID == null)
                    return;
                wndCorrection wnd = new wndCorrection { Owner = this };
                wnd.DeleteTimestamp(SingletonBusinessFacade.Instance.GetTimeStampByID(row.EntryID.Value));
                // Reloads only on a positive dialog result, covering both a deletion and a stored
                // deletion request.
                if (wnd.ShowDialog() == true)
                    LoadEntries(false);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }

        private void btnApprove_Click(object sender, RoutedEventArgs e)
        {
            // Approve and reject pass the same decision values that a message link carries.
            Decide(HyperlinkAction.App);
        }

        private void btnReject_Click(object sender, RoutedEventArgs e)
        {
            Decide(HyperlinkAction.Thumb_Down);
        }

        /// <summary>
        /// Approves or rejects the selected request the way a message link does (which then
        /// reloads the open time tables).
        /// </summary>
        private void Decide(HyperlinkAction decision)
        {
            try
            {
                TimeTableAction action = SelectedPendingAction();
                if (action == null)
                    return;
                // The decision is made on the action's ID, not on the entry's.
                HyperlinkHandler.NavigateAction(action.ID, decision);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }

        private void btnEvaluations_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                wndAuswertungen wnd = new wndAuswertungen { Owner = this };
                wnd.ShowDialog();
                // Reloads right after the evaluations close, using errors from the local cache
                // where it covers the period instead of a new check.
                LoadEntries(true);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnPayments_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The payments overview receives the shown employee's ID as ulong.
                WndZahlungsuebersicht wnd = new WndZahlungsuebersicht((ulong)selectedtUser.ID) { Owner = this };
                wnd.ShowDialog();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        #endregion

        #region Messages

        /// <summary>
        /// The messages about the selected entry, each with the links to what it is about: the
        /// request (show, approve, reject), the entry, the employee's day.
        /// </summary>
        private void ShowMessages()
        {
            // Cleared first, so a row without a real entry, that is one with an ID of 0 or less,
            // leaves the list empty.
            listMessages.Items.Clear();
            EntryListItemObject row = SelectedRow;
            if (row?.EntryID == null || row.EntryID.Value <= 0)
                return;
            foreach (TimeTableMessage message in ZeittabelleGuiService.NachrichtenDesEintrags(row.Entry))
            {
                TextBlock text = new TextBlock { TextWrapping = TextWrapping.Wrap };
                // Shows the date in local time in the general short format ("g"), then the subject
                // and text; the links follow in the same TextBlock.
                text.Inlines.Add(new Run(message.CreationDate.LocalDateTime.ToString("g") + "  " + message.MessageSubject + ": " + message.MessageText + "  "));
                foreach (KeyValuePair<string, Uri> link in ZeittabelleGuiService.Verweise(message))
                    AddLink(text, link.Key, link.Value);
                listMessages.Items.Add(text);
            }
        }

        private void AddLink(TextBlock text, string resourceKey, Uri uri)
        {
            // The link text is the localised resource named by the key, and the URI is the link's
            // target.
            Hyperlink link = new Hyperlink(new Run(mainWindow.GetResourceString(resourceKey))) { NavigateUri = uri };
            // Navigation is handled in code, so the URI goes to HyperlinkHandler. A failure is
            // logged and shown without leaving the window.
            link.RequestNavigate += (s, e) =>
            {
                try
                {
                    HyperlinkHandler.Navigate(e.Uri);
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    MessageBox.Show(ex.Message);
                }
                // Marked handled even after a failure, so the event goes no further.
                e.Handled = true;
            };
            text.Inlines.Add(link);
            // Two spaces separate consecutive links.
            text.Inlines.Add(new Run("  "));
        }

        #endregion
    }
}
