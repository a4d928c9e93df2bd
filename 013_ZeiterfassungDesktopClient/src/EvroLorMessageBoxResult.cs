/*
 * Result and button-set enums used by the application's custom message box.
 */
namespace Zeiterfassung.DesktopClient
{
    public enum EvroLorMessageBoxResult
    {
        Ok = 1,
        Cancel = 2,
        Exit = 3,
        FixError = 4
    }

    public enum EvroLorMessageBoxButton
    {
        Ok = 1,
        ExitFixError = 2
    }

}
