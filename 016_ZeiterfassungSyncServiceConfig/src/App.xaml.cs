using System.Windows;

namespace Zeiterfassung.SyncServiceConfig
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
    }
}
