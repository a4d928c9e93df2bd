/*
 * A window showing a header text, a footer text and a progress bar, each exposed through a
 * property so callers can update them.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Evrolor.WPF.Core
{
    /// <summary>
    /// Interaktionslogik für WndEvrolorProgress.xaml
    /// </summary>
    public partial class WndEvrolorProgress : Window
    {
        /// <summary>
        /// A public action that does nothing when invoked.
        /// </summary>
        public Action EmptyDelegate = delegate () { };

        public WndEvrolorProgress()
        {
            InitializeComponent();
        }

        private void progress_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
        }

        public string Header 
        { 
            get => txtHeader.Text;
            set => txtHeader.Text = value;
        } 

        public string Footer 
        { 
            get => txtFooter.Text;
            set => txtFooter.Text = value;
        }

        public ProgressBar Progress
        {
            get => progress;
            // Replacing the field changes only which bar the property returns. The bar shown in
            // the window remains the one created from XAML.
            private set => progress = value;
        }
    }
}
