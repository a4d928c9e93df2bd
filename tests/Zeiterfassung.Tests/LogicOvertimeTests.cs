/*
 * Checks MonatsberichtService.BerechneUeberstundenAktuell, which runs the month's overtime over
 * target through expiry, monthly cap, withdrawals and account cap. It returns each intermediate
 * figure and flag in UeberstundenMonatswerte, and takes a closed month's stored figures in place
 * of recalculating. Also checks the surcharge threshold from BerechneMonatsArbeitszeit, and how
 * UeberstundenService.GetHinweis builds the month report's note markers. All figures are hours as
 * doubles, compared to six decimals.
 */
using System;
using System.Collections.Generic;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Logic.Service;
using EvroLor.Utils;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The month's overtime chain (expiry, monthly cap, withdrawals, account cap) that month closing
    /// and the overtime and month reports rest on, and the threshold of the overtime surcharge.
    /// </summary>
    public class LogicOvertimeTests
    {
        /// <summary>
        /// Gives withdrawal durations in hours; the net withdrawal is paid + taken + reduction −
        /// credit.
        /// </summary>
        private static UeberstundenEntnommen Taken(double paid = 0, double taken = 0, double credit = 0, double reduction = 0)
        {
            return new UeberstundenEntnommen
            {
                AusbezahltArbeitszeit = TimeSpan.FromHours(paid),
                GenommenArbeitszeit = TimeSpan.FromHours(taken),
                UberstundenGutSchrift = TimeSpan.FromHours(credit),
                UberstundenReduzierung = TimeSpan.FromHours(reduction)
            };
        }

        /// <summary>
        /// Passes null as the stored figures, so every value is recalculated from the arguments.
        /// </summary>
        private static UeberstundenMonatswerte Open(double carried, double diff, double expiry, double? monthCap, bool minusCounts, double? accountCap, UeberstundenEntnommen taken = null)
        {
            return MonatsberichtService.BerechneUeberstundenAktuell(carried, diff, expiry, monthCap, minusCounts, accountCap, taken ?? Taken(), null);
        }

        [Fact]
        public void ExpiryThenMonthCapThenWithdrawalThenAccountCap()
        {
            // 12 h over target, 5 h expire, 4 h month cap, 1 h withdrawn, 10 h carried, 12 h account cap.
            var r = Open(10, 12, 5, 4, true, 12, Taken(taken: 1));

            Assert.True(r.IstVerfallen);
            Assert.Equal(5, r.Verfallen, 6);
            Assert.Equal(7, r.NachVerfall, 6);
            Assert.True(r.IstGekappt);
            Assert.Equal(3, r.Gekappt, 6);
            Assert.Equal(4, r.NachKappung, 6);
            Assert.Equal(3, r.NachEntnahme, 6);
            // After the 1 h withdrawal, 10 carried + 3 = 13 exceeds the 12 h account cap, so 1 h
            // expires and the balance stops at 12.
            Assert.True(r.IstVerfall_KontoMax);
            Assert.Equal(1, r.Verfall_KontoMax, 6);
            Assert.Equal(12, r.StandardkontoAktuell, 6);
        }

        [Fact]
        public void WithoutCapsTheRestIsAddedToTheCarriedBalance()
        {
            // 12 − 5 expired = 7; with no caps, 10 + 7 = 17.
            var r = Open(10, 12, 5, null, true, null);

            Assert.False(r.IstGekappt);
            Assert.Equal(7, r.NachKappung, 6);
            Assert.False(r.IstVerfall_KontoMax);
            Assert.Equal(17, r.StandardkontoAktuell, 6);
        }

        [Fact]
        public void OvertimeNotAboveTheExpiryAllExpiresButWithdrawalsStillCount()
        {
            // Overtime of 2 h does not exceed the 5 h expiry, so all 2 h expire (not 5) and
            // nothing is left to cap. The 2 h paid out still lower the balance, 10 − 2 = 8.
            var r = Open(10, 2, 5, 4, true, null, Taken(paid: 2));

            Assert.True(r.IstVerfallen);
            Assert.Equal(2, r.Verfallen, 6);
            Assert.Equal(0, r.NachVerfall, 6);
            Assert.False(r.IstGekappt);
            Assert.Equal(-2, r.NachEntnahme, 6);
            Assert.Equal(8, r.StandardkontoAktuell, 6);
        }

        [Fact]
        public void MinusHoursPassThroughOnlyWhenTheyCount()
        {
            // Negative difference skips expiry and cap. −3 − 1 taken = −4, so 10 − 4 = 6.
            var counted = Open(10, -3, 5, 4, true, null, Taken(taken: 1));
            Assert.False(counted.IstVerfallen);
            Assert.Equal(-3, counted.NachKappung, 6);
            Assert.Equal(-4, counted.NachEntnahme, 6);
            Assert.Equal(6, counted.StandardkontoAktuell, 6);

            // When minus hours do not count, −3 becomes 0 and only the withdrawal lowers the
            // balance: 10 − 1 = 9.
            var ignored = Open(10, -3, 5, 4, false, null, Taken(taken: 1));
            Assert.Equal(0, ignored.NachKappung, 6);
            Assert.Equal(-1, ignored.NachEntnahme, 6);
            Assert.Equal(9, ignored.StandardkontoAktuell, 6);
        }

        [Fact]
        public void NetWithdrawalIsPaidPlusTakenPlusReductionMinusCredit()
        {
            // 2 + 3 + 1 − 4 = 2 h net withdrawal. With nothing carried, the balance goes to −2.
            var r = Open(0, 0, 0, null, true, null, Taken(paid: 2, taken: 3, credit: 4, reduction: 1));

            Assert.Equal(2, r.UeEntnommenArbeitszeit, 6);
            Assert.Equal(-2, r.StandardkontoAktuell, 6);
        }

        [Fact]
        public void AClosedMonthTakesItsStoredFiguresInsteadOfRecalculating()
        {
            // Durations are stored as seconds, the flags as bools and the balance ("kontostand")
            // as a TimeSpan.
            var stored = new StringHashMap();
            stored.Add("Verfall", 18000);          // seconds: 5 h
            stored.Add("Gekappt", 5400);           // 1.5 h
            stored.Add("Verfall_KontoMax", 3600);  // 1 h
            stored.Add("IstVerfallen", true);
            stored.Add("IstGekappt", true);
            stored.Add("kontostand", TimeSpan.FromHours(11));

            // The arguments would give other figures if recalculated (no expiry, no caps, 40 h carried).
            var r = MonatsberichtService.BerechneUeberstundenAktuell(40, 12, 0, null, true, null, Taken(taken: 1), stored);

            // Intermediate figures mix stored and passed values. 12 − 5 stored = 7; 7 − 1.5 = 5.5;
            // 5.5 − 1 taken = 4.5. The balance is the stored 11, not one based on 40 carried.
            // IstVerfall_KontoMax is expected true although only its amount was stored.
            Assert.Equal(5, r.Verfallen, 6);
            Assert.Equal(1.5, r.Gekappt, 6);
            Assert.Equal(7, r.NachVerfall, 6);
            Assert.Equal(5.5, r.NachKappung, 6);
            Assert.Equal(4.5, r.NachEntnahme, 6);
            Assert.True(r.IstVerfall_KontoMax);
            Assert.Equal(11, r.StandardkontoAktuell, 6);
        }

        [Fact]
        public void SurchargeThresholdIsWeekdaysOfTheMonthTimesHoursPerDay()
        {
            // June 2024: 20 weekdays; September 2024 (starts on a Sunday): 21; February 2024 (leap year): 21.
            Assert.Equal(160, MonatsberichtService.BerechneMonatsArbeitszeit(new DateTime(2024, 6, 17)), 6);
            // A month's weekdays times hours per day, 8 by default; any day of the month selects
            // it: 21 × 8 = 168.
            Assert.Equal(168, MonatsberichtService.BerechneMonatsArbeitszeit(new DateTime(2024, 9, 1)), 6);
            // 21 weekdays × 7.5 h = 157.5.
            Assert.Equal(157.5, MonatsberichtService.BerechneMonatsArbeitszeit(new DateTime(2024, 2, 1), 7.5), 6);
        }
    }

    /// <summary>The note column of the month report: which markers a day gets and in which order.</summary>
    public class LogicReportNoteTests
    {
        private static readonly DateTime Day = new DateTime(2024, 3, 5);

        /// <summary>
        /// Builds a one-day, all-day entry whose type ShortName is the marker GetHinweis may print.
        /// </summary>
        private static CalendarEntry Entry(int typeId, string shortName, string calClass, bool absence, int overTimeMinutes = 0)
        {
            var entry = new CalendarEntry
            {
                EntryStart = Day,
                EntryEnd = Day,
                EntryDayTime = new CalendarEntryDayTime("ALL_DAY", "ALL_DAY"),
                OverTimeMinutes = overTimeMinutes,
                Type = new CalendarEntryType { ID = typeId, ShortName = shortName, CalClass = calClass, IsAbsence = absence }
            };
            entry.ChangeEntries.Add(new CalendarEntryChange("APPROVAL"));
            return entry;
        }

        private static AuswertungMonatsberichtTagDto Tag(params CalendarEntry[] entries)
        {
            return new AuswertungMonatsberichtTagDto(new CalendarEntrysTagesDaten(new List<CalendarEntry>(entries))) { tagesdatum = Day };
        }

        [Fact]
        public void MarkersComeInOrderAndEachEntryTypeOnce()
        {
            // Two entries of type 7 must give only one "U".
            var tag = Tag(Entry(7, "U", "LEAVESUB_ABSENCE", true), Entry(7, "U", "LEAVESUB_ABSENCE", true),
                          Entry(9, "DR", "BUSINESS_TRIP", false));
            tag.keineArbeitszeitGeplant = false;

            // B comes from the correction booking and A from the absence, then the type short
            // names, joined by " | ".
            Assert.Equal("B | A | U | DR", UeberstundenService.GetHinweis(tag, new Zeitbuchung { korrekturbuchung = true }));

            // With no booking passed, B drops out too.
            tag.Feiertage = new CalendarDate { DateValue = Day, Name = "Feiertag" };
            // On a holiday the plain absence marker gives way to F; the absence type still shows.
            Assert.Equal("F | U | DR", UeberstundenService.GetHinweis(tag));

            tag.keineArbeitszeitGeplant = true;
            // With no work planned, W leads the list.
            Assert.Equal("W | F | U | DR", UeberstundenService.GetHinweis(tag));
        }

        [Fact]
        public void CreditsShowOnlyWithMinutesSurchargeEntriesNeverAndTheDayNoteWins()
        {
            var tag = Tag(Entry(20, "GS", "ZE_GUT_SCHRIFT", false), Entry(21, "RD", "ZE_REDUZIERUNG", false, 60),
                          Entry(22, "ZU", "ZUSCHLAGE_TAX_CONV", false, 90));

            // GS has no minutes and ZU never shows, so only RD remains. No entry is an absence, so
            // no A appears.
            Assert.Equal("RD", UeberstundenService.GetHinweis(tag));

            tag.dayHinweis = "manuell";
            // A day note replaces all markers, B included.
            Assert.Equal("manuell", UeberstundenService.GetHinweis(tag, new Zeitbuchung { korrekturbuchung = true }));
            // Without a day, the booking alone still gives B.
            Assert.Equal("B", UeberstundenService.GetHinweis(null, new Zeitbuchung { korrekturbuchung = true }));
        }
    }
}
