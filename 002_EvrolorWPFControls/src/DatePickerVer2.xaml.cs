/*
 * Wraps the inner DatePicker dtiDatePicker with a Today button, a delete button and a text that
 * FormatingDateTime formats using ConverterParameter. The SelectedDate dependency property is
 * mirrored onto the inner picker, and its setter reformats DatePickerText, which is announced
 * through PropertyChanged. Changes in the inner picker come back through
 * dtiDatePicker_SelectedDateChanged. Code that clears the inner date itself detaches that handler
 * first, so the handler's restore logic does not undo the clear. IsHeuteClicked and
 * IsDeletedClicked record the button pressed; only a selection change resets IsDeletedClicked.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Evrolor.Common.Converters;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// Interaction logic for DatePickerVer2.xaml
    /// </summary>
    public partial class DatePickerVer2 : UserControl, INotifyPropertyChanged
    {
        private string datePickerText = "";

        public string DatePickerText
        {
            get
            {
                return datePickerText;
            }
            set
            {
                datePickerText = value;
                NotifyPropertyChanged("DatePickerText");
            }
        }

        public static readonly DependencyProperty HeuteLabelProperty =
            DependencyProperty.Register("HeuteLabel", typeof(string), typeof(DatePickerVer2),
            new UIPropertyMetadata("Heute"));

        public static readonly DependencyProperty DeleteLabelProperty =
            DependencyProperty.Register("DeleteLabel", typeof(string), typeof(DatePickerVer2),
            new UIPropertyMetadata("Löschen"));

        /// <summary>
        /// Its callback reassigns the new value through the CLR setter, so a value that arrives by
        /// binding also reaches the inner picker and the text.
        /// </summary>
        public static DependencyProperty SelectedDateProperty = DependencyProperty.Register("SelectedDate", typeof(DateTime?),
                        typeof(DatePickerVer2), new UIPropertyMetadata(ValueChangedCallBack));


        public event SelectionChangedEventHandler SelectedDateChanged;


        private string converterParameter = "FullDateIsSet";

        public string ConverterParameter
        {
            get { return converterParameter; }
            set { converterParameter = value; }
        }

        private static void ValueChangedCallBack(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            var dpv = property as DatePickerVer2;
            // The setter's SetValue finds this value already stored, so this callback does not run
            // again; SelectedDateChanged is then raised with null arguments.
            dpv.SelectedDate = (DateTime?)args.NewValue;

            if (dpv.SelectedDateChanged != null)
                dpv.SelectedDateChanged(dpv, null);
        }

        /// <summary>
        /// Hidden rather than Collapsed, so the button keeps its space. No change notification is
        /// raised for this value.
        /// </summary>
        public Visibility DeleteVisible
        {
            get
            {
                if (IsDeleteButtonShow)
                    return Visibility.Visible;
                else
                    return Visibility.Hidden;
            }
        }

        public string HeuteLabel
        {
            get { return (string)GetValue(HeuteLabelProperty); }
            set { SetValue(HeuteLabelProperty, value); }
        }

        public string DeleteLabel
        {
            get { return (string)GetValue(DeleteLabelProperty); }
            set { SetValue(DeleteLabelProperty, value); }
        }

        public DateTime? SelectedDate
        {
            get { return (DateTime?)GetValue(SelectedDateProperty); }
            set
            {
                SetValue(SelectedDateProperty, value);

                dtiDatePicker.SelectedDate = value;
                SetDatePickerText();
            }
        }

        DateTime? displayDateStart;

        public DateTime? DisplayDateStart
        {
            get { return displayDateStart; }
            set
            {
                displayDateStart = value;

                this.dtiDatePicker.DisplayDateStart = value;
            }
        }

        DateTime? displayDateEnd;
        public DateTime? DisplayDateEnd
        {
            get { return displayDateEnd; }
            set
            {
                displayDateEnd = value;
                this.dtiDatePicker.DisplayDateEnd = value;
            }
        }
        public bool IsDeleteButtonShow { get; set; } = true;

        public bool IsDeletedClicked = false;

        public bool IsHeuteClicked = false;

        public DatePickerVer2()
        {
            this.InitializeComponent();

            // Only the inner picker gets this control as DataContext; the UserControl keeps the
            // DataContext it inherits.
            this.dtiDatePicker.DataContext = this;
        }

        private void HeuteButton_Click(object sender, RoutedEventArgs e)
        {
            // Takes only the date part, so the time of day is zero.
            SelectedDate = DateTime.Now.Date;

            dtiDatePicker.IsDropDownOpen = false;

            IsHeuteClicked = true;
        }

        void SetDatePickerText()
        {
            FormatingDateTime converter = new FormatingDateTime();
            DatePickerText = (string)converter.Convert(SelectedDate, null, ConverterParameter, null);
        }

        /// <summary>
        /// When the inner picker loses its date but the removed item was a date, that date is put
        /// back, which runs this handler again with a value. A non-null date is stored with
        /// SetValue, whose callback mirrors it and raises SelectedDateChanged, and returns before
        /// the final sync.
        /// </summary>
        private void dtiDatePicker_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            IsDeletedClicked = false;

            var datePicker = (DatePicker)sender;
            if (datePicker.SelectedDate != null)
            {
                this.SetValue(SelectedDateProperty, datePicker.SelectedDate);

                // Event Handeln
                SelectedDateChangedHandler();
                return;
            }
            else
            {
                var isRemoved = true;
                var removedValue = DateTime.Now;
                if (e.RemovedItems.Count > 0)
                {
                    try
                    {
                        removedValue = (DateTime)e.RemovedItems[0];
                    }
                    catch
                    {
                        isRemoved = false;
                    }
                }
                else
                    isRemoved = false;

                // With nothing to restore the clear is accepted; the handler is detached meanwhile
                // so that setting null does not run this logic again.
                if (isRemoved)
                    datePicker.SelectedDate = removedValue;
                else
                {
                    dtiDatePicker.SelectedDateChanged -= dtiDatePicker_SelectedDateChanged;
                    datePicker.SelectedDate = null;
                    dtiDatePicker.SelectedDateChanged += dtiDatePicker_SelectedDateChanged;

                    // Event Handeln
                    SelectedDateChangedHandler();
                }

            }

            // Reached only on the null branch; it copies the inner picker's restored or cleared
            // date back into SelectedDate.
            SelectedDate = datePicker.SelectedDate;
        }

        private void dtiDatePickerTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            FormatingDateTime converter = new FormatingDateTime();
            // Parses the typed text back into a date with the same parameter used to format it.
            SelectedDate = (DateTime?)converter.ConvertBack(DatePickerText, null, ConverterParameter, null);

            // When the text gave no date, the text is reset to the empty mask.
            if (dtiDatePicker.SelectedDate == null)
            {
                DatePickerText = "  .  .    ";
            }
        }

        private void DeleteButton_Click(object sender, RoutedEventArgs e)
        {
            this.Clear();

            IsDeletedClicked = true;
        }

        public void Clear()
        {
            // Does nothing when there is no date, so SelectedDateChanged fires only for a real
            // clear. The handler is detached because clearing the inner picker would otherwise put
            // back the removed date.
            if (dtiDatePicker.SelectedDate != null)
            {
                dtiDatePicker.SelectedDateChanged -= dtiDatePicker_SelectedDateChanged;
                SelectedDate = null;
                dtiDatePicker.IsDropDownOpen = false;
                dtiDatePicker.SelectedDateChanged += dtiDatePicker_SelectedDateChanged;

                SelectedDateChangedHandler();
            }
        }

        private void SelectedDateChangedHandler()
        {
            SelectedDateChanged?.Invoke(this, null);
        }

        private void NotifyPropertyChanged(String property)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(property));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Formats the text for whatever SelectedDate holds when the control loads.
            SetDatePickerText();
        }
    }
}
