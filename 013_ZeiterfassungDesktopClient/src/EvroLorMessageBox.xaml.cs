/*
 * Shows a modal WPF dialog with a caption, a message and either an OK button or an Exit/Fix Error
 * pair, and returns which choice the user made. Each static Show overload creates a new instance,
 * stores the text and button set in private fields, picks an owner window, presets Result and then
 * blocks in ShowDialog. Window_Loaded copies those fields onto the controls, and a button click
 * overwrites Result and closes the window. If the window is closed without a button, the preset
 * Result is what Show returns.
 */
using System.Diagnostics;
using System.Windows;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Interaction logic for EvroLorMessageBox.xaml
    /// </summary>
    public partial class EvroLorMessageBox : System.Windows.Window
    {
        /// <summary>
        /// Both start empty, so the message-only overload shows an empty title.
        /// </summary>
        private string Caption = "", Message = "";
        private EvroLorMessageBoxButton Button;
        /// <summary>
        /// Holds the preset value until a click handler overwrites it, and Show returns it after
        /// ShowDialog.
        /// </summary>
        public EvroLorMessageBoxResult Result;

        /// <summary>
        /// Private, so instances come only from the Show overloads.
        /// </summary>
        private EvroLorMessageBox()
        {
            InitializeComponent();
        }

        public static EvroLorMessageBoxResult Show(string message, string caption, EvroLorMessageBoxButton button, EvroLorMessageBoxResult defaultResult)
        {
            EvroLorMessageBox msg = new EvroLorMessageBox();
            // Set before ShowDialog so the dialog is owned by the window that called Show.
            msg.Owner = GetParentWindow();
            msg.Message = message;
            msg.Caption = caption;
            msg.Button = button;
            msg.Result = defaultResult;

            // With Ok, the given default is ignored and Ok is used. With ExitFixError, only Exit
            // or FixError are kept, so a default of Cancel becomes Exit. Any other button value
            // keeps defaultResult as given.
            switch (button)
            {
                case EvroLorMessageBoxButton.Ok:
                    msg.Result = EvroLorMessageBoxResult.Ok;
                    break;
                case EvroLorMessageBoxButton.ExitFixError:
                    if (defaultResult != EvroLorMessageBoxResult.FixError && defaultResult != EvroLorMessageBoxResult.Exit)
                        msg.Result = EvroLorMessageBoxResult.Exit;
                    break;
            }

            msg.ShowDialog();
            return msg.Result;
        }

        public static EvroLorMessageBoxResult Show(string message, string caption, EvroLorMessageBoxButton button)
        {
            EvroLorMessageBox msg = new EvroLorMessageBox();
            msg.Owner = GetParentWindow();
            msg.Message = message;
            msg.Caption = caption;
            msg.Button = button;

            // For button values other than these two, Result keeps the default value of its enum
            // type.
            switch (button)
            {
                case EvroLorMessageBoxButton.Ok:
                    msg.Result = EvroLorMessageBoxResult.Ok;
                    break;
                
                case EvroLorMessageBoxButton.ExitFixError:
                    msg.Result = EvroLorMessageBoxResult.Exit;
                    break;
            }

            msg.ShowDialog();
            return msg.Result;
        }

        public static EvroLorMessageBoxResult Show(string message, string caption)
        {
            EvroLorMessageBox msg = new EvroLorMessageBox();
            msg.Owner = GetParentWindow();
            msg.Message = message;
            msg.Caption = caption;
            msg.Button = EvroLorMessageBoxButton.Ok;
            msg.Result = EvroLorMessageBoxResult.Ok;
            msg.ShowDialog();
            return msg.Result;
        }

        public static EvroLorMessageBoxResult Show(string message)
        {
            EvroLorMessageBox msg = new EvroLorMessageBox();
            msg.Owner = GetParentWindow();
            msg.Message = message;
            msg.Button = EvroLorMessageBoxButton.Ok;
            msg.Result = EvroLorMessageBoxResult.Ok;
            msg.ShowDialog();
            
            return msg.Result;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Title = Caption;
            txtMessage.Text = Message;
            // Only these two button sets are handled, and the cancel button is collapsed in both.
            switch (Button)
            {
                case EvroLorMessageBoxButton.Ok:
                    BtnOK.Visibility = Visibility.Visible;
                    BtnFixError.Visibility = Visibility.Collapsed;
                    btnCancel.Visibility = Visibility.Collapsed;
                    btnExit.Visibility = Visibility.Collapsed;
                    break;
                case EvroLorMessageBoxButton.ExitFixError:
                    BtnOK.Visibility = Visibility.Collapsed;
                    BtnFixError.Visibility = Visibility.Visible;
                    btnCancel.Visibility = Visibility.Collapsed;
                    btnExit.Visibility = Visibility.Visible;
                    break;
            }
        }

        private static Window GetParentWindow()
        {
            // Frame 0 is this method and frame 1 is the Show overload, so frame 2 is the method
            // that called Show. Its class name is then matched against the type name of each open
            // window.
            StackFrame frame = new StackTrace().GetFrame(2);

            Window wnd = null;
            foreach (Window window in Application.Current.Windows)
            {
                if (window.DependencyObjectType.Name == frame.GetMethod().ReflectedType.Name)
                {
                    wnd = window;
                    break;
                }
            }
            // No open window matched the caller's class, so the main window becomes the owner.
            if (wnd == null)
            {
                wnd = Application.Current.MainWindow;
            }
            return wnd;
        }

        /// <summary>
        /// Each click handler stores its own result and closes the window, which ends ShowDialog in
        /// Show.
        /// </summary>
        private void BtnOK_Click(object sender, RoutedEventArgs e)
        {
            Result = EvroLorMessageBoxResult.Ok;
            Close();
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            Result = EvroLorMessageBoxResult.Cancel;
            Close();
        }

        private void btnExit_Click(object sender, RoutedEventArgs e)
        {
            Result = EvroLorMessageBoxResult.Exit;
            Close();
        }

        private void BtnFixError_Click(object sender, RoutedEventArgs e)
        {
            Result = EvroLorMessageBoxResult.FixError;
            Close();
        }
    }
}
