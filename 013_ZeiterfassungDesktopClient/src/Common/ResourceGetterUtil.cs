/*
 * Implements IResourceGetter through the main window's GetResourceString, which requires the main
 * window to be a MainWindow.
 */
using Evrolor.Zeiterfassung.Data.Interfaces;
using System.Windows;

namespace Zeiterfassung.DesktopClient.Common
{
    public class ResourceGetterUtil : IResourceGetter
    {
        public string Get(string key)
        {
            return (Application.Current.MainWindow as MainWindow).GetResourceString(key);
        }
    }
}
