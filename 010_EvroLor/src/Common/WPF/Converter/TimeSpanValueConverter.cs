/*
 * Converts durations one way. A string parameter formats the value with the binding culture.
 * Otherwise the value must be a boxed int of minutes; for example, 90 becomes a TimeSpan of 1:30
 * that is passed to TimeSpanUtil.getTimespanFormatted.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Evrolor.Common.WPF.Converter
{
    public class TimeSpanValueConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string zu = parameter as string;

            if (!string.IsNullOrEmpty(zu))
                return string.Format(culture, zu, value);
            else
                return TimeSpanUtil.getTimespanFormatted(TimeSpan.FromMinutes((int)value), false);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
