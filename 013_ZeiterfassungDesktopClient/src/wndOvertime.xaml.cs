/*
 * Loads the calendar entry types from the absence management and keeps those that book against
 * overtime. It preselects the entry's own type, or the first type for a new entry. Hours are shown
 * as stored minutes divided by 60 and read back as rounded minutes. On OK, the type, day and a
 * non-negative number of hours are validated and written into the entry object passed in, in
 * place, before CreateOvertimeEntryInUM4 is called with a localised collision text. A returned ID
 * of 0 means the entry was not saved; a message returned by that call is shown either as the
 * reason or as information.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// A new or changed overtime entry of an employee (payout, time off in lieu, credit,
    /// reduction) on a day with its hours and comment, booked through the absence management
    /// (CreateOvertimeEntryInUM4), which checks the rights and may turn it into an application.
    /// </summary>
    public partial class wndOvertime : Window
    {
        private readonly MainWindow mainWindow;
        private readonly CalendarEntry entry;

        /// <summary>A new entry of the employee.</summary>
        public wndOvertime(Mitarbeiter mitarbeiter) : this(new CalendarEntry { UserID = mitarbeiter.ID, EntryStart = DateTime.Today, EntryEnd = DateTime.Today })
        {
        }

        /// <summary>Changes the entry.</summary>
        public wndOvertime(CalendarEntry calEntry)
        {
            InitializeComponent();
            entry = calEntry;
            mainWindow = Application.Current.MainWindow as MainWindow;
            Title += " " + mainWindow.titleVersion;

            // The kinds of entry that book against the overtime account.
            List<CalendarEntryType> arten = SingletonBusinessFacade.Instance.UM4Manager.GetCalendarEntryTypes().Cast<CalendarEntryType>()
                .Where(t => t.IstAusZahlung || t.IsZeAbsenceDays || t.IstGutSchrift || t.IstReduzierung).ToList();
            comboArt.ItemsSource = arten;
            // A new entry (no type, or type ID 0) gets the first kind. An existing entry gets its
            // own kind, or no selection when that kind is not among the filtered kinds, which OK
            // then refuses.
            comboArt.SelectedItem = entry.Type == null || entry.Type.ID == 0 ? arten.FirstOrDefault() : arten.FirstOrDefault(t => t.ID == entry.Type.ID);
            dateTag.SelectedDate = entry.EntryStart.Date;
            // A new entry (ID 0) starts with an empty field. Otherwise minutes become hours with
            // at most two decimals in the current culture, so 90 minutes shows as "1,5" under a
            // German culture or "1.5" under an English one.
            txtStunden.Text = entry.ID == 0 ? "" : (entry.OverTimeMinutes / 60.0).ToString("0.##", CultureInfo.CurrentCulture);
            txtKommentar.Text = entry.Comment;
        }

        private void BtnOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CalendarEntryType art = comboArt.SelectedItem as CalendarEntryType;
                double stunden;
                // Parses in the current culture with NumberStyles.Number. Negative hours are
                // refused, but zero is accepted.
                if (art == null || dateTag.SelectedDate == null || !double.TryParse(txtStunden.Text, NumberStyles.Number, CultureInfo.CurrentCulture, out stunden) || stunden < 0)
                {
                    MessageBox.Show(mainWindow.GetResourceString("MsgInvalidHours"), Title, MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }
                entry.Type = art;
                // A single-day entry: start and end are both the picked day, with the time part
                // cut off.
                entry.EntryStart = dateTag.SelectedDate.Value.Date;
                entry.EntryEnd = dateTag.SelectedDate.Value.Date;
                // Converts hours to whole minutes. For example, 1.25 gives 75, and 0.33 gives
                // 19.8, which rounds to 20.
                entry.OverTimeMinutes = (int)Math.Round(stunden * 60);
                entry.IstOverTimeCustom = true;
                entry.Comment = txtKommentar.Text;

                // The logic layer receives the collision text already localised, keyed by its
                // resource name.
                var resDict = new Dictionary<string, string> { { "DialogUeberstundenEntryCollision", mainWindow.GetResourceString("DialogUeberstundenEntryCollision") } };
                string meldung = "";
                ulong id;
                using (new Evrolor.Common.WPF.WaitCursor())
                {
                    // meldung is passed by ref and may come back filled whether or not the entry
                    // was saved.
                    id = SingletonBusinessFacade.Instance.CreateOvertimeEntryInUM4(entry, resDict, ref meldung);
                }
                // An ID of 0 means not saved. The call's own message is preferred to the generic
                // one.
                if (id == 0)
                {
                    MessageBox.Show(string.IsNullOrEmpty(meldung) ? mainWindow.GetResourceString("MsgOvertimeNotSaved") : meldung, Title, MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }
                // The entry was saved, but the call returned a note, which is shown as information
                // before the dialog closes.
                if (!string.IsNullOrEmpty(meldung))
                    MessageBox.Show(meldung, Title, MessageBoxButton.OK, MessageBoxImage.Information);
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
