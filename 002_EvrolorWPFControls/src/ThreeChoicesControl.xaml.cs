using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;
using System.Windows.Input;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// Logique d'interaction pour ThreeChoicesControl.xaml
    /// </summary>
    public partial class ThreeChoicesControl : UserControl
    {
        /// <summary>
        /// The color to indicate a selected value
        /// </summary>
        private Color selectedColor;

        /// <summary>
        /// The color to indicate a non selected value
        /// </summary>
        private Color noSelectedColor;

        /// <summary>
        /// Initializes a new instance of the <see cref="ThreeChoicesControl"/> class.
        /// </summary>
        public ThreeChoicesControl()
        {
            // The two colors come from resources found through FindResource, so they must be
            // reachable from this control or the constructor throws before any value is shown.
            this.InitializeComponent();
            this.selectedColor = (Color)this.FindResource("SelectedColor");
            this.noSelectedColor = (Color)this.FindResource("NoSelectedColor");
        }

        #region Dependency properties
        /// <summary>
        /// Method called every time the underhood value property changes
        /// </summary>
        /// <param name="property">The property changed</param>
        /// <param name="args">The argument for the property changed</param>
        private static void ValueChangedCallBack(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            // The cast uses "as", so the callback assumes it is only ever registered on a
            // ThreeChoicesControl; any other owner gives a null reference here.
            ThreeChoicesControl myUserControl = property as ThreeChoicesControl;
            // ChangeValue is what repaints the control when the value comes from a binding or
            // style rather than from the setter.
            myUserControl.ChangeValue();
            // ValueChanged is raised here and not in the setter, so it fires once per real change
            // and not when a click picks the value already selected; the arguments are always
            // null.
            myUserControl.ValueChanged?.Invoke(myUserControl, null);
        }

        /// <summary>
        /// Gets or sets the value of three choices control
        /// </summary>
        public bool? Value
        {
            get
            {
                // GetValue returns a boxed bool or null, and "as bool?" maps both to the nullable
                // form without throwing.
                return this.GetValue(ValueProperty) as bool?;
            }

            set
            {
                // The setter runs SetValue first so that ChangeValue reads the new value; with the
                // reverse order the highlight would lag one click behind.
                this.SetValue(ValueProperty, value);
                this.ChangeValue();
            }
        }

        /// <summary>
        /// Value property
        /// </summary>
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(bool?), typeof(ThreeChoicesControl), new UIPropertyMetadata(null, new PropertyChangedCallback(ValueChangedCallBack)));

        #region TrueText
        /// <summary>
        /// Method called every time the underhood trueText property changes
        /// </summary>
        /// <param name="property">The property changed</param>
        /// <param name="args">The argument for the property changed</param>
        private static void TrueTextChangedCallBack(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            ThreeChoicesControl myUserControl = property as ThreeChoicesControl;
            // Copying the new text into the label lets a bound or styled label text also reach
            // the TextBlock.
            myUserControl.lblTrue.Text = (string)args.NewValue;
        }

        /// <summary>
        /// Gets or sets the trueTex of three choices control
        /// </summary>
        public string TrueText
        {
            get
            {
                return (string)this.GetValue(TrueTextProperty);
            }

            set
            {
                this.SetValue(TrueTextProperty, value);
                // The label is written directly because the TextBlock in the markup has its own
                // literal text and no binding to this property.
                this.lblTrue.Text = value;
            }
        }

        /// <summary>
        /// TrueText property
        /// </summary>
        public static readonly DependencyProperty TrueTextProperty =
            DependencyProperty.Register("TrueText", typeof(string), typeof(ThreeChoicesControl), new UIPropertyMetadata("True", new PropertyChangedCallback(TrueTextChangedCallBack)));
        #endregion

        #region NullTextChangedCallBack
        /// <summary>
        /// Method called every time the underhood NullText property changes
        /// </summary>
        /// <param name="property">The property changed</param>
        /// <param name="args">The argument for the property changed</param>
        private static void NullTextChangedCallBack(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            ThreeChoicesControl myUserControl = property as ThreeChoicesControl;
            // Writing the label keeps lblNull in step when the value arrives through binding.
            myUserControl.lblNull.Text = (string)args.NewValue;
        }

        /// <summary>
        /// Gets or sets the NullText of three choices control
        /// </summary>
        public string NullText
        {
            get
            {
                return (string)this.GetValue(NullTextProperty);
            }

            set
            {
                this.SetValue(NullTextProperty, value);
                this.lblNull.Text = value;
            }
        }

        /// <summary>
        /// NullText property
        /// </summary>
        public static readonly DependencyProperty NullTextProperty =
            DependencyProperty.Register("NullText", typeof(string), typeof(ThreeChoicesControl), new UIPropertyMetadata("Null", new PropertyChangedCallback(NullTextChangedCallBack)));

        #endregion

        #region FalseChangedCallBack
        /// <summary>
        /// Method called every time the underhood FalseText property changes
        /// </summary>
        /// <param name="property">The property changed</param>
        /// <param name="args">The argument for the property changed</param>
        private static void FalseTextChangedCallBack(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            ThreeChoicesControl myUserControl = property as ThreeChoicesControl;
            // Writing the label keeps lblFalse in step when the value arrives through
            // binding.
            myUserControl.lblFalse.Text = (string)args.NewValue;
        }

        /// <summary>
        /// Gets or sets the False Text of three choices control
        /// </summary>
        public string FalseText
        {
            get
            {
                return (string)this.GetValue(FalseTextProperty);
            }

            set
            {
                this.SetValue(FalseTextProperty, value);
                this.lblFalse.Text = value;
            }
        }

        /// <summary>
        /// FalseText property
        /// </summary>
        public static readonly DependencyProperty FalseTextProperty =
            DependencyProperty.Register("FalseText", typeof(string), typeof(ThreeChoicesControl), new UIPropertyMetadata("False", new PropertyChangedCallback(FalseTextChangedCallBack)));
        #endregion

        #endregion

        /// <summary>
        /// Represent the event handler that occurs when the Value change.
        /// </summary>
        public event SelectionChangedEventHandler ValueChanged;

        /// <summary>
        /// Change the value.
        /// </summary>
        public void ChangeValue()
        {
            // Exactly one of the three parts is highlighted: full opacity and the selected color
            // for the chosen part, 0.4 opacity and the other color for the rest.
            if (this.Value == true)
            {
                this.trueRectangle.Background = new SolidColorBrush(this.selectedColor);
                this.nullRectangle.Background = new SolidColorBrush(this.noSelectedColor);
                this.falsetRectangle.Background = new SolidColorBrush(this.noSelectedColor);
                this.lblTrue.Opacity = 1;
                this.lblNull.Opacity = 0.4;
                this.lblFalse.Opacity = 0.4;
            }
            else if (this.Value == null)
            {
                this.trueRectangle.Background = new SolidColorBrush(this.noSelectedColor);
                this.nullRectangle.Background = new SolidColorBrush(this.selectedColor);
                this.falsetRectangle.Background = new SolidColorBrush(this.noSelectedColor);
                this.lblTrue.Opacity = 0.4;
                this.lblNull.Opacity = 1;
                this.lblFalse.Opacity = 0.4;
            }
            else
            {
                this.trueRectangle.Background = new SolidColorBrush(this.noSelectedColor);
                this.nullRectangle.Background = new SolidColorBrush(this.noSelectedColor);
                this.falsetRectangle.Background = new SolidColorBrush(this.selectedColor);
                this.lblTrue.Opacity = 0.4;
                this.lblNull.Opacity = 0.4;
                this.lblFalse.Opacity = 1;
            }
        }

        /// <summary>
        /// Event Handle for true button mouse down
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Events Info</param>
        private void True_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking a part only sets Value; the highlight and the event follow from the setter
            // and the property callback.
            this.Value = true;
        }

        /// <summary>
        /// Event Handle for null button mouse down
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Events Info</param>
        private void Null_MouseDown(object sender, MouseButtonEventArgs e)
        {
            this.Value = null;
        }

        /// <summary>
        /// Event Handle for false button mouse down
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Events Info</param>
        private void False_MouseDown(object sender, MouseButtonEventArgs e)
        {
            this.Value = false;
        }
    }
}
