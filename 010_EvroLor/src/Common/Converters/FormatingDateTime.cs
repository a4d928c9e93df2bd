/*
 * A WPF value converter that turns a DateTime into text, choosing the format by a string converter
 * parameter, and parses such text back into a DateTime. A static helper also places an
 * hours-and-minutes time string onto a given date. Convert and ConvertBack recognise the same
 * parameter names, so a binding can use one parameter for both directions.
 */
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using System;
using System.Globalization;
using System.Windows.Data;

namespace Evrolor.Common.Converters
{
    public class FormatingDateTime : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // This placeholder is returned when the value is null, when the parameter is unknown,
            // or for DateAndMonthIsEmpty.
            string returnValue = "  .  .    ";

            switch (parameter)
            {
                // For Time24 a null value gives an empty text instead of the placeholder.
                case "Time24":
                    returnValue = "";
                    break;
            }

            if (value != null)
            {
                // A non-null value that is not a DateTime throws InvalidCastException here.
                var dateTime = (DateTime)value;
                {
                    switch (parameter)
                    {
                        case "DateAndMonthIsSet":
                            // Month short name then day in the given culture, e.g. "Mar 05" in
                            // English; ConvertBack adds a year before parsing.
                            returnValue = string.Format(culture, "{0:MMM dd}", dateTime);
                            break;

                        case "FullDateIsSet":
                            returnValue = string.Format(culture, "{0:dd.MM.yyyy}", dateTime);
                            break;

                        case "FullDateTime":
                            returnValue = string.Format(culture, "{0:dd.MM.yyyy HH:mm:ss}", dateTime);
                            break;

                        case "Time24":
                            returnValue = string.Format(culture, "{0:HH:mm}", dateTime);
                            break;

                        case "ToLongDateString":
                            returnValue = dateTime.ToLongDateString();
                            break;

                        // Returns the placeholder even when a date is present.
                        case "DateAndMonthIsEmpty":
                            returnValue = "  .  .    ";
                            break;
                    }
                }
            }

            return returnValue;
        }

        public object ConvertBack(object value, Type targetTypes, object parameter, CultureInfo culture)
        {
            if (value == null) return null;

            string myDateTime = (string)value;

            switch (parameter)
            {
                case "DateAndMonthIsSet":
                    // The shown text has no year, so the current year is appended before parsing,
                    // e.g. "Mar 05" becomes "Mar 05 " followed by the current year.
                    myDateTime = myDateTime + " " + DateTime.Now.Year;
                    break;

                case "FullDateIsSet":
                    break;

                case "FullDateTime":
                    break;

                case "Time24":
                    break;

                case "ToLongDateString":
                    break;

                case "DateAndMonthIsEmpty":
                    break;
            }

            DateTime thisDate;
            // TryParse uses the current thread culture, not the culture argument, and a time-only
            // text like "14:30" gets today's date. Text that cannot be parsed returns null instead
            // of throwing.
            if (!DateTime.TryParse(myDateTime, out thisDate))
            {
                return null;
            }

            return thisDate;
        }

        public static DateTime? ConvertTimeStringToDateTime(string timeString, DateTime datum)
        {
            DateTime? correctedTime = null;

            // Blank or whitespace-only input returns null.
            if (!timeString.Trim().Equals(string.Empty))
            {
                TimeSpan timeSpanValue;
                if (!TimeSpan.TryParse(timeString, out timeSpanValue))
                {
                    // Invalid time text throws the project's ApplicationException with an empty
                    // message.
                    throw new Evrolor.Zeiterfassung.Data.Exceptions.ApplicationException("");
                }

                // Only hours and minutes are kept: "8:15:45" gives 08:15:00 on datum, and the day
                // part of "1.02:30" is dropped, giving 02:30.
                correctedTime = new DateTime(datum.Year, datum.Month, datum.Day, timeSpanValue.Hours,
                                                                                 timeSpanValue.Minutes,
                                                                                 0,
                                                                                 0);
            }

            return correctedTime;
        }
    }
}
