using System;
using System.Reflection;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic.Service;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The two automatic pause-deduction methods that the day check, the month report and the
    /// automatic work time (D3/S3, D7) choose between. ArbeitstagService.getPausendauer picks one from
    /// the settings (which needs the database); the methods themselves compute from their arguments.
    /// </summary>
    public class LogicPauseTests
    {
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

        private static Outcome Run(string method, TimeSpan stampedPause, TimeSpan work, PausenabzugDefinition tiers)
        {
            MethodInfo m = typeof(ArbeitstagService).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static);
            Assert.NotNull(m);
            object[] args = { null, stampedPause, stampedPause, tiers, work, 0.0 };
            var pause = (TimeSpan)m.Invoke(null, args);
            return new Outcome { Pause = pause, Deducted = (TimeSpan?)args[0], AutoHours = (double)args[5] };
        }

        private static Outcome Full(int pauseMinutes, double workHours) =>
            Run("getPausendauerVollstaendig", TimeSpan.FromMinutes(pauseMinutes), TimeSpan.FromHours(workHours), Tiers(9));

        private static Outcome Beyond(int pauseMinutes, double workHours, double? azVon = 6) =>
            Run("getPausenOhneArbeitsZeit", TimeSpan.FromMinutes(pauseMinutes), TimeSpan.FromHours(workHours), Tiers(azVon));

        [Fact]
        public void FullTiersRaiseAShortPauseToTheLowerTier()
        {
            var r = Full(10, 8);
            Assert.Equal(TimeSpan.FromMinutes(30), r.Pause);
            Assert.Equal(TimeSpan.FromMinutes(20), r.Deducted);
        }

        [Fact]
        public void FullTiersRaiseToTheFullTierOnlyWhenWorkAfterTheLowerDeductionPassesAzVon()
        {
            // 9:30 work, 10 min stamped: 9:10 after the 20 min lower deduction is past 9 h.
            var above = Full(10, 9.5);
            Assert.Equal(TimeSpan.FromMinutes(45), above.Pause);
            Assert.Equal(TimeSpan.FromMinutes(35), above.Deducted);
            Assert.Equal(35 / 60.0, above.AutoHours, 6);

            // 9:20 work, no pause stamped: 8:50 after the 30 min lower deduction stays below 9 h.
            var below = Full(0, 9 + 20 / 60.0);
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
            var r = Full(35, 10);
            Assert.Equal(TimeSpan.FromMinutes(45), r.Pause);
            Assert.Equal(TimeSpan.FromMinutes(10), r.Deducted);
            Assert.Equal(10 / 60.0, r.AutoHours, 6);
        }

        [Fact]
        public void FullTiersLeaveAPauseAlreadyAtTheFullTier()
        {
            var r = Full(50, 10);
            Assert.Equal(TimeSpan.FromMinutes(50), r.Pause);
            Assert.Null(r.Deducted);
        }

        [Fact]
        public void BeyondAzVonDeductsTheWorkPastAzVonBetweenBothTierRemainders()
        {
            // 15 min stamped: the deduction lies between 15 min (lower remainder) and 30 min (full remainder).
            var inside = Beyond(15, 6 + 20 / 60.0);
            Assert.Equal(TimeSpan.FromMinutes(20), inside.Deducted);
            Assert.Equal(TimeSpan.FromMinutes(35), inside.Pause);

            Assert.Equal(TimeSpan.FromMinutes(15), Beyond(15, 6 + 5 / 60.0).Deducted);
            Assert.Equal(TimeSpan.FromMinutes(30), Beyond(15, 8).Deducted);
            Assert.Equal(TimeSpan.FromMinutes(45), Beyond(15, 8).Pause);
        }

        [Fact]
        public void BeyondAzVonDeductsNothingWhenThePauseCoversTheFullTier()
        {
            var r = Beyond(50, 10);
            Assert.Null(r.Deducted);
            Assert.Equal(TimeSpan.FromMinutes(50), r.Pause);

            // Without azVon all work counts as past it.
            Assert.Equal(TimeSpan.FromMinutes(30), Beyond(15, 4, null).Deducted);
        }
    }
}
