/*
 * Shows the logged-in employee's assigned, active customers as name-sorted tiles and routes the
 * choice onward. Picking a customer, or skipping with no customer, opens the project panel if at
 * least one enabled, non-empty project exists for that choice. Otherwise it opens the type panel
 * directly. State is handed over by setting public fields on the target panel before ShowPanel.
 * The list is rebuilt every time the control becomes visible.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Logic;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zeiterfassung.DesktopClient
{
    public partial class ucSelectKunde : UserControl
    {
        /// <summary>
        /// Resolved once in the constructor; an "as" cast leaves it null if the application's main
        /// window is not a MainWindow, and every handler dereferences it.
        /// </summary>
        private MainWindow mainWindow;

        public ucSelectKunde()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        private void LoadCustomer()
        {
            // The list is rebuilt on every show, so clearing first keeps tiles from accumulating
            // across visits.
            listCustomer.Items.Clear();

            Mitarbeiter mitarbeiter = LoginDB.ErmittleEingeloggtenMitarbeiter();
            // The assigned IDs come back as ulong while Kunde.ID is long, hence the cast in the
            // lookup below.
            List<ulong> ids = SingletonBusinessFacade.Instance.ErmittleMitarbeiterZugeordneteKundenID(mitarbeiter.ID);

            List<Kunde> kundenList = null;
            if (SingletonBusinessFacade.Instance != null)
            {
                kundenList = SingletonBusinessFacade.Instance.ErmittleKunden(true);
            }

            List<Kunde> saveKunden = new List<Kunde>();
            // Walking the assigned IDs rather than all customers limits the list to assignments.
            // An ID with no match, a match with ID 0, or an inactive customer is dropped, and a
            // duplicated ID adds the same customer twice.
            foreach (ulong kundenId in ids)
            {
                Kunde kunde = kundenList.Find(x => x.ID == (long)kundenId);
                if (kunde != null && kunde.ID != 0 && kunde.Aktiv)
                {
                    saveKunden.Add(kunde);
                }
            }
            saveKunden = saveKunden.OrderBy(k => k.Bezeichnung).ToList();

            foreach (Kunde kunde in saveKunden)
            {
                itemSelect item = new itemSelect();
                item.rectBackground.Fill = new SolidColorBrush(Colors.White);
                item.txtForeground.Foreground = new SolidColorBrush(Colors.Black);
                item.txtForeground.Text = kunde.Bezeichnung;
                // The Kunde rides in Tag so the selection handler can recover it without another
                // lookup.
                item.Tag = kunde;
                listCustomer.Items.Add(item);
            }
        }

        private void listCustomer_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Clearing the items on reload also raises SelectionChanged with nothing selected,
            // hence the early return.
            if (listCustomer.SelectedItem == null)
            {
                return;
            }

            var item = (itemSelect)listCustomer.SelectedItem;

            var kunde = (Kunde)item.Tag;

            // Same filter ucSelectProject uses when listing, so the project panel is only shown
            // when it will have at least one tile.
            var projekteFuerKundeNichtLeer = SingletonBusinessFacade.Instance.GetTimeProjectsUser(kunde).Any(proj => !proj.IsEmptyProject && proj.IsEnabled);
            if (projekteFuerKundeNichtLeer)
            {
                mainWindow.panelSelectProject.currentCustomer = kunde;
                mainWindow.ShowPanel(mainWindow.panelSelectProject);
            }
            else
            {
                mainWindow.panelSelectType.currentCustomer = kunde;
                // Clearing the project keeps one left over from an earlier pass from being booked
                // with this customer.
                mainWindow.panelSelectType.currentProject = null;
                mainWindow.ShowPanel(mainWindow.panelSelectType);
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            mainWindow.ShowPanel(mainWindow.panelMain);
        }

        /// <summary>
        /// A null customer is passed on, and ucSelectType later books it as customer ID 0.
        /// </summary>
        private void btnSkip_Click(object sender, RoutedEventArgs e)
        {
            // Skip
            var projectsForAllCustomers = SingletonBusinessFacade.Instance.GetTimeProjectsUser(null).Any(proj => !proj.IsEmptyProject && proj.IsEnabled);
            if (projectsForAllCustomers)
            {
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

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // The event fires on both show and hide; only becoming visible reloads.
            if (Visibility == Visibility.Visible)
            {
                LoadCustomer();

                string disableSkip = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_DISABLE_SKIP_SELECTION", true);
                // Skip is hidden only when the parameter is exactly "1"; null, blank or any other
                // value shows it.
                if (!string.IsNullOrWhiteSpace(disableSkip) && disableSkip == "1")
                {
                    // Hide Skip Button
                    btnSkip.Visibility = Visibility.Hidden;
                    // A hidden button still holds its column, so Cancel is widened over both
                    // columns to cover the gap.
                    btnCancel.SetValue(Grid.ColumnSpanProperty, 2);
                }
                else
                {
                    // Show Skip Button
                    btnSkip.Visibility = Visibility.Visible;
                    btnCancel.SetValue(Grid.ColumnSpanProperty, 1);
                }
            }
        }
    }
}
