/*
 * Keeps a slider, a numeric text box and plus/minus buttons on one working-time value between 0
 * and 14. The property setter, the buttons, slider drags and the text box losing focus all end in
 * changeAllPieces. It stores the value, writes it to both inputs and raises ValueChanged. Buttons
 * and slider snap to quarter steps, and buttons and text box clamp to the range.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// Interaction logic for ArbeitszeitSliderControl.xaml
    /// </summary>
    public partial class ArbeitszeitSliderControl : UserControl
    {
        // Schrit in der Viertelstunde
        private double _sliderValue;
        private const double stepSlider = 0.25;
        private const double sliderMax = 14;
        private const double sliderMin = 0;
        /// <summary>
        /// True only while the constructor runs, so txtbox_LostFocus ignores any focus loss before
        /// setup ends.
        /// </summary>
        private bool start = true;

        /// <summary>
        /// Raised with null event args after every change, including ones made through sliderValue.
        /// </summary>
        public event TextChangedEventHandler ValueChanged;

        public ArbeitszeitSliderControl()
        {
            InitializeComponent();           
            slider.Maximum = sliderMax;
            slider.Minimum = sliderMin;            
            start = false;
        }

        public double sliderValue
        {
            get => _sliderValue;
            // Takes the value as given, without clamping or snapping to a quarter, and still
            // raises ValueChanged.
            set
            {
                _sliderValue = value;
                changeAllPieces(value);
            }
        }

        private void changeAllPieces(double val)
        {
            // damit bei der Anwendung shift value nicht immer neu gerechnet wird
            slider.ValueChanged -= slider_ValueChanged;
            _sliderValue = val;
            txtbox.Value = val;
            slider.Value = val;
            slider.ValueChanged += slider_ValueChanged;
            ValueChanged?.Invoke(this, null);
        }


        private void btnPlus_Click(object sender, RoutedEventArgs e)
        {
            // Snaps first, then steps. For example, 3.1 / 0.25 = 12.4 rounds to 12, giving 3.0 +
            // 0.25 = 3.25. Math.Round rounds halves to even, so 3.125 / 0.25 = 12.5 also gives 12
            // and then 3.25.
            double valueMitStep = (System.Math.Round(_sliderValue / stepSlider, 0) * stepSlider) + stepSlider;
            valueMitStep = TestenAufMaxMin(valueMitStep);
            changeAllPieces(valueMitStep);
        }

        private void btnMinus_Click(object sender, RoutedEventArgs e)
        {
            // At 0 this yields -0.25, which TestenAufMaxMin raises back to 0.
            double valueMitStep = (System.Math.Round(_sliderValue / stepSlider, 0) * stepSlider) - stepSlider;
            valueMitStep = TestenAufMaxMin(valueMitStep);
            changeAllPieces(valueMitStep);
        }

        private void slider_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            // There is no clamp here; the slider's own Minimum and Maximum already bound
            // slider.Value.
            double valueMitStep = System.Math.Round(slider.Value / stepSlider, 0);
            changeAllPieces(valueMitStep * stepSlider);
        }

        private double TestenAufMaxMin(double val)
        {
            if (val < sliderMin)
            {
                val = sliderMin;
            }

            if (val > sliderMax)
            {
                val = sliderMax;
            }
            return val;
        }

        private void txtbox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (!start)
            {
                // An empty box counts as 0. A typed value is clamped to 0..14 but not snapped, so
                // 2.4 stays 2.4.
                double valueMitStep = txtbox.Value.HasValue ? TestenAufMaxMin(txtbox.Value.Value) : TestenAufMaxMin(0);
                changeAllPieces(valueMitStep);
            }          
        }
    }
}
