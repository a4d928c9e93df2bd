/*
 * Puts the left and right lists of an assignment window on a set of delegates that the caller
 * fills in. When the window loads, the left list fills from Links. Each change of selection
 * rebuilds the right list as check boxes: first the assigned items (checked), then the unassigned
 * ones. The assigned items are also remembered as a snapshot. Save compares the check boxes with
 * that snapshot by IdRechts, passes the differences to Zuordnen and NichtZuordnen, and then
 * reloads the right list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>
    /// The logic that the assignment windows of the settings share (wndKundenProjekte,
    /// wndProjektMitarbeiter, wndMitarbeiterTypen): their left list holds the items (customers,
    /// projects, employees), their right list the items that can be assigned to the chosen one,
    /// checked when assigned. Saving assigns the newly checked and removes the newly unchecked.
    /// </summary>
    public class Zuordnung<TLinks, TRechts>
    {
        public Func<IEnumerable<TLinks>> Links;
        public Func<TLinks, string> NameLinks;
        public Func<TRechts, string> NameRechts;
        /// <summary>
        /// The key that matches a check box against the snapshot; HashSet&lt;object&gt; uses
        /// default equality, so boxed numeric ids compare by value.
        /// </summary>
        public Func<TRechts, object> IdRechts;
        public Func<TLinks, List<TRechts>> Zugeordnet;
        public Func<TLinks, List<TRechts>> NichtZugeordnet;
        public Func<TLinks, List<TRechts>, bool> Zuordnen;
        public Func<TLinks, List<TRechts>, bool> NichtZuordnen;

        private readonly ListBox listLinks;
        private readonly ListBox listRechts;
        /// <summary>
        /// The assigned items as last loaded by ZeigeZuordnung; Speichern diffs against this, and
        /// it starts empty.
        /// </summary>
        private List<TRechts> zugeordnet = new List<TRechts>();

        /// <summary>
        /// Takes over the window's lists and save button; the window, owned by the main window,
        /// fills its left list when loaded.
        /// </summary>
        public Zuordnung(Window fenster, ListBox listLinks, ListBox listRechts, Button btnSave)
        {
            this.listLinks = listLinks;
            this.listRechts = listRechts;
            // Precondition: the application's main window is the MainWindow, whose version goes
            // into the title on the next lines.
            MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
            fenster.Owner = mainWindow;
            fenster.Title += " " + mainWindow.titleVersion;
            // The delegates are set by the caller's object initializer after this constructor
            // returns; Loaded fires only later, when the window is shown, so they are set by then.
            fenster.Loaded += (s, e) => LadeLinks();
            listLinks.SelectionChanged += (s, e) => ZeigeZuordnung();
            btnSave.Click += (s, e) => Speichern();
        }

        private TLinks Ausgewaehlt
        {
            // Valid only while the left list has a selection; both callers check SelectedItem
            // first.
            get { return (TLinks)((ListBoxItem)listLinks.SelectedItem).Tag; }
        }

        private void LadeLinks()
        {
            try
            {
                // On an exception the items added so far stay in the list and the error is shown.
                foreach (TLinks item in Links())
                    listLinks.Items.Add(new ListBoxItem { Content = NameLinks(item), Tag = item });
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>Fills the right list for the item chosen on the left.</summary>
        private void ZeigeZuordnung()
        {
            // Cleared before the null check, so losing the selection leaves the right list empty.
            listRechts.Items.Clear();
            if (listLinks.SelectedItem == null)
                return;
            try
            {
                // A null result counts as no assignments, which keeps the snapshot non-null for
                // Speichern.
                zugeordnet = Zugeordnet(Ausgewaehlt) ?? new List<TRechts>();
                foreach (TRechts item in zugeordnet)
                    listRechts.Items.Add(new CheckBox { Content = NameRechts(item), Tag = item, IsChecked = true });
                foreach (TRechts item in NichtZugeordnet(Ausgewaehlt) ?? new List<TRechts>())
                    listRechts.Items.Add(new CheckBox { Content = NameRechts(item), Tag = item, IsChecked = false });
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }

        private void Speichern()
        {
            if (listLinks.SelectedItem == null)
                return;
            MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
            // The permission is checked before anything is diffed, so without it no change reaches
            // the delegates.
            if (!SingletonBusinessFacade.Instance.LoggedUserMayAdminGlobalSettings())
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgUserHasNoPermission"));
                return;
            }
            try
            {
                // Example: snapshot ids {1, 2}; box 1 checked, box 2 unchecked, box 3 checked;
                // then neu is [3] and entfernt is [2], and box 1 is left alone.
                var vorher = new HashSet<object>(zugeordnet.Select(IdRechts));
                var boxes = listRechts.Items.OfType<CheckBox>().ToList();
                List<TRechts> neu = boxes.Where(c => c.IsChecked == true && !vorher.Contains(IdRechts((TRechts)c.Tag))).Select(c => (TRechts)c.Tag).ToList();
                // IsChecked != true also catches a null (indeterminate) state and treats it as
                // unchecked.
                List<TRechts> entfernt = boxes.Where(c => c.IsChecked != true && vorher.Contains(IdRechts((TRechts)c.Tag))).Select(c => (TRechts)c.Tag).ToList();
                // Each delegate runs only when its list is non-empty; the removal runs even after
                // a failed assignment, and either false result shows the error text.
                bool ok = true;
                if (neu.Count > 0)
                    ok &= Zuordnen(Ausgewaehlt, neu);
                if (entfernt.Count > 0)
                    ok &= NichtZuordnen(Ausgewaehlt, entfernt);
                MessageBox.Show(mainWindow.GetResourceString(ok ? "DialogEinstellungenMsgSpeicherungErfolgreich" : "TxtError"));
                // Reloading refreshes the snapshot, so the next save diffs against the stored
                // state.
                ZeigeZuordnung();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }
    }
}
