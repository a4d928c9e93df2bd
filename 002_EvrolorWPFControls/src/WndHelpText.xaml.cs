using System;
using System.Windows;
using System.Windows.Input;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// Logique d'interaction pour WndHelpText.xaml
    /// </summary>
    public partial class WndHelpText : Window
    {
        /// <summary>
        /// The point of the window
        /// </summary>
        private Point point;

        /// <summary>
        /// Timer for close the window help if the user forget 
        /// </summary>
        public System.Windows.Threading.DispatcherTimer timer = new System.Windows.Threading.DispatcherTimer();

        /// <summary>
        /// Initializes a new instance of the <see cref="WndHelpText"/> class.
        /// </summary>
        /// <param name="textHelp">The help text</param>
        /// <param name="point">The position relative to the owner window</param>
        public WndHelpText(string textHelp, Point point)
        {
            this.InitializeComponent();
            this.txtHelp.Text = textHelp;
            this.point = point;
        }

        /// <summary>
        /// Event the window load
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event args</param>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The window is sized to the measured text, so this only works once layout has run,
            // which is why it happens on load.
            this.Height = this.txtHelp.ActualHeight;
            this.Width = this.txtHelp.ActualWidth;

            // The point is an offset from the owner's top left corner, so the window must have an
            // Owner before it is shown or this throws.
            this.Left = this.Owner.Left + this.point.X;
            this.Top = this.Owner.Top + this.point.Y;

            // The help closes itself after five seconds if no click closes it first.
            this.timer.Interval = TimeSpan.FromSeconds(5);
            this.timer.Tick += new EventHandler(this.Timer_Tick); 
            this.timer.Start();
        }

        /// <summary>
        /// Event the PreviewMouseDown
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event args</param>
        private void txtHelp_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Any mouse button on the text closes the help before the text box handles the click.
            this.Close();
        }

        /// <summary>
        /// Event the timer
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event args</param>
        private void Timer_Tick(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Stops the timer however the window is closed
        /// </summary>
        /// <param name="e">Event args</param>
        protected override void OnClosed(EventArgs e)
        {
            this.timer.Stop();
            base.OnClosed(e);
        }
    }
}
