using System;
using System.Globalization;
using System.Linq;
using Evrolor.Common;
using Xunit;

namespace Zeiterfassung.Tests
{
    public class EvrolorDateTimeUtilTests
    {
        [Fact]
        public void MonthBoundaries()
        {
            var date = new DateTime(2024, 2, 14, 9, 30, 0);
            Assert.Equal(new DateTime(2024, 2, 1), DateTimeUtil.GetFirstDayOfMonth(date));
            Assert.Equal(new DateTime(2024, 2, 29), date.GetLastDayOfMonth());
            Assert.Equal(new DateTime(2024, 2, 29, 23, 59, 59, 999), DateTimeUtil.GetEndOfMonth(date));
        }

        [Fact]
        public void DayBoundariesKeepTheOffset()
        {
            var value = new DateTimeOffset(2024, 3, 5, 14, 10, 0, TimeSpan.FromHours(2));
            Assert.Equal(new DateTimeOffset(2024, 3, 5, 0, 0, 0, TimeSpan.FromHours(2)), value.GetStartOfDateWithOffset());
            Assert.Equal(new DateTimeOffset(2024, 3, 5, 23, 59, 59, 999, TimeSpan.FromHours(2)), value.GetEndOfDateWithOffset());
            Assert.Equal(new DateTimeOffset(2024, 3, 5, 8, 30, 0, TimeSpan.FromHours(2)), DateTimeUtil.OnlyChangeTime(value, new TimeSpan(8, 30, 0)));
        }

        [Fact]
        public void CalendarWeekFollowsIso8601()
        {
            Assert.Equal(53, DateTimeUtil.GetCalendarWeek(new DateTime(2021, 1, 1)));
            Assert.Equal(1, DateTimeUtil.GetCalendarWeek(new DateTime(2024, 12, 30)));
            Assert.Equal(new DateTime(2021, 1, 4), DateTimeUtil.GetMondayDateOfWeek(1, 2021));
            Assert.Equal(new DateTime(2024, 3, 4), DateTimeUtil.GetFirstDayOfWeek(new DateTime(2024, 3, 10)));
        }

        [Fact]
        public void MonthComparisonsIgnoreDayAndTime()
        {
            Assert.True(DateTimeUtil.IsMonthLess(new DateTime(2023, 12, 31), new DateTime(2024, 1, 1)));
            Assert.False(DateTimeUtil.IsMonthLess(new DateTime(2024, 1, 31), new DateTime(2024, 1, 1)));
            Assert.True(DateTimeUtil.IsMonthLessOrSame(new DateTime(2024, 1, 31), new DateTime(2024, 1, 1)));
            Assert.Equal(2, DateTimeUtil.MonthDifference(new DateTime(2024, 1, 31), new DateTime(2024, 3, 1)));
            Assert.Equal(-1, DateTimeUtil.MonthDifference(new DateTime(2024, 3, 1), new DateTime(2024, 2, 28)));
        }

        [Fact]
        public void MillisecondsAreTruncatedOrRounded()
        {
            var value = new DateTimeOffset(2024, 1, 1, 0, 0, 0, TimeSpan.Zero).AddTicks(12345678);
            Assert.Equal(234, value.TruncateToMilliseconds().Millisecond);
            Assert.Equal(0, value.TruncateToMilliseconds().Ticks % TimeSpan.TicksPerMillisecond);
            Assert.Equal(235, value.RoundToMilliseconds().Millisecond);
        }

        [Fact]
        public void RangeOfDaysIncludesBothEnds()
        {
            var start = new DateTimeOffset(2024, 2, 28, 6, 0, 0, TimeSpan.FromHours(1));
            var days = DateTimeUtil.GetRangeDateTimeOffsetsBetweenIncl(start, start.AddDays(2));
            Assert.Equal(new[] { 28, 29, 1 }, days.Select(d => d.Day).ToArray());
            Assert.Empty(DateTimeUtil.GetRangeDateTimeOffsetsBetweenIncl(start, start.AddDays(-1)));
        }
    }

    public class EvrolorTimeSpanUtilTests
    {
        [Fact]
        public void HoursBecomeWholeSeconds()
        {
            Assert.Equal(TimeSpan.FromMinutes(20), TimeSpanUtil.FromDoubleHours(1.0 / 3));
            Assert.Equal(new TimeSpan(8, 30, 0), TimeSpanUtil.FromDoubleHours(8.5));
            Assert.Equal(TimeSpan.FromMinutes(-45), TimeSpanUtil.FromDoubleHours(-0.75));
        }

        [Fact]
        public void RoundsToWholeMinutes()
        {
            Assert.Equal(TimeSpan.FromMinutes(2), TimeSpanUtil.RoundMinutes(TimeSpan.FromSeconds(90)));
            Assert.Equal(TimeSpan.FromMinutes(1), TimeSpanUtil.RoundMinutes(TimeSpan.FromSeconds(89)));
        }

        [Fact]
        public void FormatsHoursAndMinutes()
        {
            Assert.Equal("27:30", TimeSpanUtil.getTimespanFormatted(new TimeSpan(1, 3, 30, 0)));
            Assert.Equal("-1:05", TimeSpanUtil.getTimespanFormatted(TimeSpan.FromMinutes(-65)));
            Assert.Equal("0:00", TimeSpanUtil.getTimespanFormatted(TimeSpan.FromSeconds(-20)));
            Assert.Equal("08:05", new TimeSpan(8, 5, 0).ToHourMinuteString());
        }

        [Fact]
        public void FormatsIndustrialHours()
        {
            var previous = CultureInfo.CurrentCulture;
            try
            {
                CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
                Assert.Equal("8.50", TimeSpanUtil.getTimespanFormatted(new TimeSpan(8, 30, 0), true));
                Assert.Equal("8:30 h", TimeSpanUtil.getTimeSpanStundenFormatted(new TimeSpan(8, 30, 0), "h"));
            }
            finally
            {
                CultureInfo.CurrentCulture = previous;
            }
        }
    }

    public class EvrolorCommonRulesTests
    {
        [Fact]
        public void VersionIsLargerComparesThreeParts()
        {
            Assert.True(VersionUtil.IsVersionLarger("4.2.10", new Version(4, 2, 9)));
            Assert.False(VersionUtil.IsVersionLarger("4.2.9", new Version(4, 2, 9, 7)));
            Assert.False(VersionUtil.IsVersionLarger("4.1.20", new Version(4, 2, 0)));
            Assert.Null(VersionUtil.IsVersionLarger("4.2", new Version(4, 2, 0)));
            Assert.Null(VersionUtil.IsVersionLarger("4.2.9", null));
            Assert.Equal("4.2.9", VersionUtil.GetVersionMajorMinorBuild(new Version(4, 2, 9, 7)));
        }

        [Fact]
        public void DoubleFormattingRoundsToTheGivenPlaces()
        {
            Assert.Equal("1.234,50", DoubleUtil.getDoubleFormatted(1234.5m, 1031));
            Assert.Equal("2,346", DoubleUtil.getDoubleFormatted(2.3456m, 1031, 3));
        }

        [Fact]
        public void MultiDictionaryKeepsOneEntryPerKey()
        {
            var dictionary = new MultiDictionary();
            Assert.True(dictionary.Add(new KeyValueValue(7, 1, 2)));
            Assert.False(dictionary.Add(new KeyValueValue(7, 3, 4)));
            Assert.True(dictionary.Contains(7));
            KeyValueValue found = null;
            Assert.True(dictionary.TryGet(7, ref found));
            Assert.Equal(1, found.Value1);
            Assert.True(dictionary.Remove(7));
            Assert.False(dictionary.Contains(7));
            Assert.False(dictionary.Remove(7));
        }

        [Fact]
        public void SettingTextsBecomeNullableNumbers()
        {
            var previous = CultureInfo.CurrentCulture;
            try
            {
                CultureInfo.CurrentCulture = new CultureInfo("de-DE");
                Assert.Equal(7.5, ConvertNullable.ToNullableDouble("7,5"));
                Assert.Null(ConvertNullable.ToNullableDouble(" "));
                Assert.Null(ConvertNullable.ToNullableDouble("abc"));
                Assert.Equal(15, ConvertNullable.ToNullableInt("15"));
                Assert.Null(ConvertNullable.ToNullableInt(null));
            }
            finally
            {
                CultureInfo.CurrentCulture = previous;
            }
        }

        [Fact]
        public void WorkingTimeRuleCountsItsShare()
        {
            var definition = new ArbeitszeitDefinition { WorkTime = 8, Prozentual = 50 };
            Assert.Equal(480, definition.Minuten());
            Assert.Equal(240, definition.BerechnetTimeInMinuten());
            Assert.Equal(EvroLor.Utils.WorkWeekDay.Sonntag, ArbeitszeitDefinition.TransformToWorkWeekDay(DayOfWeek.Sunday));
            Assert.Equal(EvroLor.Utils.WorkWeekDay.Montag, ArbeitszeitDefinition.TransformToWorkWeekDay(DayOfWeek.Monday));
        }

        [Fact]
        public void UrlValuesAreInvariantAndEscaped()
        {
            Assert.Equal("42", 42L.SerializeForUrl("g"));
            var date = new DateTimeOffset(2024, 1, 2, 3, 4, 5, TimeSpan.FromHours(1));
            Assert.Equal("2024-01-02T03%3A04%3A05.0000000%2B01%3A00", date.SerializeForUrl("o"));
        }

        [Fact]
        public void XmlTextIsEscaped()
        {
            Assert.Equal("a &lt;b&gt; &amp; &quot;c&quot;", XmlUtil.XMLEncode("a <b> & \"c\""));
        }
    }
}
