/*
 * Converts dates one way. A string parameter serves as a composite format string with the binding
 * culture, for example {0:d}. Otherwise the value is cast to DateTime and shown by
 * ToShortDateString in the current culture.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Evrolor.Common.WPF.Converter
{
    public class DatumValueConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string zu = parameter as string;

            if (!string.IsNullOrEmpty(zu))
                return string.Format(culture, zu, value);
            else
                return ((DateTime) value).ToShortDateString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
