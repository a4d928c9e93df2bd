using System;
using System.Globalization;

namespace Evrolor.Common
{
    /// <summary>
    /// Durations from hour values and their display. "Industriestunden" are decimal hours
    /// (8:30 shows as 8.50).
    /// </summary>
    public static class TimeSpanUtil
    {
        /// <summary>
        /// Hours as a duration rounded to the whole second, e.g. 1/3 hour gives exactly 20 minutes.
        /// </summary>
        public static TimeSpan FromDoubleHours(double hours)
        {
            return TimeSpan.FromSeconds(Math.Round(hours * 3600, MidpointRounding.AwayFromZero));
        }

        /// <summary>
        /// Rounds to the whole minute; 30 seconds round away from zero.
        /// </summary>
        public static TimeSpan RoundMinutes(TimeSpan value)
        {
            return TimeSpan.FromMinutes(Math.Round(value.TotalMinutes, MidpointRounding.AwayFromZero));
        }

        /// <summary>
        /// Hours and minutes as "h:mm" with the hours not wrapped at a day and a leading '-' for a
        /// negative duration (e.g. -1:05, 27:30); seconds are cut off. With industrieStunden the
        /// decimal hours with two places in the current culture (e.g. 8.50).
        /// </summary>
        public static string getTimespanFormatted(TimeSpan value, bool industrieStunden = false)
        {
            if (industrieStunden)
                return Math.Round(value.TotalHours, 2, MidpointRounding.AwayFromZero).ToString("0.00", CultureInfo.CurrentCulture);

            TimeSpan abs = value.Duration();
            long hours = (long)Math.Floor(abs.TotalHours);
            string text = hours.ToString(CultureInfo.InvariantCulture) + ":" + abs.Minutes.ToString("00", CultureInfo.InvariantCulture);
            return value < TimeSpan.Zero && (hours != 0 || abs.Minutes != 0) ? "-" + text : text;
        }

        /// <summary>
        /// A time of day as "HH:mm", e.g. 08:05.
        /// </summary>
        public static string ToHourMinuteString(this TimeSpan timeOfDay)
        {
            return timeOfDay.ToString(@"hh\:mm", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The formatted duration followed by a space and the hour abbreviation, e.g. "8:30 h".
        /// </summary>
        public static string getTimeSpanStundenFormatted(TimeSpan value, string stundenAbkuerzung, bool industrieStunden = false)
        {
            return getTimespanFormatted(value, industrieStunden) + " " + stundenAbkuerzung;
        }

        /// <summary>
        /// The formatted duration followed by " h" for a report in the language of lcid (0: the current culture):
        /// the decimal hours of industrieStunden use that culture's separator, e.g. "8,50 h" for German.
        /// </summary>
        public static string getTimeSpanStundenFormatted(TimeSpan value, int lcid, bool industrieStunden = false)
        {
            CultureInfo culture = lcid > 0 ? new CultureInfo(lcid) : CultureInfo.CurrentCulture;
            string text = industrieStunden
                ? Math.Round(value.TotalHours, 2, MidpointRounding.AwayFromZero).ToString("0.00", culture)
                : getTimespanFormatted(value);
            return text + " h";
        }
    }
}
