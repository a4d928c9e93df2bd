/*
 * Draws eight dots spaced evenly around a 40×40 canvas, each more opaque than the one before, and
 * turns the whole canvas once per second without end. StopSpinning removes that animation and
 * collapses the control.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;

namespace Evrolor.WPF.Controls
{
    /// <summary>
    /// A busy indicator: a ring of dots that turns from the moment it is shown until StopSpinning hides it.
    /// </summary>
    public class SpinningProgressControl : UserControl
    {
        private readonly RotateTransform rotation = new RotateTransform();

        public SpinningProgressControl()
        {
            Width = Height = 40;
            var canvas = new Canvas { Width = 40, Height = 40, RenderTransform = rotation, RenderTransformOrigin = new Point(0.5, 0.5) };
            for (int i = 0; i < 8; i++)
            {
                // Steps of π/4 (45°) give eight positions around the full circle.
                double angle = i * Math.PI / 4;
                // Dot 0 has opacity 0.2 and dot 7 has 0.9.
                var dot = new Ellipse { Width = 6, Height = 6, Fill = Brushes.SteelBlue, Opacity = 0.2 + i * 0.1 };
                // 17 is the centre (20) minus half a 6-pixel dot, and the radius is 15, so the
                // dots reach from 2 to 38 and stay inside the canvas.
                Canvas.SetLeft(dot, 17 + 15 * Math.Cos(angle));
                Canvas.SetTop(dot, 17 + 15 * Math.Sin(angle));
                canvas.Children.Add(dot);
            }
            Content = canvas;
            rotation.BeginAnimation(RotateTransform.AngleProperty,
                new DoubleAnimation(0, 360, TimeSpan.FromSeconds(1)) { RepeatBehavior = RepeatBehavior.Forever });
        }

        public void StopSpinning()
        {
            // Passing null removes the running animation, so the angle stops changing while the
            // control is hidden.
            rotation.BeginAnimation(RotateTransform.AngleProperty, null);
            Visibility = Visibility.Collapsed;
        }
    }
}
