using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.DesktopClient.Settings
{
    /// <summary>
    /// The frame of the assignment windows of the settings: on the left the items (customers,
    /// projects, employees), on the right the items that can be assigned to the chosen one,
    /// checked when assigned. Saving assigns the newly checked and removes the newly unchecked.
    /// </summary>
    public abstract class ZuordnungFenster<TLinks, TRechts> : Window
    {
        protected readonly MainWindow mainWindow;
        private readonly ListBox listLinks = new ListBox();
        private readonly ListBox listRechts = new ListBox();
        private List<TRechts> zugeordnet = new List<TRechts>();

        protected ZuordnungFenster(string titleKey)
        {
            mainWindow = Application.Current.MainWindow as MainWindow;
            Owner = mainWindow;
            Title = mainWindow.GetResourceString(titleKey) + " " + mainWindow.titleVersion;
            Width = 600;
            Height = 450;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;

            Grid grid = new Grid { Margin = new Thickness(5) };
            grid.ColumnDefinitions.Add(new ColumnDefinition());
            grid.ColumnDefinitions.Add(new ColumnDefinition());
            grid.RowDefinitions.Add(new RowDefinition());
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            listLinks.Margin = new Thickness(0, 0, 5, 0);
            grid.Children.Add(listLinks);
            Grid.SetColumn(listRechts, 1);
            grid.Children.Add(listRechts);
            StackPanel buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 5, 0, 0) };
            Grid.SetRow(buttons, 1);
            Grid.SetColumnSpan(buttons, 2);
            Button btnSave = new Button { Content = mainWindow.GetResourceString("BtnSave"), MinWidth = 80, Margin = new Thickness(0, 0, 5, 0) };
            btnSave.Click += BtnSave_Click;
            Button btnClose = new Button { Content = mainWindow.GetResourceString("BtnClose"), MinWidth = 80, IsCancel = true };
            btnClose.Click += (s, e) => Close();
            buttons.Children.Add(btnSave);
            buttons.Children.Add(btnClose);
            grid.Children.Add(buttons);
            Content = grid;

            listLinks.SelectionChanged += (s, e) => ZeigeZuordnung();
            Loaded += (s, e) =>
            {
                try
                {
                    foreach (TLinks item in Links())
                        listLinks.Items.Add(new ListBoxItem { Content = NameLinks(item), Tag = item });
                }
                catch (Exception ex)
                {
                    AppLogManager.Error(ex);
                    MessageBox.Show(ex.Message);
                }
            };
        }

        protected abstract IEnumerable<TLinks> Links();
        protected abstract string NameLinks(TLinks item);
        protected abstract string NameRechts(TRechts item);
        protected abstract object IdRechts(TRechts item);
        protected abstract List<TRechts> Zugeordnet(TLinks item);
        protected abstract List<TRechts> NichtZugeordnet(TLinks item);
        protected abstract bool Zuordnen(TLinks item, List<TRechts> neu);
        protected abstract bool NichtZuordnen(TLinks item, List<TRechts> entfernt);

        private TLinks Ausgewaehlt
        {
            get { return (TLinks)((ListBoxItem)listLinks.SelectedItem).Tag; }
        }

        private void ZeigeZuordnung()
        {
            listRechts.Items.Clear();
            if (listLinks.SelectedItem == null)
                return;
            try
            {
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

        private void BtnSave_Click(object sender, RoutedEventArgs e)
        {
            if (listLinks.SelectedItem == null)
                return;
            if (!SingletonBusinessFacade.Instance.LoggedUserMayAdminGlobalSettings())
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgUserHasNoPermission"));
                return;
            }
            try
            {
                var vorher = new HashSet<object>(zugeordnet.Select(IdRechts));
                var boxes = listRechts.Items.OfType<CheckBox>().ToList();
                List<TRechts> neu = boxes.Where(c => c.IsChecked == true && !vorher.Contains(IdRechts((TRechts)c.Tag))).Select(c => (TRechts)c.Tag).ToList();
                List<TRechts> entfernt = boxes.Where(c => c.IsChecked != true && vorher.Contains(IdRechts((TRechts)c.Tag))).Select(c => (TRechts)c.Tag).ToList();
                bool ok = true;
                if (neu.Count > 0)
                    ok &= Zuordnen(Ausgewaehlt, neu);
                if (entfernt.Count > 0)
                    ok &= NichtZuordnen(Ausgewaehlt, entfernt);
                MessageBox.Show(mainWindow.GetResourceString(ok ? "DialogEinstellungenMsgSpeicherungErfolgreich" : "TxtError"));
                ZeigeZuordnung();
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(ex.Message);
            }
        }
    }

    /// <summary>The projects of each customer.</summary>
    public class wndKundenProjekte : ZuordnungFenster<Kunde, Projekt>
    {
        public wndKundenProjekte() : base("TitleKundenProjekte") { }
        protected override IEnumerable<Kunde> Links() { return SingletonBusinessFacade.Instance.ErmittleKunden(true).OrderBy(k => k.Bezeichnung); }
        protected override string NameLinks(Kunde item) { return item.Bezeichnung; }
        protected override string NameRechts(Projekt item) { return item.Bezeichnung; }
        protected override object IdRechts(Projekt item) { return item.Id; }
        protected override List<Projekt> Zugeordnet(Kunde item) { return SingletonBusinessFacade.Instance.ErmittleZugeordneteProjekte(item); }
        protected override List<Projekt> NichtZugeordnet(Kunde item) { return SingletonBusinessFacade.Instance.ErmittleNichtZugeordneteProjekte(item); }
        protected override bool Zuordnen(Kunde item, List<Projekt> neu) { return SingletonBusinessFacade.Instance.ProjekteKundenZuordnen(item, neu); }
        protected override bool NichtZuordnen(Kunde item, List<Projekt> entfernt) { return SingletonBusinessFacade.Instance.ProjektKundenNichtZuordnen(item, entfernt); }
    }

    /// <summary>The employees of each project.</summary>
    public class wndProjektMitarbeiter : ZuordnungFenster<Projekt, Mitarbeiter>
    {
        public wndProjektMitarbeiter() : base("TitleProjektMitarbeiter") { }
        protected override IEnumerable<Projekt> Links() { return SingletonBusinessFacade.Instance.ErmittleProjekte().OrderBy(p => p.Bezeichnung); }
        protected override string NameLinks(Projekt item) { return item.Bezeichnung; }
        protected override string NameRechts(Mitarbeiter item) { return item.FullName; }
        protected override object IdRechts(Mitarbeiter item) { return item.ID; }
        protected override List<Mitarbeiter> Zugeordnet(Projekt item) { return SingletonBusinessFacade.Instance.ErmittleZugeordneteMitarbeiter(item); }
        protected override List<Mitarbeiter> NichtZugeordnet(Projekt item) { return SingletonBusinessFacade.Instance.ErmittleNichtZugeordneteMitarbeiter(item); }
        protected override bool Zuordnen(Projekt item, List<Mitarbeiter> neu) { return SingletonBusinessFacade.Instance.MitarbeiterProjektZuordnen(item, neu); }
        protected override bool NichtZuordnen(Projekt item, List<Mitarbeiter> entfernt) { return SingletonBusinessFacade.Instance.MitarbeiterProjektNichtZuordnen(item, entfernt); }
    }

    /// <summary>The activity types of each employee.</summary>
    public class wndMitarbeiterTypen : ZuordnungFenster<Mitarbeiter, Artikel>
    {
        public wndMitarbeiterTypen() : base("TitleMitarbeiterTypen") { }
        protected override IEnumerable<Mitarbeiter> Links() { return SingletonBusinessFacade.Instance.ErmittleMitarbeiter().OrderBy(m => m.FullName); }
        protected override string NameLinks(Mitarbeiter item) { return item.FullName; }
        protected override string NameRechts(Artikel item) { return item.Name; }
        protected override object IdRechts(Artikel item) { return item.ID; }
        protected override List<Artikel> Zugeordnet(Mitarbeiter item) { return SingletonBusinessFacade.Instance.ErmittleMitarbeiterZugeordneteTypen(item); }
        protected override List<Artikel> NichtZugeordnet(Mitarbeiter item) { return SingletonBusinessFacade.Instance.ErmittleMitarbeiterNichtZugeordneteTypen(item); }
        protected override bool Zuordnen(Mitarbeiter item, List<Artikel> neu) { return SingletonBusinessFacade.Instance.TypenMitarbeiterZuordnen(item, neu); }
        protected override bool NichtZuordnen(Mitarbeiter item, List<Artikel> entfernt) { return SingletonBusinessFacade.Instance.MitarbeiterTypenNichtZuordnen(item, entfernt); }
    }
}
