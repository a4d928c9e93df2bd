/*
 * Converts calendar entries and users of the absence module and checks the resulting work-time
 * flags, classes and day parts, then checks which parts an overtime key compares. Every entry runs
 * from 8:00 to 10:00 on one fixed day, so the from-to conversions can be checked against those
 * hours.
 */
using System;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Database;
using EvroLor.Utils;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// 012's conversions of absence-module data into time-tracking data, which decide what a day's
    /// calendar entries count as (work time or not, whole/half day or from-to) for booking and the
    /// month figures, and the key that matches overtime entries.
    /// </summary>
    public class LogicConversionTests
    {
        private static readonly DateTime Day = new DateTime(2024, 3, 5);

        /// <summary>
        /// Both day-time parts get the same text; the type carries the class name, the absence flag
        /// and an optional target time.
        /// </summary>
        private static CalendarEntry Entry(string calClass, bool absence, string dayTime = "ALL_DAY", TimeSpan? sollZeit = null)
        {
            return new CalendarEntry
            {
                EntryStart = Day.AddHours(8),
                EntryEnd = Day.AddHours(10),
                EntryDayTime = new CalendarEntryDayTime(dayTime, dayTime),
                Type = new CalendarEntryType { CalClass = calClass, IsAbsence = absence, SollZeit = sollZeit }
            };
        }

        [Fact]
        public void OnlyPresencesAndAbsencesWithTargetTimeCountAsWorkTime()
        {
            // A presence counts as work time and a sickness absence does not; an absence with a
            // target time counts and keeps its four hours.
            Assert.True(Entry("LEAVEMOD_PRESENCE", false).ToZeiterfassungEvent().IsWorkTime);
            Assert.False(Entry("SICKNESS", true).ToZeiterfassungEvent().IsWorkTime);

            var withTarget = Entry("ABSENCE_MIT_SOLLZEIT", true, sollZeit: TimeSpan.FromHours(4)).ToZeiterfassungEvent();
            Assert.True(withTarget.IsWorkTime);
            Assert.Equal(EventClass.SOLLZEIT_MOD_ABSENCE_TIME, withTarget.Class);
            Assert.Equal(TimeSpan.FromHours(4), withTarget.SollZeit);
        }

        [Fact]
        public void EntryClassesAndDayPartsMapToEventKinds()
        {
            Assert.Equal(EventClass.HOLIDAY_ABSENCE, Entry("LEAVESUB_ABSENCE", true).ToZeiterfassungEvent().Class);
            Assert.Equal(EventClass.SICK_ABSENCE, Entry("SICKNESS", true).ToZeiterfassungEvent().Class);
            Assert.Equal(EventClass.ZE_MOD_ABSENCE_DAYS, Entry("ZE_MOD_ABSENCE_DAYS", true).ToZeiterfassungEvent().Class);
            // A class name without a mapping of its own becomes OTHER.
            Assert.Equal(EventClass.OTHER, Entry("SOMETHING_ELSE", true).ToZeiterfassungEvent().Class);

            Assert.Equal(EventTimeTypes.FULL_DAY, Entry("SICKNESS", true, "ALL_DAY").ToZeiterfassungEvent().TimeType);
            Assert.Equal(EventTimeTypes.MORNING, Entry("SICKNESS", true, "MORNING").ToZeiterfassungEvent().TimeType);
            Assert.Equal(EventTimeTypes.AFTERNOON, Entry("SICKNESS", true, "AFTERNOON").ToZeiterfassungEvent().TimeType);
            // A whole-day event carries no start time, even though the entry runs from 8:00 to
            // 10:00.
            Assert.Null(Entry("SICKNESS", true).ToZeiterfassungEvent().StartTime);
        }

        [Fact]
        public void OvertimeEntriesBecomeFromToTimeWhateverTheirDayPart()
        {
            // Even when only the morning is given, the overtime entry becomes a from-to event with
            // the entry's own times.
            var ev = Entry("OVERTIME_TAKEN", true, "MORNING").ToZeiterfassungEvent();

            Assert.Equal(EventTimeTypes.TIME, ev.TimeType);
            Assert.Equal(EventClass.ZE_MOD_ABSENCE_TIME, ev.Class);
            // Start and end are the entry's times converted to DateTimeOffset with the local
            // offset.
            Assert.Equal(new DateTimeOffset(Day.AddHours(8)), ev.StartTime);
            Assert.Equal(new DateTimeOffset(Day.AddHours(10)), ev.EndTime);
        }

        [Fact]
        public void HiddenAndInvisibleUsersBecomeHiddenAndDeleted()
        {
            // The ID is kept; Visible false gives IsDeleted and AppVisible false gives IsHidden,
            // each independently of the other.
            var visible = new AbsenceUser(17, "Muster", "Erika") { Visible = true, AppVisible = true }.ToZeiterfassungUser();
            Assert.Equal(17, visible.ID);
            Assert.False(visible.IsDeleted);
            Assert.False(visible.IsHidden);

            var gone = new AbsenceUser(18, "Muster", "Max") { Visible = false, AppVisible = false }.ToZeiterfassungUser();
            Assert.True(gone.IsDeleted);
            Assert.True(gone.IsHidden);

            var appHidden = new AbsenceUser(19, "Muster", "Eva") { Visible = true, AppVisible = false }.ToZeiterfassungUser();
            Assert.False(appHidden.IsDeleted);
            Assert.True(appHidden.IsHidden);
        }

        [Fact]
        public void OvertimeKeyMatchesOnTheCalendarDayAndEveryOtherPart()
        {
            // Only the calendar day of the date is compared: 8:00 and 17:00 of the same day match
            // and the next day does not, while a change in any single other argument breaks the
            // match.
            var key = new UeberstundeKey(true, Day.AddHours(8), UeberstundenkontoTyp.Standard, UberstundenEintragArt.Abfeiern, false);

            Assert.True(key.isSame(true, Day.AddHours(17), UeberstundenkontoTyp.Standard, UberstundenEintragArt.Abfeiern, false));
            Assert.False(key.isSame(true, Day.AddDays(1), UeberstundenkontoTyp.Standard, UberstundenEintragArt.Abfeiern, false));
            // Day is midnight of the same day here, so only the first flag differs.
            Assert.False(key.isSame(false, Day, UeberstundenkontoTyp.Standard, UberstundenEintragArt.Abfeiern, false));
            Assert.False(key.isSame(true, Day, UeberstundenkontoTyp.Urlaub, UberstundenEintragArt.Abfeiern, false));
            Assert.False(key.isSame(true, Day, UeberstundenkontoTyp.Standard, UberstundenEintragArt.Auszahlen, false));
            Assert.False(key.isSame(true, Day, UeberstundenkontoTyp.Standard, UberstundenEintragArt.Abfeiern, true));
        }
    }
}
