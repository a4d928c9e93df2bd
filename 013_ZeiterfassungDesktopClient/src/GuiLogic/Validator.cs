using System;
using System.Windows;

namespace Zeiterfassung.DesktopClient.GuiLogic
{
    /// <summary>
    /// The outcome of checking a dialog's input: valid, or the message, the field's name and the
    /// control to focus.
    /// </summary>
    public class GuiValidatingResult
    {
        public bool valide;
        public string msg;
        public string targetName;
        public UIElement focusTarget;
        public Type targetType;
    }

    public static class Validator
    {
        /// <summary>Shows why the input is not valid and puts the focus on the field.</summary>
        public static void Fehlermeldung(GuiValidatingResult result)
        {
            string text = string.IsNullOrEmpty(result.targetName) ? result.msg : result.targetName + ": " + result.msg;
            MessageBox.Show(text, ((MainWindow)Application.Current.MainWindow).GetResourceString("TxtError"), MessageBoxButton.OK, MessageBoxImage.Warning);
            result.focusTarget?.Focus();
        }
    }
}
