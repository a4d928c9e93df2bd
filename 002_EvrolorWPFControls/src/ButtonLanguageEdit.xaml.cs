/*
 * Wraps a button and re-raises its click as myClick.
 */
using System.Windows;
using System.Windows.Controls;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// Interaction logic for ButtonLanguageEdit.xaml
    /// </summary>
    public partial class ButtonLanguageEdit : UserControl
    {
        public ButtonLanguageEdit()
        {
            InitializeComponent();
        }

        public event RoutedEventHandler myClick;
        /// <summary>
        /// Raises myClick with this control as sender and null event args, not the inner button and
        /// its arguments.
        /// </summary>
        public void btn_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            myClick?.Invoke(this, null);
        }
    }
}
