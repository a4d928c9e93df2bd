using System;
using System.Globalization;

namespace EvroLor.Utils
{
    /// <summary>
    /// A date of a date list, mostly a holiday, stored as a rule so that it can be worked out
    /// for any year (a row of CalendarDate):
    /// - CalendarDateType FIXED_DATE: the day and month of DateValue.
    /// - ComplexMonth above 0: the first SwitchWeekDay1 in that month, plus CalendarWeekOffset
    ///   weeks and OffsetDays days (e.g. the second Sunday in May).
    /// - otherwise: OffsetDays (plus CalendarWeekOffset weeks) from RelatedCalendarDate of the
    ///   same year, or from Easter Sunday without one (e.g. Whit Monday = Easter + 50).
    /// A fixed or relative date that falls on SwitchWeekDay1 (or SwitchWeekDay2) is then moved
    /// by OffsetDaysSWD1 (or OffsetDaysSWD2) days. Week days are 1 Monday to 7 Sunday; 0 or
    /// null means no switch.
    /// </summary>
    [Serializable]
    public class CalendarDate
    {
        public const string FIXED_DATE = "FIXED_DATE";

        public ulong ID { get; set; }
        public string Name { get; set; } = string.Empty;
        public DateTime DateValue { get; set; }
        public string CalendarDateType { get; set; } = FIXED_DATE;
        public int OffsetDays { get; set; }
        public int? SwitchWeekDay1 { get; set; }
        public int OffsetDaysSWD1 { get; set; }
        public int? SwitchWeekDay2 { get; set; }
        public int OffsetDaysSWD2 { get; set; }
        public int CalendarWeekOffset { get; set; }
        public int ComplexMonth { get; set; }
        public CalendarDate RelatedCalendarDate { get; set; }

        /// <summary>
        /// Share of a day still charged to leave on this date: 0 a full holiday, 0.5 a half
        /// holiday, 1 a normal day.
        /// </summary>
        public decimal VacationSubtractionValue { get; set; }

        /// <summary>The stored date (the calendarDate column) without its time.</summary>
        public DateTime CalendarDateID
        {
            get { return DateValue.Date; }
        }

        /// <summary>
        /// Whether the date counts as a holiday, as shown in the lists: "Ja"/"Yes" (full),
        /// "Ja (1/2)"/"Yes (1/2)" (half) or "Nein"/"No" (leave is charged as on any day), in
        /// German when the current culture is German.
        /// </summary>
        public string IsVacationLabel
        {
            get
            {
                bool german = CultureInfo.CurrentCulture.TwoLetterISOLanguageName == "de";
                if (VacationSubtractionValue >= 1m)
                    return german ? "Nein" : "No";
                if (VacationSubtractionValue > 0m)
                    return german ? "Ja (1/2)" : "Yes (1/2)";
                return german ? "Ja" : "Yes";
            }
        }

        /// <summary>The date this rule gives in the year.</summary>
        public DateTime GetHolidayValue(int year)
        {
            DateTime date;
            if (ComplexMonth > 0)
            {
                date = new DateTime(year, ComplexMonth, 1);
                int weekDay = SwitchWeekDay1.GetValueOrDefault();
                if (weekDay > 0)
                {
                    while (IsoWeekDay(date) != weekDay)
                        date = date.AddDays(1);
                }
                return date.AddDays(CalendarWeekOffset * 7 + OffsetDays);
            }

            if (CalendarDateType == FIXED_DATE)
            {
                int day = Math.Min(DateValue.Day, DateTime.DaysInMonth(year, DateValue.Month));
                date = new DateTime(year, DateValue.Month, day).AddDays(OffsetDays);
            }
            else
            {
                var baseDate = RelatedCalendarDate != null && RelatedCalendarDate != this
                    ? RelatedCalendarDate.GetHolidayValue(year)
                    : EasterSunday(year);
                date = baseDate.AddDays(CalendarWeekOffset * 7 + OffsetDays);
            }

            if (SwitchWeekDay1.GetValueOrDefault() > 0 && IsoWeekDay(date) == SwitchWeekDay1.Value)
                date = date.AddDays(OffsetDaysSWD1);
            else if (SwitchWeekDay2.GetValueOrDefault() > 0 && IsoWeekDay(date) == SwitchWeekDay2.Value)
                date = date.AddDays(OffsetDaysSWD2);

            return date;
        }

        /// <summary>The rule gives this day in the day's year.</summary>
        public bool IsOnDate(DateTime day)
        {
            return GetHolidayValue(day.Year) == day.Date;
        }

        public override string ToString()
        {
            return Name;
        }

        private static int IsoWeekDay(DateTime date)
        {
            return date.DayOfWeek == DayOfWeek.Sunday ? 7 : (int)date.DayOfWeek;
        }

        /// <summary>Easter Sunday of the Gregorian calendar (anonymous Gregorian algorithm).</summary>
        private static DateTime EasterSunday(int year)
        {
            int a = year % 19;
            int b = year / 100;
            int c = year % 100;
            int d = b / 4;
            int e = b % 4;
            int f = (b + 8) / 25;
            int g = (b - f + 1) / 3;
            int h = (19 * a + b - d - g + 15) % 30;
            int i = c / 4;
            int k = c % 4;
            int l = (32 + 2 * e + 2 * i - h - k) % 7;
            int m = (a + 11 * h + 22 * l) / 451;
            int month = (h + l - 7 * m + 114) / 31;
            int day = (h + l - 7 * m + 114) % 31 + 1;
            return new DateTime(year, month, day);
        }
    }
}
