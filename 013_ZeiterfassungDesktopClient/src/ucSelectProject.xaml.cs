/*
 * Lists the enabled, non-empty projects for the customer in currentCustomer, each coloured from
 * its own back and fore colours and sorted by name. Choosing a project, or skipping, passes the
 * customer and project, or null, to the type panel. currentCustomer must be set before the control
 * becomes visible, because loading happens in the visibility handler. If the user-specific project
 * query throws, the parameterless GetTimeProjects call is tried instead, and any exception from
 * either is swallowed.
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
    public partial class ucSelectProject : UserControl
    {
        private MainWindow mainWindow;
        /// <summary>
        /// Set by ucSelectKunde before this panel is shown; null when the customer step was
        /// skipped.
        /// </summary>
        public Kunde currentCustomer;

        public ucSelectProject()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
        }

        private void LoadProjects()
        {
            listProjects.Items.Clear();

            List<TimeTableProject> projects = null;
            if (SingletonBusinessFacade.Instance != null)
            {
                // Stays true only if the first query throws, which triggers the fallback query
                // below.
                bool error = true;

                try
                {
                    projects = SingletonBusinessFacade.Instance.GetTimeProjectsUser(currentCustomer).ToList();
                    error = false;
                }
                catch (Exception) { }

                if (error)
                {
                    try
                    {
                        projects = SingletonBusinessFacade.Instance.GetTimeProjects().ToList();
                    }
                    catch (Exception) { }
                }
            }

            // If both queries threw, projects is still null here and an empty list is shown.
            projects = (projects ?? new List<TimeTableProject>()).OrderBy(p => p.Name).ToList();

            foreach (TimeTableProject project in projects)
            {
                // Matches the check ucSelectKunde used to decide whether to come here at all.
                if (!project.IsEmptyProject && project.IsEnabled)
                {
                    itemSelect item = new itemSelect();

                    item.rectBackground.Fill = new SolidColorBrush(Colors.White);
                    if (project.BackColor.HasValue)
                    {
                        // The int is read as packed ARGB: 0xFF336699 gives A 255, R 0x33, G 0x66,
                        // B 0x99, while 0x00FF0000 has alpha 0 and paints fully transparent.
                        var color = System.Drawing.Color.FromArgb(project.BackColor.Value);
                        var mediaColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                        item.rectBackground.Fill = new SolidColorBrush(mediaColor);
                    }

                    item.txtForeground.Foreground = new SolidColorBrush(Colors.Black);
                    // Text stays black unless the project carries its own fore colour.
                    if (project.ForeColor.HasValue)
                    {
                        var color = System.Drawing.Color.FromArgb(project.ForeColor.Value);
                        var mediaColor = System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
                        item.txtForeground.Foreground = new SolidColorBrush(mediaColor);
                    }

                    item.txtForeground.Text = project.Name;
                    // The project rides in Tag so the selection handler can hand it to
                    // ucSelectType.
                    item.Tag = project;
                    listProjects.Items.Add(item);
                }
            }
        }

        private void listProjects_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (listProjects.SelectedItem == null)
            {
                return;
            }

            // The customer is forwarded as well, since the type panel books against it.
            mainWindow.panelSelectType.currentCustomer = currentCustomer;
            mainWindow.panelSelectType.currentProject = (TimeTableProject)((itemSelect)listProjects.SelectedItem).Tag;
            mainWindow.ShowPanel(mainWindow.panelSelectType);
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            mainWindow.ShowPanel(mainWindow.panelMain);
        }

        private void btnSkip_Click(object sender, RoutedEventArgs e)
        {
            // Skip
            mainWindow.panelSelectType.currentCustomer = currentCustomer;
            // Null project means the booking is made without a project.
            mainWindow.panelSelectType.currentProject = null;
            mainWindow.ShowPanel(mainWindow.panelSelectType);
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (Visibility == Visibility.Visible)
            {
                LoadProjects();

                // Same global parameter as the customer panel, so Skip is shown or hidden on both
                // steps alike.
                string disableSkip = SingletonBusinessFacade.Instance.UM4Manager.GetGlobalParameter("ZE_DISABLE_SKIP_SELECTION", true);
                if (!string.IsNullOrWhiteSpace(disableSkip) && disableSkip == "1")
                {
                    // Hide Skip Button
                    btnSkip.Visibility = Visibility.Hidden;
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
