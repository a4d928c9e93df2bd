using System.Globalization;

namespace Evrolor.Common
{
    /// <summary>
    /// Stored setting texts to nullable numbers: null, empty or blank text and text that is no
    /// number give null. The text is read in the current culture (settings are written with it).
    /// </summary>
    public static class ConvertNullable
    {
        public static double? ToNullableDouble(string text)
        {
            double value;
            if (string.IsNullOrWhiteSpace(text) || !double.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out value))
                return null;
            return value;
        }

        public static int? ToNullableInt(string text)
        {
            int value;
            if (string.IsNullOrWhiteSpace(text) || !int.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, out value))
                return null;
            return value;
        }
    }
}
