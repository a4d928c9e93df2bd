/*
 * Tests the Utils model classes without a database: calendar entries (collision, length, status
 * from the change history, deputies, remaining leave), holiday date rules and date-list trees,
 * message helpers, and surcharge rules and totals. Entries are built by helpers around a fixed
 * Monday, so expected results read as day offsets from it. Every test builds its own objects, and
 * nothing is shared between tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using Xunit;

namespace Zeiterfassung.Tests
{
    public class UtilsCalendarEntryTests
    {
        /// <summary>
        /// A Monday, so offsets 5 and 6 fall on the weekend and negative offsets reach into the
        /// previous week.
        /// </summary>
        private static readonly DateTime Monday = new DateTime(2024, 5, 6);

        /// <summary>
        /// Changes are added in order, and the last one added counts as the newest; id defaults to
        /// 0, so two default entries share that id.
        /// </summary>
        private static CalendarEntry Entry(DateTime start, DateTime end, ulong id = 0, params string[] changes)
        {
            var entry = new CalendarEntry { ID = id, EntryStart = start, EntryEnd = end };
            foreach (string change in changes)
                entry.ChangeEntries.Add(new CalendarEntryChange(change));
            return entry;
        }

        /// <summary>
        /// The same label fills both parts of the day time; the default is a whole day.
        /// </summary>
        private static CalendarEntry Day(int offset, string dayTime = "ALL_DAY")
        {
            var entry = Entry(Monday.AddDays(offset), Monday.AddDays(offset));
            entry.EntryDayTime = new CalendarEntryDayTime(dayTime, dayTime);
            return entry;
        }

        [Fact]
        public void EntriesCollideWhenTheirDaysOverlapIncludingTheLastDay()
        {
            var week = Entry(Monday, Monday.AddDays(2), 1);
            // The week runs Monday to Wednesday; an entry from Tuesday overlaps it, and Day(2)
            // hits only Wednesday, so the last day counts as covered.
            Assert.True(week.collidesWith(Entry(Monday.AddDays(1), Monday.AddDays(5), 2), false));
            Assert.True(week.collidesWith(Day(2), false));
            Assert.True(Day(0).collidesWith(Day(0), false));
            Assert.False(week.collidesWith(Entry(Monday.AddDays(3), Monday.AddDays(4), 2), false));
            // Same range and the same id 1 count as the same entry, not a collision, whereas two
            // entries with id 0 still collide.
            Assert.False(week.collidesWith(Entry(Monday, Monday.AddDays(2), 1), false));
        }

        [Fact]
        public void HalfDaysAndTimedEntriesCollideOnlyWhereTheyOverlap()
        {
            Assert.False(Day(0, "MORNING").collidesWith(Day(0, "AFTERNOON"), false));
            Assert.True(Day(0, "MORNING").collidesWith(Day(0), false));
            // Saturday to Monday ending in the morning, so Monday afternoon stays free.
            var endsAtNoon = Entry(Monday.AddDays(-2), Monday);
            endsAtNoon.EndVormittag = true;
            Assert.False(endsAtNoon.collidesWith(Day(0, "AFTERNOON"), false));

            // Timed entries from 8 to 10 and from 14 to 16 o'clock do not meet, but either one
            // collides with the whole day.
            var early = Entry(Monday.AddHours(8), Monday.AddHours(10));
            Assert.False(early.collidesWith(Entry(Monday.AddHours(14), Monday.AddHours(16)), false));
            Assert.True(early.collidesWith(Day(0), false));
        }

        [Fact]
        public void DeletedEntriesCollideOnlyWhenNotIgnored()
        {
            var leave = Entry(Monday, Monday.AddDays(2), 1, "APPLICATION");
            var cancelled = Entry(Monday, Monday.AddDays(2), 2, "APPLICATION", "CANCELATION");
            Assert.True(leave.collidesWith(cancelled, false));
            // The second argument set to true skips entries whose newest change is a cancellation;
            // a null entry gives false.
            Assert.False(leave.collidesWith(cancelled, true));
            Assert.False(leave.collidesWith(null, false));
        }

        [Fact]
        public void TotalLengthInDaysCountsTheEndDayAndHalfDays()
        {
            // Monday to Wednesday counts the end day too: 3 days.
            Assert.Equal(3m, Entry(Monday, Monday.AddDays(2)).TotalLengthInDays);

            var afternoonStart = Entry(Monday, Monday.AddDays(2));
            // An afternoon start removes half a day, 2.5; ending in the morning removes another
            // half, 2.
            afternoonStart.StartNachmittag = true;
            Assert.Equal(2.5m, afternoonStart.TotalLengthInDays);
            afternoonStart.EndVormittag = true;
            Assert.Equal(2m, afternoonStart.TotalLengthInDays);

            Assert.Equal(1m, Day(0).TotalLengthInDays);
            Assert.Equal(0.5m, Day(0, "MORNING").TotalLengthInDays);
            Assert.Equal(0.5m, Day(0, "AFTERNOON").TotalLengthInDays);
        }

        [Fact]
        public void StatusIsTheNewestChange()
        {
            // With no change recorded the status reads as CREATE.
            Assert.Equal("CREATE", Entry(Monday, Monday).ActualStatus);

            var planned = Entry(Monday, Monday, 1, "PLAN");
            // A planned entry counts for IstPending and IstNochNichtAbgeschickt but not for
            // IsPending; only the four states below make IsPending true.
            Assert.True(planned.IstNochNichtAbgeschickt);
            Assert.True(planned.IstPending);
            Assert.False(planned.IsPending);

            foreach (string pending in new[] { "APPLICATION", "PARTIALAPPROVAL", "DEPUTYAPPROVAL", "CANCELAPPLICATION" })
                Assert.True(Entry(Monday, Monday, 1, "PLAN", pending).IsPending, pending);

            var approved = Entry(Monday, Monday, 1, "APPLICATION", "APPROVAL");
            Assert.Equal("APPROVAL", approved.ActualStatus);
            Assert.True(approved.IsCompleted);
            Assert.False(approved.IsPending);

            Assert.True(Entry(Monday, Monday, 1, "APPLICATION", "DISAPPROVAL").IsDeleted);
            Assert.True(Entry(Monday, Monday, 1, "APPROVAL", "CANCELATION").IsDeleted);
            // A trailing VIRTUAL change is skipped, so the application before it is returned.
            Assert.Equal("APPLICATION", Entry(Monday, Monday, 1, "APPLICATION", "VIRTUAL").LastNonVirtualChange.ChangeID);
        }

        [Fact]
        public void DeputiesCountAndAnswerEachForThemselves()
        {
            var entry = Entry(Monday, Monday);
            entry.Deputy = new AbsenceUser(7, "Berg", "Anna");
            entry.deputyStatus1 = DeputyStatus.Approved;
            entry.Deputy3 = new AbsenceUser(8, "Kurz", "Ben");
            entry.deputyStatus3 = DeputyStatus.Disapproved;
            // A deputy with user id 0 fills slot 2, and DeputyCount leaves it out: 2, not 3.
            entry.Deputy2 = new AbsenceUser(0, "Leer", "Kein");

            Assert.Equal(2, entry.DeputyCount);
            Assert.True(entry.isDeputy(8));
            Assert.False(entry.isDeputy(9));
            // Each deputy is checked against the status of its own slot, so deputy 8 matches
            // Disapproved only.
            Assert.True(entry.isDeputyAndStatus(7, DeputyStatus.Approved));
            Assert.False(entry.isDeputyAndStatus(8, DeputyStatus.Approved));
            Assert.True(entry.isDeputyAndStatus(8, DeputyStatus.Disapproved));
        }

        [Fact]
        public void DeputiesMustApproveOnlyWhenGloballyOnAndTheTypeAsks()
        {
            var entry = Entry(Monday, Monday);
            entry.Type = new CalendarEntryType { DeputyActivation = DeputyTypesOfActivation.Optional };
            // Without any deputy, neither approval nor an info message is due.
            Assert.False(entry.isStellvetreterMussGenehmigt(true));
            Assert.False(entry.isInfoNachtichtSoll(true));

            entry.Deputy = new AbsenceUser(7, "Berg", "Anna");
            // The argument is the global switch: when on, an optional type needs the deputy's
            // approval; when off, an info message is due instead.
            Assert.True(entry.isStellvetreterMussGenehmigt(true));
            Assert.False(entry.isInfoNachtichtSoll(true));
            Assert.False(entry.isStellvetreterMussGenehmigt(false));
            Assert.True(entry.isInfoNachtichtSoll(false));

            // NONE means no approval even with the switch on, only the info message.
            entry.Type.DeputyActivation = DeputyTypesOfActivation.NONE;
            Assert.False(entry.isStellvetreterMussGenehmigt(true));
            Assert.True(entry.isInfoNachtichtSoll(true));
        }

        [Fact]
        public void RemainingLeaveSubtractsApprovedLeaveAndOptionallyApplications()
        {
            var leaveType = new CalendarEntryType { CalClass = "LEAVESUB_ABSENCE", ChargeValue = 1m };
            // Builds leave of a given length from an offset, with one day entry per calendar day,
            // each weighted 1.
            CalendarEntry Leave(int offset, int days, params string[] changes)
            {
                var entry = Entry(Monday.AddDays(offset), Monday.AddDays(offset + days - 1), 0, changes);
                entry.Type = leaveType;
                entry.EntryDays = Enumerable.Range(0, days).Select(d => new CalendarEntryDay(Monday.AddDays(offset + d), 1m)).ToList();
                return entry;
            }

            // The entitlement is 30 plus 2 extra, so 32 before any leave is taken.
            var list = new CalendarEntryList { SpareLeaveInDays = 30m, ExtraLeaveInDays = 2m };
            list.Add(Leave(0, 3, "APPROVAL"));
            list.Add(Leave(7, 2, "APPLICATION"));
            list.Add(Leave(14, 5, "APPLICATION", "DISAPPROVAL"));
            var sick = Leave(21, 4, "APPROVAL");
            sick.Type = new CalendarEntryType { CalClass = "SICKNESS", ChargeValue = 1m };
            list.Add(sick);

            // Only approved leave counts: 32 - 3 = 29, while the disapproved leave and the
            // sickness are left out. With true the open application counts as well: 29 - 2 = 27.
            Assert.Equal(29m, list.GetRemainingLeaveInDays(false));
            Assert.Equal(27m, list.GetRemainingLeaveInDays(true));
            // Only days before the given date count: before Monday none, 32; before Wednesday the
            // approved Monday and Tuesday, 30.
            Assert.Equal(32m, list.LeaveRemainingTill(Monday, true));
            Assert.Equal(30m, list.LeaveRemainingTill(Monday.AddDays(2), true));
        }
    }

    public class UtilsDateTests
    {
        private static CalendarDate Fixed(int month, int day)
        {
            // The stored year is a leap year, so a 29 February rule can be kept at all.
            return new CalendarDate { DateValue = new DateTime(2000, month, day) };
        }

        [Fact]
        public void FixedDateKeepsDayAndMonthInAnyYear()
        {
            Assert.Equal(new DateTime(2024, 12, 25), Fixed(12, 25).GetHolidayValue(2024));
            Assert.Equal(new DateTime(2031, 10, 3), Fixed(10, 3).GetHolidayValue(2031));
            // In a year without 29 February, the rule falls back to the 28th.
            Assert.Equal(new DateTime(2023, 2, 28), Fixed(2, 29).GetHolidayValue(2023));
            Assert.True(Fixed(5, 1).IsOnDate(new DateTime(2026, 5, 1)));
        }

        [Fact]
        public void EasterRelatedDatesAreOffsetFromEasterSunday()
        {
            // Offset 0 gives Easter Sunday itself, which moves between years.
            var easter = new CalendarDate { CalendarDateType = "RELATED_TO_EASTER" };
            Assert.Equal(new DateTime(2019, 4, 21), easter.GetHolidayValue(2019));
            Assert.Equal(new DateTime(2024, 3, 31), easter.GetHolidayValue(2024));
            Assert.Equal(new DateTime(2025, 4, 20), easter.GetHolidayValue(2025));
            Assert.Equal(new DateTime(2038, 4, 25), easter.GetHolidayValue(2038));

            var goodFriday = new CalendarDate { CalendarDateType = "RELATED_TO_EASTER", OffsetDays = -2 };
            // Easter plus 49 days is Whit Sunday, so offset 50 is Whit Monday; offset -2 is Good
            // Friday.
            var whitMonday = new CalendarDate { CalendarDateType = "RELATED_TO_EASTER", OffsetDays = 50 };
            Assert.Equal(new DateTime(2024, 3, 29), goodFriday.GetHolidayValue(2024));
            Assert.Equal(new DateTime(2024, 5, 20), whitMonday.GetHolidayValue(2024));
        }

        [Fact]
        public void RelatedComplexAndSwitchedDates()
        {
            var christmas = Fixed(12, 25);
            // A related date takes the other date's value in the same year and adds its offset:
            // the 25th gives the 26th.
            var boxingDay = new CalendarDate { CalendarDateType = "RELATED_TO_OTHER", RelatedCalendarDate = christmas, OffsetDays = 1 };
            Assert.Equal(new DateTime(2024, 12, 26), boxingDay.GetHolidayValue(2024));

            // Second Sunday in May.
            var mothersDay = new CalendarDate { CalendarDateType = "COMPLEX", ComplexMonth = 5, SwitchWeekDay1 = 7, CalendarWeekOffset = 1 };
            Assert.Equal(new DateTime(2024, 5, 12), mothersDay.GetHolidayValue(2024));
            Assert.Equal(new DateTime(2025, 5, 11), mothersDay.GetHolidayValue(2025));

            // A Saturday moves to Monday, a Sunday to Monday.
            var moved = Fixed(12, 25);
            moved.SwitchWeekDay1 = 6;
            moved.OffsetDaysSWD1 = 2;
            moved.SwitchWeekDay2 = 7;
            moved.OffsetDaysSWD2 = 1;
            // The first year's 25th is a Saturday, so 2 days later, the 27th; the next year's is a
            // Sunday, so 1 day later, the 26th; a Wednesday stays as it is.
            Assert.Equal(new DateTime(2021, 12, 27), moved.GetHolidayValue(2021));
            Assert.Equal(new DateTime(2022, 12, 26), moved.GetHolidayValue(2022));
            Assert.Equal(new DateTime(2024, 12, 25), moved.GetHolidayValue(2024));
        }

        [Fact]
        public void RegionInheritsTheDatesOfTheListsAboveIt()
        {
            var country = new Datelist { DateListID = 1 };
            country.Dates.Add(Fixed(10, 3));
            var state = new Datelist { DateListID = 2, Parent = country };
            state.Dates.Add(Fixed(1, 6));
            var town = new Datelist { DateListID = 3, Parent = state };
            town.Dates.Add(Fixed(8, 8));

            // The town's own date comes first, then each list above it, walking up through Parent;
            // values keep their stored year.
            Assert.Equal(new[] { new DateTime(2000, 8, 8), new DateTime(2000, 1, 6), new DateTime(2000, 10, 3) },
                town.GetAllDates().Select(d => d.DateValue));
            // The top list has no parent and returns only its own date.
            Assert.Single(country.GetAllDates());
        }

        [Fact]
        public void AllDateListsComeEachBeforeItsChildren()
        {
            var a = new Datelist { DateListID = 1 };
            var a1 = new Datelist { DateListID = 2 };
            var a11 = new Datelist { DateListID = 3 };
            var a2 = new Datelist { DateListID = 4 };
            var b = new Datelist { DateListID = 5 };
            a.Children.Add(a1);
            a.Children.Add(a2);
            a1.Children.Add(a11);

            // Depth first, each list before its children: a, a1, a11, a2, then b; the null item is
            // skipped.
            var all = new DateListCollection { a, null, b }.GetAllDateListsRecursive();
            Assert.Equal(new[] { 1, 2, 3, 4, 5 }, all.Select(l => l.DateListID));
        }
    }

    public class UtilsMessageTests
    {
        [Fact]
        public void WarningLevelGivesTheHeaviestActionType()
        {
            // Flags are combined, and the heaviest one sets the type: Error, ActionAborted or
            // Forbidden give Error even alongside a warning level, and NONE or NoAction alone give
            // Information.
            Assert.Equal(AType.Information, ActionMessageEX.ATypeFromWarningLevel(EntryCreationWarningLevel.NONE));
            Assert.Equal(AType.Information, ActionMessageEX.ATypeFromWarningLevel(EntryCreationWarningLevel.NoAction));
            Assert.Equal(AType.Warning, ActionMessageEX.ATypeFromWarningLevel(EntryCreationWarningLevel.LEVEL_1));
            Assert.Equal(AType.Warning, ActionMessageEX.ATypeFromWarningLevel(EntryCreationWarningLevel.WarningOnCreate | EntryCreationWarningLevel.NoAction));
            Assert.Equal(AType.Error, ActionMessageEX.ATypeFromWarningLevel(EntryCreationWarningLevel.Error | EntryCreationWarningLevel.LEVEL_1));
            Assert.Equal(AType.Error, ActionMessageEX.ATypeFromWarningLevel(EntryCreationWarningLevel.ActionAborted));
            Assert.Equal(AType.Error, ActionMessageEX.ATypeFromWarningLevel(EntryCreationWarningLevel.Forbidden));
        }

        [Fact]
        public void TemplateParameterReplacesEveryPlaceholderOfTheKey()
        {
            string text = "{entryType} for {applicant}: {applicant} asks.";
            // Every placeholder of the key, in braces, is replaced, while those of other keys
            // remain.
            Assert.Equal("{entryType} for Anna Berg: Anna Berg asks.", MailFunctions.SetTemplateParameter(text, "applicant", "Anna Berg"));
            // A null value removes the placeholder, an unknown key leaves the text as it was, and
            // null text gives null.
            Assert.Equal("{entryType} for :  asks.", MailFunctions.SetTemplateParameter(text, "applicant", null));
            Assert.Equal(text, MailFunctions.SetTemplateParameter(text, "startDate", "6.5.2024"));
            Assert.Null(MailFunctions.SetTemplateParameter(null, "applicant", "Anna Berg"));
        }
    }

    public class UtilsSurchargeTests
    {
        /// <summary>
        /// A Saturday, in force under the shift rule.
        /// </summary>
        private static readonly DateTimeOffset Day = new DateTimeOffset(2024, 6, 1, 10, 0, 0, TimeSpan.Zero);

        /// <summary>
        /// Three rules in order of ValidFrom, the last one marked deleted.
        /// </summary>
        private static ZuschlagEinstellungen Settings()
        {
            var settings = new ZuschlagEinstellungen();
            settings.Zuschlagen.Add(new Zuschlag { ValidFrom = new DateTime(2023, 1, 1), Typ = ZuschlagTyp.Standardzuschlag, SamtagZuschlag = 10, SonntagZuschlag = 50, FeiertagZuschlag = 100, NachtZuschlag = 25 });
            settings.Zuschlagen.Add(new Zuschlag { ValidFrom = new DateTime(2024, 1, 1), Typ = ZuschlagTyp.Schichtzuschlag, SamtagZuschlag = 20, SonntagZuschlag = 50, FeiertagZuschlag = 125, NachtZuschlag = 25, SonntagTaxFree = true, NachtTaxFree = true });
            settings.Zuschlagen.Add(new Zuschlag { ValidFrom = new DateTime(2024, 3, 1), Typ = ZuschlagTyp.NotActive, IsDeleted = true });
            return settings;
        }

        [Fact]
        public void TheRuleInForceIsTheLatestValidOneNotDeleted()
        {
            var settings = Settings();
            // Before the first rule nothing is in force, and the value is 0; the deleted rule is
            // passed over, so the shift rule still applies at Day.
            Assert.Equal(ZuschlagTyp.NotActive, settings.GetZuschlagTyp(new DateTimeOffset(2022, 12, 31, 0, 0, 0, TimeSpan.Zero)));
            Assert.Equal(ZuschlagTyp.Standardzuschlag, settings.GetZuschlagTyp(new DateTimeOffset(2023, 12, 31, 23, 0, 0, TimeSpan.Zero)));
            Assert.Equal(ZuschlagTyp.Schichtzuschlag, settings.GetZuschlagTyp(new DateTimeOffset(2024, 1, 1, 0, 0, 0, TimeSpan.Zero)));
            Assert.Equal(ZuschlagTyp.Schichtzuschlag, settings.GetZuschlagTyp(Day));
            Assert.Equal(10, settings.GetZuschlagValue(new DateTimeOffset(2023, 6, 1, 0, 0, 0, TimeSpan.Zero), ZuschlagComb.Saturday, false));
            Assert.Equal(0, settings.GetZuschlagValue(new DateTimeOffset(2022, 6, 1, 0, 0, 0, TimeSpan.Zero), ZuschlagComb.Saturday, false));
        }

        [Fact]
        public void NightAddsAndAWeekendHolidayAddsOnlyWhenDoubled()
        {
            var settings = Settings();
            // From the shift rule: Saturday 20; Sunday night 50 + 25 = 75; a Sunday holiday takes
            // the holiday's 125 unless doubled, then 50 + 125 = 175; a holiday night 125 + 25 =
            // 150.
            Assert.Equal(20, settings.GetZuschlagValue(Day, ZuschlagComb.Saturday, false));
            Assert.Equal(75, settings.GetZuschlagValue(Day, ZuschlagComb.SundayNightshift, false));
            Assert.Equal(125, settings.GetZuschlagValue(Day, ZuschlagComb.SundayHoliday, false));
            Assert.Equal(175, settings.GetZuschlagValue(Day, ZuschlagComb.SundayHoliday, true));
            Assert.Equal(150, settings.GetZuschlagValue(Day, ZuschlagComb.HolidayNightshift, false));
            Assert.Equal(0, settings.GetZuschlagValue(Day, ZuschlagComb.Ueberstunden, false));

            // Sunday and night are both tax-free under the shift rule, but Saturday is not, so
            // only the first combination is.
            Assert.True(settings.IsTaxFree(Day, ZuschlagComb.SundayNightshift));
            Assert.False(settings.IsTaxFree(Day, ZuschlagComb.SaturdayNightshift));
        }

        [Fact]
        public void TheHigherKindOfTimeWinsOrAWeekendHolidayIsCombined()
        {
            var settings = Settings();
            // The larger rate wins: holiday 125 over Sunday 50, night 25 over Saturday 20, Sunday
            // 50 over night 25 even when doubling. Only Sunday with holiday and doubling becomes
            // the combined kind.
            Assert.Equal(ZuschlagComb.Holiday, settings.GetHoherer(Day, ZuschlagComb.Sunday, ZuschlagComb.Holiday, false));
            Assert.Equal(ZuschlagComb.SundayHoliday, settings.GetHoherer(Day, ZuschlagComb.Sunday, ZuschlagComb.Holiday, true));
            Assert.Equal(ZuschlagComb.Nightshift, settings.GetHoherer(Day, ZuschlagComb.Saturday, ZuschlagComb.Nightshift, false));
            Assert.Equal(ZuschlagComb.Sunday, settings.GetHoherer(Day, ZuschlagComb.Sunday, ZuschlagComb.Nightshift, true));
            Assert.Equal(ZuschlagComb.Nightshift, settings.GetHoherer(Day, ZuschlagComb.NoZuschlag, ZuschlagComb.Nightshift, false));
        }

        [Fact]
        public void SurchargeValuesAreWeightedAndSummedPerDay()
        {
            var werte = new ZuschlagWerte(1, 2024, 6);
            var saturday = new DateTime(2024, 6, 1);
            // Two Saturday pieces of 2 hours at 25 percent, one hour of Saturday night at 50
            // percent with the last flag set, and 20 minutes at 25 percent taken away.
            werte.AddTagValue(ZuschlagComb.Saturday, saturday.AddHours(9), TimeSpan.FromHours(2), 25, false);
            werte.AddTagValue(ZuschlagComb.Saturday, saturday.AddHours(14), TimeSpan.FromHours(2), 25, false);
            werte.AddTagValue(ZuschlagComb.SaturdayNightshift, saturday.AddHours(22), TimeSpan.FromHours(1), 50, true);
            werte.RemoveValue(ZuschlagComb.Saturday, saturday, TimeSpan.FromMinutes(20), 25);

            // Saturday: (120 + 120 - 20) minutes times 25 percent = 55; the day adds 60 times 50
            // percent = 30, giving 85. The month sum with true keeps only the flagged 30, and with
            // false the other 55.
            Assert.Equal(TimeSpan.FromMinutes(55), werte.GetValues()[ZuschlagComb.Saturday]);
            Assert.Equal(TimeSpan.FromMinutes(85), werte.GetSumValueOfTagOfProzent(saturday));
            Assert.Equal(TimeSpan.FromMinutes(30), werte.GetSumOfMonatOfProzent(saturday, true));
            Assert.Equal(TimeSpan.FromMinutes(55), werte.GetSumOfMonatOfProzent(saturday, false));
        }
    }
}
