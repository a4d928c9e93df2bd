/*
 * A yes/no switch with three states held in the Value dependency property: true, false and null.
 * ChangeValue draws each state by filling the left and right rectangles with a vertical gradient
 * or a flat color and setting the two labels. Colors come from resources in the constructor.
 * Clicks on the grid flip true and false through Grid_MouseDown. IsCanChangeValue and IsEnabled
 * attach and detach that handler, and IsEnabled also shows a disabling overlay.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// Interaktionslogik für CheckAndYeNo.xaml
    /// </summary>
    public partial class CheckAndYeNo : UserControl
    {
        #region Dependancy Properties
        public static readonly DependencyProperty CheckTextProperty = DependencyProperty.Register("CheckText", typeof(string), typeof(CheckAndYeNo), new UIPropertyMetadata("", OnCheckTextChanged));
        /// <summary>
        /// LeftText and RightText have no change callback. Only their CLR setters write the labels
        /// directly, though ChangeValue reads both properties whenever it redraws.
        /// </summary>
        public static readonly DependencyProperty LeftTextProperty = DependencyProperty.Register("LeftText", typeof(string), typeof(CheckAndYeNo), new UIPropertyMetadata("Yes"));
        public static readonly DependencyProperty RightTextProperty = DependencyProperty.Register("RightText", typeof(string), typeof(CheckAndYeNo), new UIPropertyMetadata("No"));
        /// <summary>
        /// The four gradient colors default to white, but the constructor overwrites them from
        /// resources.
        /// </summary>
        public static readonly DependencyProperty colorLeftTopAndBooton = DependencyProperty.Register("ColorLeftTopAndBooton", typeof(Color), typeof(CheckAndYeNo), new UIPropertyMetadata(Colors.White));
        public static readonly DependencyProperty colorLeftCenter = DependencyProperty.Register("ColorLeftCenter", typeof(Color), typeof(CheckAndYeNo), new UIPropertyMetadata(Colors.White));
        public static readonly DependencyProperty colorRightTopAndBooton = DependencyProperty.Register("ColorRightTopAndBooton", typeof(Color), typeof(CheckAndYeNo), new UIPropertyMetadata(Colors.White));
        public static readonly DependencyProperty colorRightCenter = DependencyProperty.Register("ColorRightCenter", typeof(Color), typeof(CheckAndYeNo), new UIPropertyMetadata(Colors.White));
        public static readonly DependencyProperty ToolTipDeaktivateTextProperty =
            DependencyProperty.Register("ToolTipDeaktivateText", typeof(string), typeof(CheckAndYeNo), new UIPropertyMetadata(""));
        /// <summary>
        /// The default null is the unanswered state, in which ChangeValue hides gridBorder.
        /// </summary>
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(bool?), typeof(CheckAndYeNo),
                new UIPropertyMetadata(null, OnValueChanged));
        #endregion

        /// <summary>
        /// Set only through IsChecked and kept apart from Value, so the two can differ.
        /// </summary>
        private bool _isChecked = false;
        /// <summary>
        /// Plain fields, not dependency properties, so they cannot be bound. ChangeValue paints the
        /// unselected side with colorRightEmpty in all three states.
        /// </summary>
        private Color colorRightEmpty;
        private Color colorLeftEmpty;
        /// <summary>
        /// When true, the true state uses the orange pair below instead of ColorLeftTopAndBooton
        /// and ColorLeftCenter.
        /// </summary>
        private bool isWorkTimeNull;
        private double borderWidth = 100;
        /// <summary>
        /// Grid_MouseDown reads this flag as well, so a click is ignored even when the handler is
        /// attached.
        /// </summary>
        private bool isCanChangeValue = true;
        private Color ColorLeftTopAndBootoOrange = Colors.Orange;
        private Color ColorLeftCenterOrange = Colors.Orange;
        private bool isEnabled = true;
        public string ToolTipDeaktivateText
        {
            get => (string)GetValue(ToolTipDeaktivateTextProperty);
            set => SetValue(ToolTipDeaktivateTextProperty, value);
        }

        /// <summary>
        /// Event args are always null in the code shown here.
        /// </summary>
        public event SelectionChangedEventHandler ValueChanged;

        /// <summary>
        /// Redraws and raises ValueChanged for every change of Value, whether it arrives through
        /// the CLR setter, a binding or SetValue.
        /// </summary>
        public static void OnValueChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            CheckAndYeNo checkAndYeNo = sender as CheckAndYeNo;
            if (checkAndYeNo != null)
            {
                // Raised before ChangeValue, so handlers see the new Value while the old drawing
                // is still shown.
                checkAndYeNo.ValueChanged?.Invoke(checkAndYeNo, null);
                checkAndYeNo.ChangeValue();
            }
        }

        /// <summary>
        /// Lets a CheckText set through a binding or style reach chcText. The label is written
        /// directly, so no local value replaces the binding.
        /// </summary>
        public static void OnCheckTextChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            CheckAndYeNo checkAndYeNo = sender as CheckAndYeNo;
            if (checkAndYeNo != null)
                checkAndYeNo.chcText.Content = (string)e.NewValue;
        }
        /// <summary>
        /// FindResource throws if a key cannot be found, and each cast needs the resource to be a
        /// Color.
        /// </summary>
        public CheckAndYeNo()
        {
            InitializeComponent();
            ColorLeftTopAndBooton = (Color)this.FindResource("Ja_NeinControlBackgroundLeftPieceIsCheckedTrueTopAndBotton");
            ColorLeftCenter = (Color)this.FindResource("Ja_NeinControlBackgroundLeftPieceIsCheckedTrueCenter");

            ColorRightTopAndBooton = (Color)this.FindResource("Ja_NeinControlBackgroundRightPieceIsCheckedFalseTopAndBotton");
            ColorRightCenter = (Color)this.FindResource("Ja_NeinControlBackgroundRightPieceIsCheckedFalseCenter");

            
            colorLeftEmpty = (Color)this.FindResource("Ja_NeinControlBackgroundLeftEmpty");
            colorRightEmpty = (Color)this.FindResource("Ja_NeinControlBackgroundRightEmpty");
            
            // Bindings inside the control's XAML resolve against its own properties. The control
            // itself keeps the DataContext inherited from its parent.
            if (this.Content is FrameworkElement root)
                root.DataContext = this;

        }
        
        public string CheckText
        {
            get => (string)GetValue(CheckTextProperty);
            set
            {
                SetValue(CheckTextProperty, value);
                // The change callback already writes chcText when the value differs. This line
                // also covers assigning the current value again.
                chcText.Content = value;
            }
        }

        public string LeftText
        {
            get => (string)GetValue(LeftTextProperty);
            set
            {
                SetValue(LeftTextProperty, value);
                // Written even when Value is false or null. The next ChangeValue then clears or
                // replaces it.
                lblLeft.Text = value;             
            }
        }

        public string RightText
        {
            get => (string)GetValue(RightTextProperty);
            set
            {
                SetValue(RightTextProperty, value);
                lblRight.Text = value;             
            }
        }

        public Color ColorLeftTopAndBooton
        {
            get => (Color)GetValue(colorLeftTopAndBooton);
            set => SetValue(colorLeftTopAndBooton, value);
        }

        public Color ColorLeftCenter
        {
            get => (Color)GetValue(colorLeftCenter);
            set => SetValue(colorLeftCenter, value);
        }

        public Color ColorRightTopAndBooton
        {
            get => (Color)GetValue(colorRightTopAndBooton);
            set => SetValue(colorRightTopAndBooton, value);
        }

        public Color ColorRightCenter
        {
            get => (Color)GetValue(colorRightCenter);
            set => SetValue(colorRightCenter, value);
        }

        public Color ColorLeftEmpty
        {
            get => colorLeftEmpty;
            set
            {
                colorLeftEmpty = value;              
            }
        }
        public Color ColorRightEmpty
        {
            get => colorRightEmpty;
            set
            {
                colorRightEmpty = value;               
            }
        }
        /// <summary>
        /// False maps Value to null, not to false, so IsChecked and Value can disagree. An
        /// assignment that changes Value raises ValueChanged twice and redraws twice, once in
        /// OnValueChanged and once here.
        /// </summary>
        public bool IsChecked
        {
            get
            {
               return _isChecked;
            }
            set
            {
                _isChecked = value;

                if (value)
                {
                    Value = true;
                }
                else
                {
                    Value = null;
                }
                ValueChanged?.Invoke(this, null);
                ChangeValue();
            }
        }

        public bool? Value
        {
            get => (bool?)GetValue(ValueProperty);
            set
            {
                // WPF calls OnValueChanged only when the effective value actually changes, so
                // assigning the current value raises nothing.
                SetValue(ValueProperty, value);
            }
        }

        /// <summary>
        /// Sets the width of the ColumnBorderWidth grid column. The getter returns the stored
        /// number, which starts at 100 whether or not the XAML column matches.
        /// </summary>
        public double BorderWidth
        {
            get => borderWidth;
            set
            {
                ColumnBorderWidth.Width = new GridLength(value);
               
                borderWidth = value;
                // Forces a synchronous layout pass so the new column width takes effect at once.
                this.UpdateLayout();
            }         
        }

        public bool IsCanChangeValue
        {
            get => isCanChangeValue;
            set
            {
                isCanChangeValue = value;
                if (value == true)
                {
                    // Removing before adding keeps the handler attached once, so one click flips
                    // the value only once.
                    grid.MouseDown -= Grid_MouseDown;
                    grid.MouseDown += Grid_MouseDown;
                }
                else
                {
                    grid.MouseDown -= Grid_MouseDown;
                }
            }
        }

        /// <summary>
        /// Declares its own IsEnabled, which hides the inherited UIElement.IsEnabled when accessed
        /// through this type. It does not use WPF's enabled state; it shows borderIsDisable,
        /// detaches the click handler and sets a tooltip.
        /// </summary>
        public bool IsEnabled
        {
            get => isEnabled;
            set
            {
                isEnabled = value;
                if (value == true)
                {
                    borderIsDisable.Visibility = Visibility.Collapsed;
                    // Re-attaching here does not override IsCanChangeValue, because Grid_MouseDown
                    // checks that flag itself.
                    grid.MouseDown -= Grid_MouseDown;
                    grid.MouseDown += Grid_MouseDown;

                    grid.ToolTip = null;

                }
                else
                {
                    borderIsDisable.Visibility = Visibility.Visible;
                    grid.MouseDown -= Grid_MouseDown;

                    // ToolTipDeaktivateText is read only at this moment, so a later change appears
                    // only after IsEnabled is set to false again.
                    if (string.IsNullOrWhiteSpace(ToolTipDeaktivateText))
                    {
                        grid.ToolTip = null;
                    }
                    else
                    {
                        grid.ToolTip = ToolTipDeaktivateText;
                    }                  

                }
            }
        }

        /// <summary>
        /// Each branch sets gridBorder visibility, the two labels and both rectangle backgrounds,
        /// so any earlier drawing is fully replaced.
        /// </summary>
        public void ChangeValue()
        {
            if (Value == true)
            {
                gridBorder.Visibility = Visibility.Visible;
                lblLeft.Text = LeftText;
                lblRight.Text = string.Empty;
                // The brush runs from top (0) to bottom (1). The stops at 0 and 1 use the edge
                // color and those at 0.3 and 0.7 use the center color. On a 20-pixel-high
                // rectangle, for example, the center color is flat from 6 to 14 pixels.
                var brush = new LinearGradientBrush();               
                brush.StartPoint = new System.Windows.Point(0.0, 0);
                brush.EndPoint = new System.Windows.Point(0.0, 1.0);
                if (isWorkTimeNull == true)
                {
                    brush.GradientStops.Add(new GradientStop(ColorLeftTopAndBootoOrange, 0));
                    brush.GradientStops.Add(new GradientStop(ColorLeftCenterOrange, 0.3));
                    brush.GradientStops.Add(new GradientStop(ColorLeftCenterOrange, 0.7));
                    brush.GradientStops.Add(new GradientStop(ColorLeftTopAndBootoOrange, 1));

                }
                else
                {
                    brush.GradientStops.Add(new GradientStop(ColorLeftTopAndBooton, 0));
                    brush.GradientStops.Add(new GradientStop(ColorLeftCenter, 0.3));
                    brush.GradientStops.Add(new GradientStop(ColorLeftCenter, 0.7));
                    brush.GradientStops.Add(new GradientStop(ColorLeftTopAndBooton, 1));
                }              
                leftRectangle.Background = brush;
                rightRectangle.Background = new SolidColorBrush(colorRightEmpty);
            }
            else if (Value == false)
            {
                gridBorder.Visibility = Visibility.Visible;
                lblLeft.Text = string.Empty;
                lblRight.Text = RightText;

                var brush = new LinearGradientBrush();              
                brush.StartPoint = new System.Windows.Point(0.0, 0);
                brush.EndPoint = new System.Windows.Point(0.0, 1.0);
                brush.GradientStops.Add(new GradientStop(ColorRightTopAndBooton, 0));
                brush.GradientStops.Add(new GradientStop(ColorRightCenter, 0.3));
                brush.GradientStops.Add(new GradientStop(ColorRightCenter, 0.7));
                brush.GradientStops.Add(new GradientStop(ColorRightTopAndBooton, 1));
                rightRectangle.Background = brush;
                leftRectangle.Background = new SolidColorBrush(colorRightEmpty);
            }
            else
            {
                gridBorder.Visibility = Visibility.Hidden;
                lblLeft.Text = string.Empty;
                lblRight.Text = RightText;
                var brush = new LinearGradientBrush();              
                brush.StartPoint = new System.Windows.Point(0.0, 0);
                brush.EndPoint = new System.Windows.Point(0.0, 1.0);
                brush.GradientStops.Add(new GradientStop(ColorRightTopAndBooton, 0));
                brush.GradientStops.Add(new GradientStop(ColorRightCenter, 0.3));
                brush.GradientStops.Add(new GradientStop(ColorRightCenter, 0.7));
                brush.GradientStops.Add(new GradientStop(ColorRightTopAndBooton, 1));
                rightRectangle.Background = brush;
                leftRectangle.Background = new SolidColorBrush(colorRightEmpty);

            }
        }

        /// <summary>
        /// Gives "True" or "False", and an empty string when Value is null.
        /// </summary>
        public override string ToString()
        {
            return Value.ToString();
        }

        #region Event Handler
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // IsChecked starts false, so unless it was set to true, any Value assigned before
            // loading is reset to null here.
            if (IsChecked == false)
            {
                Value = null;
            }
            


            // Runs even when Value did not change above, so the first drawing always happens on
            // load.
            ChangeValue();
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
           
        }

        /// <summary>
        /// A click flips true and false unless IsCanChangeValue is false. A null value stays null,
        /// so a click never produces a first answer.
        /// </summary>
        private void Grid_MouseDown(object sender, MouseButtonEventArgs e)
        {         
            if (!isCanChangeValue) return;
            if (Value == null)
            {
                Value = null;
            }
            else
            {
                // Goes through SetValue, so OnValueChanged raises ValueChanged and redraws.
                Value = !Value;
            }
 
        }
        #endregion
    }
}
