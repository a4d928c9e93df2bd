using System;
using System.Collections.Generic;
using System.Globalization;

namespace Evrolor.Common
{
    /// <summary>
    /// Date and time helpers. Days end at 23:59:59.999; weeks and calendar weeks follow
    /// ISO 8601 (weeks start on Monday, week 1 holds the first Thursday) unless a culture is given.
    /// </summary>
    public static class DateTimeUtil
    {
        private static readonly TimeSpan LastMillisecondOfDay = TimeSpan.FromDays(1) - TimeSpan.FromMilliseconds(1);

        public static DateTimeOffset GetCurrentTime()
        {
            return DateTimeOffset.Now;
        }

        public static DateTimeOffset? Clone(DateTimeOffset? value)
        {
            return value.HasValue ? new DateTimeOffset(value.Value.Ticks, value.Value.Offset) : (DateTimeOffset?)null;
        }

        /// <summary>
        /// The date of the first value with the time of day of the second, e.g. 5 May 14:10 and
        /// 08:30 give 5 May 08:30.
        /// </summary>
        public static DateTimeOffset OnlyChangeTime(DateTimeOffset date, TimeSpan timeOfDay)
        {
            return new DateTimeOffset(date.Date + timeOfDay, date.Offset);
        }

        public static DateTime GetStartOfDay(this DateTime date)
        {
            return date.Date;
        }

        public static DateTimeOffset GetEndOfDay(DateTimeOffset date)
        {
            return GetEndOfDateWithOffset(date);
        }

        /// <summary>
        /// 23:59:59.999 of the value's date.
        /// </summary>
        public static DateTime GetEndOfDay(DateTime date)
        {
            return date.Date + LastMillisecondOfDay;
        }

        /// <summary>
        /// Midnight of the value's own date, keeping its offset.
        /// </summary>
        public static DateTimeOffset GetStartOfDateWithOffset(this DateTimeOffset date)
        {
            return new DateTimeOffset(date.Date, date.Offset);
        }

        /// <summary>
        /// 23:59:59.999 of the value's own date, keeping its offset.
        /// </summary>
        public static DateTimeOffset GetEndOfDateWithOffset(this DateTimeOffset date)
        {
            return new DateTimeOffset(date.Date + LastMillisecondOfDay, date.Offset);
        }

        public static DateTime GetFirstDayOfMonth(DateTime date)
        {
            return new DateTime(date.Year, date.Month, 1);
        }

        public static DateTime GetStartOfMonth(DateTime date)
        {
            return GetFirstDayOfMonth(date);
        }

        /// <summary>
        /// The last day of the month at midnight.
        /// </summary>
        public static DateTime GetLastDayOfMonth(this DateTime date)
        {
            return GetFirstDayOfMonth(date).AddMonths(1).AddDays(-1);
        }

        /// <summary>
        /// The last moment of the month (last day, 23:59:59.999).
        /// </summary>
        public static DateTime GetEndOfMonth(DateTime date)
        {
            return GetLastDayOfMonth(date) + LastMillisecondOfDay;
        }

        /// <summary>
        /// The first day (midnight) of the week holding the date; the culture decides the first
        /// week day.
        /// </summary>
        public static DateTime GetFirstDayOfWeek(DateTime date, CultureInfo culture)
        {
            int diff = (7 + (date.DayOfWeek - culture.DateTimeFormat.FirstDayOfWeek)) % 7;
            return date.Date.AddDays(-diff);
        }

        /// <summary>
        /// Monday of the week holding the date.
        /// </summary>
        public static DateTime GetFirstDayOfWeek(DateTime date)
        {
            int diff = (7 + (date.DayOfWeek - DayOfWeek.Monday)) % 7;
            return date.Date.AddDays(-diff);
        }

        public static DateTime GetLastDayOfWeek(DateTime date, CultureInfo culture)
        {
            return GetFirstDayOfWeek(date, culture).AddDays(6);
        }

        /// <summary>
        /// Sunday of the week holding the date.
        /// </summary>
        public static DateTime GetLastDayOfWeek(DateTime date)
        {
            return GetFirstDayOfWeek(date).AddDays(6);
        }

        /// <summary>
        /// The ISO 8601 calendar week, e.g. 1 January 2021 (a Friday) is in week 53.
        /// </summary>
        public static int GetCalendarWeek(DateTime date)
        {
            // The Thursday of the date's week decides the week-numbering year.
            DateTime thursday = GetFirstDayOfWeek(date).AddDays(3);
            return (thursday.DayOfYear - 1) / 7 + 1;
        }

        /// <summary>
        /// Monday of the given ISO 8601 calendar week of the year.
        /// </summary>
        public static DateTime GetMondayDateOfWeek(int calendarWeek, int year)
        {
            // 4 January is always in week 1.
            DateTime mondayOfWeek1 = GetFirstDayOfWeek(new DateTime(year, 1, 4));
            return mondayOfWeek1.AddDays((calendarWeek - 1) * 7);
        }

        public static TimeSpan GetOffsetLocalTimezone(DateTime date)
        {
            return TimeZoneInfo.Local.GetUtcOffset(date);
        }

        /// <summary>
        /// One value per day from the start to the end, both included, each at the start's time
        /// of day and offset. An end before the start gives no values.
        /// </summary>
        public static List<DateTimeOffset> GetRangeDateTimeOffsetsBetweenIncl(DateTimeOffset start, DateTimeOffset end)
        {
            var result = new List<DateTimeOffset>();
            for (DateTimeOffset day = start; day.Date <= end.Date; day = day.AddDays(1))
                result.Add(day);
            return result;
        }

        /// <summary>
        /// True when the first value's month lies before the second's (day and time ignored).
        /// </summary>
        public static bool IsMonthLess(DateTime first, DateTime second)
        {
            return first.Year * 12 + first.Month < second.Year * 12 + second.Month;
        }

        public static bool IsMonthLessOrSame(DateTime first, DateTime second)
        {
            return first.Year * 12 + first.Month <= second.Year * 12 + second.Month;
        }

        public static bool IsYearMonthDaySame(DateTime first, DateTime second)
        {
            return first.Date == second.Date;
        }

        /// <summary>
        /// Whole calendar months from the first to the second value, e.g. 31 January to
        /// 1 March gives 2; negative when the second lies in an earlier month.
        /// </summary>
        public static int MonthDifference(DateTime from, DateTime to)
        {
            return (to.Year * 12 + to.Month) - (from.Year * 12 + from.Month);
        }

        /// <summary>
        /// The wall-clock time of the value without a kind, so that it can be combined with any
        /// offset.
        /// </summary>
        public static DateTime OffsetKCorrection(DateTimeOffset value)
        {
            return DateTime.SpecifyKind(value.DateTime, DateTimeKind.Unspecified);
        }

        /// <summary>
        /// Drops the part below a millisecond (as SQL Server's datetimeoffset(3) would not keep it).
        /// </summary>
        public static DateTimeOffset TruncateToMilliseconds(this DateTimeOffset value)
        {
            return value.AddTicks(-(value.Ticks % TimeSpan.TicksPerMillisecond));
        }

        /// <summary>
        /// Rounds to the nearest millisecond; half a millisecond rounds up.
        /// </summary>
        public static DateTimeOffset RoundToMilliseconds(this DateTimeOffset value)
        {
            long rest = value.Ticks % TimeSpan.TicksPerMillisecond;
            return rest >= TimeSpan.TicksPerMillisecond / 2
                ? value.AddTicks(TimeSpan.TicksPerMillisecond - rest)
                : value.AddTicks(-rest);
        }
    }
}
