/*
 * Lists booking types for currentCustomer, leaving out check-in/out, pause and disabled types, and
 * starts a project time stamp when one is picked. The stamp uses the window's login info, the
 * chosen type, currentProject and the customer ID, with 0 for no customer. Afterwards the main
 * panel is shown, whether or not booking succeeded. Both public fields are set by the preceding
 * panels before this control becomes visible, and the list loads in the visibility handler.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zeiterfassung.DesktopClient
{
    public partial class ucSelectType : UserControl
    {
        private MainWindow mainWindow;
        /// <summary>
        /// Null when the project step was skipped or bypassed.
        /// </summary>
        public TimeTableProject currentProject;
        public Kunde currentCustomer;
        
        public ucSelectType()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        /// <summary>
        /// Called with currentCustomer; a null customer is queried as ID 0.
        /// </summary>
        private void LoadTypes(Kunde aktKunde)
        {
            listTypes.Items.Clear();

            List<TimeTableType> types = null;
            if (SingletonBusinessFacade.Instance != null)
            {
                bool error = true;

                try
                {
                    if (aktKunde != null)
                    {
                        types = SingletonBusinessFacade.Instance.GetTimeTypesActUser((ulong)aktKunde.ID).ToList();
                    }
                    else
                    {
                        types = SingletonBusinessFacade.Instance.GetTimeTypesActUser(0).ToList();
                    }

                    error = false;
                }
                catch { }

                // On failure the query is retried with ID 0. For a null customer this repeats the
                // same call.
                if (error)
                {
                    try
                    {
                        types = SingletonBusinessFacade.Instance.GetTimeTypesActUser(0).ToList();
                    }
                    catch (Exception) { }
                }
            }

            // If both queries threw, types is still null here and is treated as an empty list.
            types = (types ?? new List<TimeTableType>()).OrderBy(t => t.Name).ToList();

            foreach (TimeTableType type in types)
            {
                // Check-in/out and pause types are excluded, so only work types can be started
                // from here.
                if (!type.IsCheckInOut && !type.IsPause && type.IsEnabled)
                {
                    itemSelect item = new itemSelect();

                    item.rectBackground.Fill = new SolidColorBrush(System.Windows.Media.Colors.White);
                    if (type.BackColor.HasValue)
                    {
                        var color = System.Drawing.Color.FromArgb(type.BackColor.Value);
                        var mediaColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                        item.rectBackground.Fill = new SolidColorBrush(mediaColor);
                    }

                    item.txtForeground.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Black);
                    if (type.ForeColor.HasValue)
                    {
                        var color = System.Drawing.Color.FromArgb(type.ForeColor.Value);
                        var mediaColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                        item.txtForeground.Foreground = new SolidColorBrush(mediaColor);
                    }

                    item.txtForeground.Text = type.Name;
                    // The type rides in Tag so the selection handler can pass it to
                    // StartProjectTimeStamp.
                    item.Tag = type;
                    listTypes.Items.Add(item);
                }
            }
        }

        private void listTypes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listTypes.SelectedItem == null)
            {
                return;
            }

            // Zeitbuchung durchführen
            if (SingletonBusinessFacade.Instance != null)
            {
                try
                {
                    // Null customer maps to 0, the same ID the type lookup used.
                    long custID = currentCustomer == null ? 0 : currentCustomer.ID;
                    SingletonBusinessFacade.Instance.StartProjectTimeStamp(mainWindow.loginInfo, (TimeTableType) ((itemSelect) listTypes.SelectedItem).Tag, currentProject, custID);
                }
                catch (Exception ex)
                {
                    // The error is only shown; the panel still returns to main, so the user must
                    // start again.
                    MessageBox.Show(ex.Message);
                }
            }

            mainWindow.ShowPanel(mainWindow.panelMain);
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            mainWindow.ShowPanel(mainWindow.panelMain);
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (Visibility == Visibility.Visible)
            {
                // Uses currentCustomer as it stands when the panel appears, so the fields must be
                // set before ShowPanel.
                LoadTypes(currentCustomer);
            }
        }
    }
}
