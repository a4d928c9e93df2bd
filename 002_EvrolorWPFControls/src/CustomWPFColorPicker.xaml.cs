/*
 * A colour picker whose chosen colour is the CurrentColor brush. SelectColorCommand, bound in the
 * constructor, parses its parameter into a new brush, and every assignment through the
 * CurrentColor setter raises ColorChanged. DialogEventArgs carries a dialog result and a selected
 * brush.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using CustomWPFColorPicker;

namespace Evrolor.WPF.Controls
{
    public partial class CustomWPFColorPicker : UserControl
    {
        /// <summary>
        /// Starts as black. Changes made by a binding or by SetValue skip the CLR setter and raise
        /// no ColorChanged.
        /// </summary>
        public static DependencyProperty CurrentColorProperty = DependencyProperty.Register("CurrentColor", typeof(SolidColorBrush),
                       typeof(CustomWPFColorPicker), new PropertyMetadata(Brushes.Black));

        public static RoutedUICommand SelectColorCommand = new RoutedUICommand("SelectColorCommand", "SelectColorCommand", typeof(CustomWPFColorPicker));
        public event EventHandler ColorChanged;



        public CustomWPFColorPicker()
        {
            // Set before InitializeComponent, so bindings in the markup resolve against this
            // control from the start.
            DataContext = this;
            InitializeComponent();
            CommandBindings.Add(new CommandBinding(SelectColorCommand, SelectColorCommandExecute));        
        }

        protected void OnColorChanged()
        {
            ColorChanged?.Invoke(this, System.EventArgs.Empty);
        }

        public SolidColorBrush CurrentColor
        {
            get
            {
                return (SolidColorBrush)GetValue(CurrentColorProperty);
            }

            set
            {
                SetValue(CurrentColorProperty, value);
                this.OnColorChanged();
            }
        }

        private void SelectColorCommandExecute(object sender, ExecutedRoutedEventArgs e)
        {
            // ColorConverter parses the parameter's text, such as "Red" or "#FF0000". A null
            // parameter, or text the converter cannot parse, throws.
            CurrentColor = new SolidColorBrush((Color)ColorConverter.ConvertFromString(e.Parameter.ToString()));
        }

        private static void ShowModal(System.Windows.Window advancedColorWindow)
        {
            // The main window owns the dialog, so the dialog stays above it; ShowDialog blocks
            // until the dialog closes.
            advancedColorWindow.Owner = Application.Current.MainWindow;
            advancedColorWindow.ShowDialog();
        }
        
        void AdvancedPickerPopUpKeyDown(object sender, KeyEventArgs e)
        {

        }


        void Button_Click(object sender, RoutedEventArgs e)
        {
            this.popup.IsOpen = false;
            // Left unhandled so the click keeps routing after the popup closes.
            e.Handled = false;
        }

        void MoreColorsClicked(object sender, RoutedEventArgs e)
        {
            
        }
        
        void AdvancedColorPickerDialogDrag(object sender, DragDeltaEventArgs e)
        {
            
        }
        
        void AdvancedColorPickerDialogDialogResultEvent(object sender, EventArgs e)
        {
            
        }
    }

    public class DialogEventArgs : EventArgs
    {
        public DialogResult DialogResult { get; set; }

        public SolidColorBrush SelectedColor { get; set; }

        public DialogEventArgs()
        {

        }
    }
}
