using System;
using System.Linq;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Input;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// Logique d'interaction pour TimePicker.xaml
    /// </summary>
    public partial class TimePicker : UserControl
    {
        /// <summary>
        /// Its the value that is displayed 
        /// </summary>
        private double? oldValue;

        /// <summary>
        /// Its is time format displayed in the textBox
        /// </summary>
        private string oldString;

        /// <summary>
        /// Caret index
        /// </summary>
        private int caretIndex;

        /// <summary>
        /// Digit Count
        /// </summary>
        private int digitCount = 2;

        /// <summary>
        /// Is days control yes or no
        /// </summary>
        private bool _isDaysControl = true;

        /// <summary>
        /// Time Picker Control Border Thickness
        /// </summary>
        private int _myBorderThickness = 1;

        /// <summary>
        /// Initializes a new instance of the <see cref="TimePicker"/> class.
        /// </summary>
        public TimePicker()
        {
            this.InitializeComponent();

            // Before Loaded, oldValue is null, so a rejected entry before any accepted one falls
            // back to an empty value.
            this.oldValue = null;
        }

        #region Dependency properties
        /// <summary>
        /// Method called every time the underhood value property changes
        /// </summary>
        /// <param name="property">The property changed</param>
        /// <param name="args">The argument for the property changed</param>
        private static void ValueChangedCallBack(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            TimePicker myUserControl = property as TimePicker;
            // Re-entering the setter refreshes the text and the remembered state, and raises
            // ValueChanged, when the value arrives through binding.
            myUserControl.Value = (double?)args.NewValue;
        }

        /// <summary>
        /// Value property
        /// </summary>
        private static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(double?), typeof(TimePicker), new UIPropertyMetadata(((double?)0), new PropertyChangedCallback(ValueChangedCallBack)));

        /// <summary>
        /// Gets or sets the value of Control
        /// </summary>
        public double? Value
        {
            get
            {
                return this.GetValue(ValueProperty) as double?;
            }

            set
            {
                // The order matters: the text is rebuilt first, then the accepted value and its
                // text become the fallback used when later input is rejected.
                this.SetValue(ValueProperty, value);
                this.Display(value);
                this.oldValue = value;
                this.oldString = this.txtTime.Text;
                // This fires from the setter, so it runs on every assignment, including one that
                // assigns the value already held, as CalculateTime does when it restores oldValue.
                this.ValueChanged?.Invoke(this, null);
            }
        }
        
        /// <summary>
        /// Gets or sets a value indicating whether this Control is Date
        /// </summary>
        public bool isDaysControl
        {
            get
            {
                return this._isDaysControl;
            }

            set
            {
                if (value == false)
                {
                    // Only turning the flag off widens the hour part to three digits; setting it
                    // back to true keeps three.
                    this.digitCount = 3;
                }

                this._isDaysControl = value;
            }
        }

        /// <summary>
        /// Gets or sets a value TimePicker Control Border Thickness
        /// </summary>
        public int MyBorderThickness
        {
            get
            {
                return this._myBorderThickness;
            }

            set
            {
                this._myBorderThickness = value;
            }
        }

        /// <summary>
        /// Gets True if empty
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                if (this.Value.HasValue)
                {
                    // A value of zero hours counts as empty, so 00:00 and an empty box both report
                    // IsEmpty.
                    return this.Value.Value == 0;
                }
                else
                {
                    return true;
                }
            }
        }
        #endregion

        /// <summary>
        /// Event to represent the event changed
        /// </summary>
        public event SelectionChangedEventHandler ValueChanged;

        #region Logique
        /// <summary>
        /// Displays the time into the textbox.
        /// </summary>
        /// <param name="time">The time to be displayed.</param>
        private void Display(double? time)
        {
            // We deactivate the event modification of the textbox.
            this.txtTime.TextChanged -= this.txtTime_TextChanged;
            // time == null it's mean is empty
            if (time != null)
            {
                // The integer part gives hours and the rest is turned into minutes, so 1.75 shows
                // as 01:45; a value of 1.999 rounds to 60 minutes and shows as 01:60.
                int entier = (int)time.Value;
                int decimalPart = (int)System.Math.Round((time.Value - entier) * 60);
                if (this.isDaysControl)
                {
                    this.txtTime.Text = entier.ToString("00") + ":" + decimalPart.ToString("00");
                }
                else
                {
                    this.txtTime.Text = entier.ToString("00") + ":" + decimalPart.ToString("00");
                }
            }
            else
            {
                // A lone colon is the empty form, which keeps the colon that txtTime_TextChanged
                // insists on.
                this.txtTime.Text = ":";
            }

            // And we reactivate the event modification of the textbox
            this.txtTime.TextChanged += this.txtTime_TextChanged;
        }

        /// <summary>
        /// Calculates the time of the stringTime param.
        /// </summary>
        /// <param name="stringTime">string time.</param>
        private void CalculateTime(string stringTime)
        {
            bool isCorrect = true;
            int hours = 0;
            int minutes = 0;
            string strHours = string.Empty;
            string strMinutes = string.Empty;

            // If stringTime contains a ":" character.
            if (!stringTime.Contains(':'))
            {
                isCorrect = false;
            }
            else
            {
                // Only the first two parts are used, so any text after a second colon is ignored.
                string[] ar = stringTime.Split(':');
                strHours = ar[0].Trim();
                strMinutes = ar[1].Trim();
            }

            // Attempt to convert the current sub string into a number.
            if (isCorrect && !int.TryParse(strHours, out hours))
            {
                isCorrect = false;
            }

            // Attempt to convert the current sub string into a number.
            if (isCorrect && !int.TryParse(strMinutes, out minutes))
            {
                // An empty minutes part means zero minutes, so "7:" is read as 7.00; other text
                // that is not a number rejects the entry.
                if (strMinutes.Length > 0)
                {
                    isCorrect = false;
                }
                else
                {
                    minutes = 0;
                }
            }

            // Checks results are within given range.
            if (this.isDaysControl)
            {
                // In the days form hours must lie in 0 to 23; otherwise any hour count from zero
                // up is accepted.
                if ((isCorrect && hours < 0) || hours > 23)
                {
                    isCorrect = false;
                }
            }
            else
            {
                if (isCorrect && hours < 0)
                {
                    isCorrect = false;
                }
            }

            if ((isCorrect && minutes < 0) || minutes > 59)
            {
                isCorrect = false;
            }

            // So we check if the string was correct and convert the time into decimal
            if (isCorrect)
            {
                // Minutes become a fraction of an hour rounded to two places, so 1:20 gives 1.33
                // and 0:01 gives 0.02.
                double time = hours + (minutes / 60.00);
                time = System.Math.Round(time, 2);
                this.Value = time;
            }
            else
            {
                // If the string was empty we assign null, otherwise we assign the old value
                if (strHours.Length == 0 && strMinutes.Length == 0)
                {
                    this.Value = null;
                }
                else
                {
                    // Any other bad entry restores the last accepted value, which the setter then
                    // shows again as text.
                    this.Value = this.oldValue;
                }
            }
        }

        /// <summary>
        /// Fires when the user control is loaded.
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Events Info</param>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // The value may have been set before the template existed, so the text and the
            // fallback state are built again once loaded.
            this.Display(this.Value);
            this.oldValue = this.Value;
            this.oldString = this.txtTime.Text;
            // The thickness is read only here, so changing MyBorderThickness after load has no
            // visible effect.
            this.txtTime.BorderThickness = new Thickness(this.MyBorderThickness);
        }

        /// <summary>
        /// Set the old string of the text box
        /// </summary>
        private void SetOldString()
        {
            // The handler is detached so that writing the old text does not run the checks again
            // and overwrite the stored caret index.
            this.txtTime.TextChanged -= this.txtTime_TextChanged;
            this.txtTime.Text = this.oldString;
            this.txtTime.TextChanged += this.txtTime_TextChanged;
            // The stored caret index may point past the restored text, so it is clamped to the
            // text length.
            if (this.caretIndex > this.txtTime.Text.Length)
            {
                this.txtTime.CaretIndex = this.txtTime.Text.Length;
            }
            else
            {
                this.txtTime.CaretIndex = this.caretIndex;
            }
        }

        /// <summary>
        /// Select the text control
        /// </summary>
        /// <param name="start">The character index of the first character of the current text selection.</param>
        /// <param name="length">The number of characters currently selected in the text box.</param>
        public void Select(int start, int length)
        {
            this.txtTime.Focus();
            this.txtTime.Select(start, length);
        }
        #endregion

        #region Events logic and interface
        /// <summary>
        /// Fires WHEN the text box text change.
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Events Info</param>
        private void txtTime_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Clearing the box shows the lone colon again instead of an empty string.
            if (this.txtTime.Text.Length == 0)
            {
                this.Display(null);
                return;
            }

            // If the string dosent contains a ":" character we set the old value back
            if (!this.txtTime.Text.Contains(':'))
            {
                this.SetOldString();
                return;
            }

            // If a part contains too many digits we set the old value back
            string[] stringParts = this.txtTime.Text.Split(':');
            // The hours part may hold two digits, or three when not in the days form, and minutes
            // two; a longer edit is undone at once.
            if (stringParts[0].Length > this.digitCount || stringParts[1].Length > 2)
            {
                this.SetOldString();
                return;
            }

            // Only text that passed the checks becomes the text to restore, along with its caret
            // position.
            this.oldString = this.txtTime.Text;
            this.caretIndex = this.txtTime.CaretIndex;
        }

        /// <summary>
        /// Fires WHEN a key is pressed in the textbox.
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Events Info</param>
        private void txtTime_KeyDown(object sender, KeyEventArgs e)
        {
            // If its is a Return key we calculate the time
            if (e.Key == System.Windows.Input.Key.Return)
            {
                // Return commits the text at once, without waiting for the box to lose focus.
                this.CalculateTime(this.txtTime.Text);
            }

            // The caret is stored after the key so that a later undo puts it back where the user
            // was.
            this.caretIndex = this.txtTime.CaretIndex;
        }

        /// <summary>
        /// Fires WHEN the control loses focus.
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Events Info</param>
        private void txtTime_LostFocus(object sender, RoutedEventArgs e)
        {
            this.CalculateTime(this.txtTime.Text);
        }

        /// <summary>
        /// Event the mouse capture change
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event args</param>
        private void txtTime_IsMouseCaptureWithinChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            caretIndex = this.txtTime.CaretIndex;
        }

        /// <summary>
        /// Event the Key Down
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="e">Event args</param>
        private void txtTime_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Storing the caret before the key is handled lets an undone edit put it back where it
            // was before that key.
            caretIndex = this.txtTime.CaretIndex;
        }
        #endregion
    }
}
