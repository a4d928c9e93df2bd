using System;
using System.Collections.Generic;
using System.IO;
using Evrolor.Zeiterfassung.Data;
using EvroLor.UserManagement;
using Evrolor.Zeiterfassung.Logic;
using Xunit;
using Zeiterfassung.SyncService.Jobs;

namespace Zeiterfassung.Tests
{
    /// <summary>The long-term job imports the stamp files of ImportDir and books them, and checks the days since the last night check.</summary>
    [Collection("SyncService")]
    public class SyncServiceLongTermTests
    {
        private readonly SyncServiceFixture _fixture;

        public SyncServiceLongTermTests(SyncServiceFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void AStampFileIsImportedAndBooked()
        {
            DateTime day = DateTime.Today.AddDays(-5);
            string file = Path.Combine(_fixture.ImportDir, "terminal-" + Guid.NewGuid().ToString("N") + ".csv");
            File.WriteAllLines(file, new[]
            {
                _fixture.EmployeeId + ";" + day.AddHours(8).ToString("yyyy-MM-ddTHH:mm:ss") + ";KOMMEN",
                _fixture.EmployeeId + ";" + day.AddHours(16.5).ToString("yyyy-MM-ddTHH:mm:ss") + ";GEHEN",
            });

            new MessageHandlerLongTerm().Execute(null);

            Assert.Equal(1, Stamps(day.AddHours(8), true));
            Assert.Equal(1, Stamps(day.AddHours(16.5), false));
            Assert.False(File.Exists(file));
            Assert.Single(Directory.GetFiles(_fixture.ImportDir, Path.GetFileName(file) + ".*.done"));
        }

        [Fact]
        public void TheNightCheckLooksAtEveryDaySinceTheLastOne()
        {
            // A terminal booked her check-in two days ago, and no check-out.
            DateTime day = DateTime.Today.AddDays(-2);
            // The job checks up to yesterday, from the day after the last check.
            Assert.Contains(NightCheck("Luecke", "Lisa", Gender.female, (day.AddHours(8), true)), m => m.LinkedObject.LinkedDate.Value.Date == day);
        }

        [Fact]
        public void ADayWithOnlyACheckOutDoesNotStopTheCheckOfTheDaysAfterIt()
        {
            // A check-out alone three days ago, a check-in alone two days ago.
            DateTime day = DateTime.Today.AddDays(-2);
            Assert.Contains(NightCheck("Gehen", "Gerd", Gender.male, (day.AddHours(-8), false), (day.AddHours(8), true)), m => m.LinkedObject.LinkedDate.Value.Date == day);
        }

        [Fact]
        public void TwoCheckInsOnOneDayAreReported()
        {
            DateTime day = DateTime.Today.AddDays(-3);
            Assert.Contains(NightCheck("Zweimal", "Zita", Gender.female, (day.AddHours(8), true), (day.AddHours(9), true)), m => m.LinkedObject.LinkedDate.Value.Date == day
                && m.LinkedObject.DayIssue == TimeTableDayIssue.WorkdayMultipleTimes);
        }

        /// <summary>
        /// A user whose time tracking is on since five days ago, checked last four days ago, with the given stamps booked by
        /// a terminal; the long-term job runs, and the messages of her day issues are returned.
        /// </summary>
        private IEnumerable<TimeTableMessage> NightCheck(string surname, string firstname, Gender gender, params (DateTime Time, bool IsStart)[] stamps)
        {
            long user = _fixture.NewUser(surname, firstname, gender, firstname.ToLowerInvariant() + "." + surname.ToLowerInvariant() + "@example.com", activeSince: DateTime.Today.AddDays(-5));
            SingletonBusinessFacade facade = SingletonBusinessFacade.Instance;
            Assert.True(facade.LetzteNachtpruefungSpeichern((ulong)user, new DateTimeOffset(DateTime.Today.AddDays(-4))));
            FacadeFixture.BookByTerminal(user, stamps);
            new MessageHandlerLongTerm().Execute(null);
            return facade.GetMessagesRelatedToDayIssues(user);
        }

        /// <summary>
        /// The stamps of the employee at that time. A stamp is stored a fraction of a millisecond off its time
        /// (TimeTableEntryRequest.DBTimeStamp: check-ins a little before, check-outs a little after), so that stamps of
        /// the same second sort by kind.
        /// </summary>
        internal int Stamps(DateTime time, bool isStart)
        {
            return Convert.ToInt32(_fixture.Scalar("UM4", "SELECT COUNT(*) FROM TimeTable WHERE userID = @USER AND timeStamp > @FROM AND timeStamp < @TO AND isStart = @START AND isDeleted = 0",
                ("@USER", _fixture.EmployeeId), ("@FROM", new DateTimeOffset(time.AddMilliseconds(-1))), ("@TO", new DateTimeOffset(time.AddMilliseconds(1))), ("@START", isStart)));
        }
    }
}
