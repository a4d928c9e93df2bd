using System.Windows;

namespace Evrolor.Zeiterfassung.DesktopClient.wndupdate
{
    /// <summary>
    /// Asks before the client version in the update share is released to all clients; true when
    /// the user confirms.
    /// </summary>
    public partial class wndReleaseUpdate : Window
    {
        public wndReleaseUpdate()
        {
            InitializeComponent();
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
