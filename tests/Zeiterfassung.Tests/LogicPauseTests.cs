using System;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic.Service;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The two automatic pause-deduction methods that the day check, the month report and the
    /// automatic work time choose between, through ArbeitstagService.getPausendauer as
    /// they call it: it picks the method from the employee's own settings, which the administrator
    /// sets for each test; any other method leaves the pause as it is.
    /// </summary>
    [Collection("Facade")]
    public class LogicPauseTests
    {
        private readonly FacadeFixture _fixture;

        public LogicPauseTests(FacadeFixture fixture)
        {
            _fixture = fixture;
        }

        private sealed class Outcome
        {
            public TimeSpan Pause;
            public TimeSpan? Deducted;
            public double AutoHours;
        }

        /// <summary>Lower tier 30 min, full tier 45 min from azVon hours of work.</summary>
        private static PausenabzugDefinition Tiers(double? azVon)
        {
            return new PausenabzugDefinition { pausenabzugStufeVorher = 0.5, pausenabzug = 0.75, azVon = azVon };
        }

        /// <summary>A new employee whose own pause settings choose the method, saved as the administration saves them.</summary>
        private ulong Employee(AutoPauseBV method)
        {
            return _fixture.NewEmployee("Pause", method.ToString(), settings: s =>
            {
                s.PauseSettingsParent = false;
                s.BerechnungsverfAutomPausenabzug = (int)method;
            }).ID;
        }

        private static Outcome Run(ulong employee, TimeSpan stampedPause, TimeSpan work, PausenabzugDefinition tiers)
        {
            TimeSpan? deducted = null;
            double autoHours = 0;
            TimeSpan pause = ArbeitstagService.getPausendauer(ref deducted, stampedPause, stampedPause, tiers, work, ref autoHours, employee);
            return new Outcome { Pause = pause, Deducted = deducted, AutoHours = autoHours };
        }

        private static Outcome Full(ulong employee, int pauseMinutes, double workHours) =>
            Run(employee, TimeSpan.FromMinutes(pauseMinutes), TimeSpan.FromHours(workHours), Tiers(9));

        private static Outcome Beyond(ulong employee, int pauseMinutes, double workHours, double? azVon = 6) =>
            Run(employee, TimeSpan.FromMinutes(pauseMinutes), TimeSpan.FromHours(workHours), Tiers(azVon));

        [Fact]
        public void FullTiersRaiseAShortPauseToTheLowerTier()
        {
            var r = Full(Employee(AutoPauseBV.AlleStunden), 10, 8);
            Assert.Equal(TimeSpan.FromMinutes(30), r.Pause);
            Assert.Equal(TimeSpan.FromMinutes(20), r.Deducted);
        }

        [Fact]
        public void FullTiersRaiseToTheFullTierOnlyWhenWorkAfterTheLowerDeductionPassesAzVon()
        {
            ulong employee = Employee(AutoPauseBV.AlleStunden);
            // 9:30 work, 10 min stamped: 9:10 after the 20 min lower deduction is past 9 h.
            var above = Full(employee, 10, 9.5);
            Assert.Equal(TimeSpan.FromMinutes(45), above.Pause);
            Assert.Equal(TimeSpan.FromMinutes(35), above.Deducted);
            Assert.Equal(35 / 60.0, above.AutoHours, 6);

            // 9:20 work, no pause stamped: 8:50 after the 30 min lower deduction stays below 9 h.
            var below = Full(employee, 0, 9 + 20 / 60.0);
            Assert.Equal(TimeSpan.FromMinutes(30), below.Pause);
            Assert.Equal(TimeSpan.FromMinutes(30), below.Deducted);
        }

        /// <summary>
        /// The month report sums automPausenzeit as the month's automatic pause deductions. With a
        /// stamped pause between the two tiers only the part up to the full tier is deducted, and
        /// only that part is counted, not the whole tier step.
        /// </summary>
        [Fact]
        public void FullTiersCountOnlyWhatWasDeductedAsAutomaticPause()
        {
            var r = Full(Employee(AutoPauseBV.AlleStunden), 35, 10);
            Assert.Equal(TimeSpan.FromMinutes(45), r.Pause);
            Assert.Equal(TimeSpan.FromMinutes(10), r.Deducted);
            Assert.Equal(10 / 60.0, r.AutoHours, 6);
        }

        [Fact]
        public void FullTiersLeaveAPauseAlreadyAtTheFullTier()
        {
            var r = Full(Employee(AutoPauseBV.AlleStunden), 50, 10);
            Assert.Equal(TimeSpan.FromMinutes(50), r.Pause);
            Assert.Null(r.Deducted);
        }

        [Fact]
        public void BeyondAzVonDeductsTheWorkPastAzVonBetweenBothTierRemainders()
        {
            ulong employee = Employee(AutoPauseBV.AlleStundenOhneAZ);
            // 15 min stamped: the deduction lies between 15 min (lower remainder) and 30 min (full remainder).
            var inside = Beyond(employee, 15, 6 + 20 / 60.0);
            Assert.Equal(TimeSpan.FromMinutes(20), inside.Deducted);
            Assert.Equal(TimeSpan.FromMinutes(35), inside.Pause);

            Assert.Equal(TimeSpan.FromMinutes(15), Beyond(employee, 15, 6 + 5 / 60.0).Deducted);
            Assert.Equal(TimeSpan.FromMinutes(30), Beyond(employee, 15, 8).Deducted);
            Assert.Equal(TimeSpan.FromMinutes(45), Beyond(employee, 15, 8).Pause);
        }

        [Fact]
        public void BeyondAzVonDeductsNothingWhenThePauseCoversTheFullTier()
        {
            ulong employee = Employee(AutoPauseBV.AlleStundenOhneAZ);
            var r = Beyond(employee, 50, 10);
            Assert.Null(r.Deducted);
            Assert.Equal(TimeSpan.FromMinutes(50), r.Pause);

            // Without azVon all work counts as past it.
            Assert.Equal(TimeSpan.FromMinutes(30), Beyond(employee, 15, 4, null).Deducted);
        }

        [Fact]
        public void AnotherMethodLeavesThePauseAsStamped()
        {
            var r = Full(Employee(AutoPauseBV.Anteilig), 10, 8);
            Assert.Equal(TimeSpan.FromMinutes(10), r.Pause);
            Assert.Null(r.Deducted);
            Assert.Equal(0.0, r.AutoHours);
        }

        [Fact]
        public void AllowedPresenceIsTheMaximumPlusThePausesCountedOnce()
        {
            ulong employee = Employee(AutoPauseBV.Anteilig);
            DateTimeOffset end = new DateTimeOffset(DateTime.Today.AddDays(-1).AddHours(18));
            ZeiterfassungZeitstempel Pause(double hoursBeforeEnd, bool isStart) =>
                new ZeiterfassungZeitstempel { UserId = employee, TimeTableTypeId = 1, IstStart = isStart, TimeStamp = end.AddHours(-hoursBeforeEnd) };
            // A pause of 30 minutes inside the working day.
            var stamps = new List<ZeiterfassungZeitstempel> { Pause(4, true), Pause(3.5, false) };

            TimeSpan allowed = ArbeitstagService.GetMaxArtbeitZeitOhnePausen((long)employee, end, stamps);
            Assert.Equal(GlobalCache.Instance.GlobaleEinstellungen.GetMaxArtbeitZeit() + TimeSpan.FromMinutes(30), allowed);
        }
    }
}
