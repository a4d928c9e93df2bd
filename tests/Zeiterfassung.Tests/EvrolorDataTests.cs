/*
 * Tests the summing of start/end stamp pairs per type, and the settings classes: taking over
 * parent or global values section by section, and the fallback of the maximum work time.
 */
using System;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Xunit;

namespace Zeiterfassung.Tests
{
    public class EvrolorTimeTableEntryUtilTests
    {
        private static readonly DateTimeOffset Day = new DateTimeOffset(2024, 5, 6, 0, 0, 0, TimeSpan.FromHours(2));

        /// <summary>
        /// Builds a stamp of the given type that starts or ends at the fixed day plus the hour and
        /// minute; only the type's ID is set.
        /// </summary>
        private static TimeTableEntry Stamp(int typeId, bool isStart, int hour, int minute = 0)
        {
            return new TimeTableEntry { Type = new TimeTableType { ID = typeId }, IsStart = isStart, TimeStamp = Day.AddHours(hour).AddMinutes(minute) };
        }

        [Fact]
        public void SumsStartEndPairsOfTheType()
        {
            // The type 0 pairs 8:00–12:00 and 13:00–17:15 sum to 8 h 15 min; the nested type 1
            // pair counts only for type 1, as 30 minutes.
            var stamps = new[] { Stamp(0, true, 8), Stamp(1, true, 12), Stamp(1, false, 12, 30), Stamp(0, false, 12), Stamp(0, true, 13), Stamp(0, false, 17, 15) };
            Assert.Equal(new TimeSpan(8, 15, 0), TimeTableEntryUtil.AggregateTimeForType(stamps, 0, false));
            Assert.Equal(TimeSpan.FromMinutes(30), TimeTableEntryUtil.AggregateTimeForType(stamps, 1, false));
        }

        [Fact]
        public void RepeatedStartsAndLoneEndsAreIgnored()
        {
            // The lone end at 7:00 is skipped and the repeated start at 9:00 does not restart the
            // pair, so 8:00 to 10:00 gives two hours.
            var stamps = new[] { Stamp(0, false, 7), Stamp(0, true, 8), Stamp(0, true, 9), Stamp(0, false, 10) };
            Assert.Equal(TimeSpan.FromHours(2), TimeTableEntryUtil.AggregateTimeForType(stamps, 0, false));
        }

        [Fact]
        public void OpenStartCountsOnlyUpToNowWhenAsked()
        {
            var open = new[] { new TimeTableEntry { Type = new TimeTableType { ID = 0 }, IsStart = true, TimeStamp = DateTimeOffset.Now.AddHours(-1) } };
            Assert.Equal(TimeSpan.Zero, TimeTableEntryUtil.AggregateTimeForType(open, 0, false));
            var toNow = TimeTableEntryUtil.AggregateTimeForType(open, 0, true);
            // The range allows for time passing between building the stamp an hour ago and the
            // call that counts it up to now.
            Assert.InRange(toNow, TimeSpan.FromMinutes(59), TimeSpan.FromMinutes(61));
        }
    }

    public class EvrolorEinstellungenTests
    {
        private static AbteilungEinstellungen Parent()
        {
            return new AbteilungEinstellungen
            {
                Ruestzeit = 10, Kernarbeitszeit1Von = 9, PredefinedAbsence = true,
                UeberstundenMonatMax = 20, UeberstundenVerfall = 3, MinusstundenVerrechnen = true, UeberstundenAuszahlen = true
            };
        }

        [Fact]
        public void InheritsOnlyTheSectionsWithoutOwnSwitch()
        {
            var own = new MitarbeiterEinstellungen { Ruestzeit = 5, UeberstundenMonatMax = 8, ZeiterfassungAktiv = true };
            // With the switches null and false, the first section (Ruestzeit, core time,
            // predefined absence) comes from the parent while the overtime section keeps its own
            // values; ZeiterfassungAktiv stays set.
            own.UeberschreibeGemeinsEinstellungen(Parent(), null, false);
            Assert.Equal(10, own.Ruestzeit);
            Assert.Equal(9, own.Kernarbeitszeit1Von);
            Assert.True(own.PredefinedAbsence);
            Assert.Equal(8, own.UeberstundenMonatMax);
            Assert.False(own.MinusstundenVerrechnen);
            Assert.True(own.ZeiterfassungAktiv);

            var other = new MitarbeiterEinstellungen { Ruestzeit = 5 };
            // With the switches reversed, the own Ruestzeit of 5 stays and the overtime values
            // come from the parent.
            other.UeberschreibeGemeinsEinstellungen(Parent(), false, null);
            Assert.Equal(5, other.Ruestzeit);
            Assert.Equal(20, other.UeberstundenMonatMax);
            Assert.Equal(3, other.UeberstundenVerfall);
            Assert.True(other.UeberstundenAuszahlen);
        }

        [Fact]
        public void SectionsSwitchedToGlobalTakeTheGlobalValues()
        {
            var globale = new GlobaleEinstellungen { Ruestzeit = 15, UeberstundenkontoMax = 40 };
            var own = new AbteilungEinstellungen { Ruestzeit = 5, UeberstundenkontoMax = 1 };
            // Here null keeps the own Ruestzeit of 5, and true makes the overtime account maximum
            // take the global 40.
            own.UeberschreibeGemeinsEinstellungenForGlobal(globale, null, true);
            Assert.Equal(5, own.Ruestzeit);
            Assert.Equal(40, own.UeberstundenkontoMax);
        }

        [Fact]
        public void MaximumWorkTimeFallsBackToTheImpossibleDuration()
        {
            Assert.Equal(TimeSpan.FromHours(10.5), new GlobaleEinstellungen { MaxArtbeitZeit = 10.5 }.GetMaxArtbeitZeit());
            // A zero or unset maximum falls back to a full 24 hours.
            Assert.Equal(TimeSpan.FromHours(24), new GlobaleEinstellungen { MaxArtbeitZeit = 0 }.GetMaxArtbeitZeit());
            Assert.Equal(TimeSpan.FromHours(24), new GlobaleEinstellungen().GetMaxArtbeitZeit());
        }
    }
}
