/*
 * Code-behind for a user control that makes its foreground text bold while the mouse pointer is
 * over it and normal again when the pointer leaves.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;

namespace Zeiterfassung.DesktopClient
{
    /// <summary>
    /// Interaction logic for itemSelect.xaml
    /// </summary>
    public partial class itemSelect : UserControl
    {
        public itemSelect()
        {
            InitializeComponent();
        }

        private void UserControl_MouseEnter(object sender, MouseEventArgs e)
        {
            txtForeground.FontWeight = FontWeights.Bold;
        }

        private void UserControl_MouseLeave(object sender, MouseEventArgs e)
        {
            // This always sets Normal, whatever weight the text had before the pointer entered.
            txtForeground.FontWeight = FontWeights.Normal;
        }
    }
}
