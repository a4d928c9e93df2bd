using System.Windows;
using System.Windows.Threading;
using EvroLor.Utils.Data.BL;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Interaction logic for App.xaml. Starts MainWindow, which the screens reach through
    /// Application.Current.MainWindow.
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// An error that no handler caught is logged and shown; the program keeps running.
        /// </summary>
        private void Application_DispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            AppLogManager.Error(e.Exception);
            MessageBox.Show(e.Exception.Message, "Zeiterfassung", MessageBoxButton.OK, MessageBoxImage.Error);
            e.Handled = true;
        }
    }
}
