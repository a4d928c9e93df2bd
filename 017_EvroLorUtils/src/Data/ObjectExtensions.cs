using System;
using System.Globalization;

namespace EvroLor.Utils.Data
{
    /// <summary>
    /// Conversions for values read from data readers, data rows and stored text. Null and
    /// DBNull give the default (or null); a value of the wanted type is returned as it is;
    /// other values are converted, text is parsed in the current culture and then in the
    /// invariant one. A value that cannot be converted gives the default (or null).
    /// </summary>
    public static class ObjectExtensions
    {
        public static bool ToBoolOrDefault(this object value, bool defaultValue = false)
        {
            return ToBoolOrNull(value) ?? defaultValue;
        }

        /// <summary>
        /// Text may be "True"/"False" or a number; any number other than 0 is true.
        /// </summary>
        public static bool? ToBoolOrNull(this object value)
        {
            if (IsNull(value))
                return null;
            if (value is bool)
                return (bool)value;

            string text = value as string;
            if (text != null)
            {
                bool result;
                if (bool.TryParse(text.Trim(), out result))
                    return result;
                decimal? number = ToNullable<decimal>(text);
                return number.HasValue ? number.Value != 0 : (bool?)null;
            }

            return ToNullable<bool>(value);
        }

        public static int ToIntOrDefault(this object value, int defaultValue = 0)
        {
            return ToNullable<int>(value) ?? defaultValue;
        }

        public static int? ToIntOrNull(this object value)
        {
            return ToNullable<int>(value);
        }

        public static long ToLongOrDefault(this object value, long defaultValue = 0)
        {
            return ToNullable<long>(value) ?? defaultValue;
        }

        public static ulong ToULongOrDefault(this object value, ulong defaultValue = 0)
        {
            return ToNullable<ulong>(value) ?? defaultValue;
        }

        public static double ToDoubleOrDefault(this object value, double defaultValue = 0)
        {
            return ToNullable<double>(value) ?? defaultValue;
        }

        public static double? ToDoubleOrNull(this object value)
        {
            return ToNullable<double>(value);
        }

        public static decimal ToDecimalOrDefault(this object value, decimal defaultValue = 0)
        {
            return ToNullable<decimal>(value) ?? defaultValue;
        }

        public static DateTime ToDateTimeOrDefault(this object value, DateTime defaultValue = default(DateTime))
        {
            return ToDateTimeOrNull(value) ?? defaultValue;
        }

        public static DateTime? ToDateTimeOrNull(this object value)
        {
            if (value is DateTimeOffset)
                return ((DateTimeOffset)value).DateTime;

            return ToNullable<DateTime>(value);
        }

        /// <summary>
        /// A DateTime gets the local offset.
        /// </summary>
        public static DateTimeOffset? ToDateTimeOffsetOrNullt(this object value)
        {
            if (IsNull(value))
                return null;
            if (value is DateTimeOffset)
                return (DateTimeOffset)value;
            if (value is DateTime)
                return new DateTimeOffset((DateTime)value);

            string text = value as string;
            DateTimeOffset result;
            if (text != null
                && (DateTimeOffset.TryParse(text.Trim(), CultureInfo.CurrentCulture, DateTimeStyles.None, out result)
                    || DateTimeOffset.TryParse(text.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, out result)))
                return result;

            DateTime? dateTime = ToNullable<DateTime>(value);
            return dateTime.HasValue ? new DateTimeOffset(dateTime.Value) : (DateTimeOffset?)null;
        }

        /// <summary>
        /// A number is taken as seconds (the database stores durations as whole seconds), e.g.
        /// 1800 gives 30 minutes; text may also be a time span such as "00:30:00".
        /// </summary>
        public static TimeSpan? ToTimeSpanOrNull(this object value)
        {
            if (IsNull(value))
                return null;
            if (value is TimeSpan)
                return (TimeSpan)value;

            string text = value as string;
            TimeSpan result;
            if (text != null && text.Contains(":") && TimeSpan.TryParse(text.Trim(), CultureInfo.InvariantCulture, out result))
                return result;

            double? seconds = ToNullable<double>(value);
            return seconds.HasValue ? TimeSpan.FromSeconds(seconds.Value) : (TimeSpan?)null;
        }

        public static string ToStringOrDefault(this object value, string defaultValue = "")
        {
            return IsNull(value) ? defaultValue : value.ToString();
        }

        public static string ToStringOrNull(this object value)
        {
            return IsNull(value) ? null : value.ToString();
        }

        /// <summary>
        /// For command parameters: null becomes DBNull.Value, anything else stays as it is.
        /// </summary>
        public static object ToObjectOrDBNull(this object value)
        {
            return value ?? DBNull.Value;
        }

        private static bool IsNull(object value)
        {
            return value == null || value is DBNull;
        }

        private static T? ToNullable<T>(object value) where T : struct
        {
            if (IsNull(value))
                return null;
            if (value is T)
                return (T)value;

            string text = value as string;
            if (text != null)
            {
                text = text.Trim();
                if (text.Length == 0)
                    return null;

                foreach (var culture in new[] { CultureInfo.CurrentCulture, CultureInfo.InvariantCulture })
                {
                    T? parsed = ChangeType<T>(text, culture);
                    if (parsed.HasValue)
                        return parsed;
                }

                // Integral targets also take text with decimals, e.g. "5400.0".
                if (typeof(T) != typeof(DateTime) && typeof(T) != typeof(bool))
                {
                    decimal number;
                    if (decimal.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out number))
                        return ChangeType<T>(number, CultureInfo.InvariantCulture);
                }

                return null;
            }

            return ChangeType<T>(value, CultureInfo.InvariantCulture);
        }

        private static T? ChangeType<T>(object value, IFormatProvider provider) where T : struct
        {
            try
            {
                return (T)System.Convert.ChangeType(value, typeof(T), provider);
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
