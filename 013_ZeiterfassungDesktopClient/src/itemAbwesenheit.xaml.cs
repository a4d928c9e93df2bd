using System.Windows.Controls;
using System.Windows.Media;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// One employee's tile of the attendance board: name, unit and whether he is at work, in a
    /// pause, out of office or away.
    /// </summary>
    public partial class itemAbwesenheit : UserControl
    {
        public User user;
        private MainWindow mainWindow;

        public itemAbwesenheit(User user)
        {
            InitializeComponent();
            mainWindow = System.Windows.Application.Current.MainWindow as MainWindow;
            this.user = user;
            txtName.Text = user.FullName;
            txtOrgUnit.Text = user.OrgUnit?.Name;
        }

        /// <summary>Reads the employee's current status from the logic layer and colours the tile.</summary>
        public void UpdateStatus()
        {
            UserStatus us = SingletonBusinessFacade.Instance.GetCurrentStatus(user);
            if (us == null || !us.AtWork)
            {
                txtStatus.Text = mainWindow.GetResourceString("TxtStatusAbsent");
                borderStatus.Background = Brushes.LightGray;
            }
            else if (us.InType != null && us.InType.IsPause)
            {
                txtStatus.Text = mainWindow.GetResourceString("TxtStatusPause");
                borderStatus.Background = Brushes.Khaki;
            }
            else if (us.OutOfOffice)
            {
                txtStatus.Text = mainWindow.GetResourceString("TxtStatusOutOfOffice") + (us.InType != null ? " (" + us.InType.Name + ")" : "");
                borderStatus.Background = Brushes.LightSkyBlue;
            }
            else
            {
                txtStatus.Text = mainWindow.GetResourceString("TxtStatusPresent") + (us.InType != null && us.InType.ID > 1 ? " (" + us.InType.Name + ")" : "");
                borderStatus.Background = Brushes.LightGreen;
            }
        }
    }
}
