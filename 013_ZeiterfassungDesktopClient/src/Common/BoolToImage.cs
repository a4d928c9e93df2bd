using System;
using System.Windows.Data;
using System.Windows.Media;

namespace Zeiterfassung.DesktopClient.Common
{
    /// <summary>
    /// Maps a bool binding to one of two images; any value that is not a bool gives null.
    /// </summary>
    public class BoolToImage : IValueConverter
    {
        public System.Drawing.Image TrueImage { get; set; }
        public System.Drawing.Image FalseImage { get; set; }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (!(value is bool))
                return null;

            if ((bool)value)
                return TrueImage;
            else
                return FalseImage;
        }


        /// <summary>
        /// Only one-way bindings are supported.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }
    }
}
