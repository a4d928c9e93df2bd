/*
 * Tests that each sync job survives a failure without losing data: the ERP job run with a blanked
 * ERP connection string, the long-term job fed an import file whose lines are all faulty, and the
 * short-term job run while the mail port is closed. All three share the collection's fixture and
 * the process-wide Settings.Instance. Each test changes one setting and puts it back in a finally
 * block, so the next test in the non-parallel collection sees the fixture's values again.
 */
using System;
using System.IO;
using System.Linq;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Xunit;
using Zeiterfassung.SyncService.Jobs;
using Zeiterfassung.SyncServiceConfig;

namespace Zeiterfassung.Tests
{
    /// <summary>The jobs' error paths: each is logged, nothing is lost, the job goes on.</summary>
    [Collection("SyncService")]
    public class SyncServiceErrorTests
    {
        private readonly SyncServiceFixture _fixture;

        public SyncServiceErrorTests(SyncServiceFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void WithoutAnErpConnectionTheErpJobDoesNothing()
        {
            // Stores an address row marked pp_relevant that the ERP job would otherwise import, so
            // the assertion at the end can tell whether the job did anything.
            _fixture.Scalar("WAWI", "INSERT INTO Wawi_Adressen (ID, Name1, pp_relevant) VALUES (@ID, @NAME, 1)", ("@ID", 10009), ("@NAME", "Neukunde ohne Sync"));
            string wawi = Settings.Instance.WawiConnectionString;
            Settings.Instance.WawiConnectionString = "";
            try
            {
                new WawiSynchronisation().Execute(null);
            }
            finally
            {
                // Restored even if Execute throws, because the other tests run the ERP job against
                // the fixture's WAWI database.
                Settings.Instance.WawiConnectionString = wawi;
            }
            // ExecuteScalar gives null when no row matches, so null means the customer never
            // reached TimeKunde.
            Assert.Null(_fixture.Scalar("UM4", "SELECT id FROM TimeKunde WHERE wawiID = @ID", ("@ID", 10009L)));
        }

        [Fact]
        public void BadImportLinesAreReportedAndNotBooked()
        {
            // Six days back is a day no other shown test books for the employee, so the day's
            // count below sees only this file's lines.
            DateTime day = DateTime.Today.AddDays(-6);
            // A unique name keeps these log lines apart from those of earlier runs in the same
            // day's log.
            string name = "terminal-" + Guid.NewGuid().ToString("N") + ".csv";
            File.WriteAllLines(Path.Combine(_fixture.ImportDir, name), new[]
            {
                _fixture.EmployeeId + ";" + day.AddHours(8).ToString("dd.MM.yyyy HH:mm") + ";KOMMEN",
                _fixture.EmployeeId + ";" + day.AddHours(9).ToString("yyyy-MM-ddTHH:mm:ss") + ";KAFFEE",
            });

            new MessageHandlerLongTerm().Execute(null);

            // Counts every stamp of the employee from midnight to the next midnight; 0 means
            // neither line was booked.
            Assert.Equal(0, Convert.ToInt32(_fixture.Scalar("UM4", "SELECT COUNT(*) FROM TimeTable WHERE userID = @USER AND timeStamp >= @FROM AND timeStamp < @TO",
                ("@USER", _fixture.EmployeeId), ("@FROM", new DateTimeOffset(day)), ("@TO", new DateTimeOffset(day.AddDays(1))))));
            // The jobs log through AppLogLoggerFactoryAdapter into Log/AppLog-yyyy-MM-dd.txt under
            // the test's base directory.
            string log = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "AppLog-" + DateTime.Now.ToString("yyyy-MM-dd") + ".txt"));
            Assert.Contains("ImportBySync: " + name + " Zeile 1", log);
            Assert.Contains("ImportBySync: " + name + " Zeile 2", log);
        }

        [Fact]
        public void AMessageStaysPendingWhileTheMailServerIsDownAndGoesToTheAdminWithoutAnAddress()
        {
            SingletonBusinessFacade facade = SingletonBusinessFacade.Instance;
            Settings settings = Settings.Instance;
            User employee = facade.GetUserByID(_fixture.EmployeeId);
            DateTimeOffset day = new DateTimeOffset(DateTime.Today.AddDays(-4));
            facade.InsertTimeTableMessage(facade.CreateIssueNotificationMessage(TimeTableDayIssue.InsufficientPauseTime, day, employee));

            int port = settings.SmtpPort;
            // A free port has no listener, so the job's send fails.
            settings.SmtpPort = TestEnvironment.FreePort();
            try
            {
                new MessageHandlerShortTerm().Execute(null);
            }
            finally
            {
                settings.SmtpPort = port;
            }
            // After the failed send, the employee's message must still be pending.
            Assert.Contains(facade.GetPendingShortTermMessages(), m => m.RecipientParty.UserID == employee.ID);

            // The administrator (user 0) has no mail address: his message goes to AdminMail.
            facade.InsertTimeTableMessage(new TimeTableMessage
            {
                Type = MessageType.ZE_MSG_DAY_ISSUE_REPORTED,
                SenderParty = MessageParty.ForSystem(),
                LinkedObject = MessageLinkedObject.ForIssueWithDay(TimeTableDayIssue.NoEntriesOnWorkDay, day),
                RecipientParty = MessageParty.ForSingleUser(0),
                UrgencyLevel = MessageUrgencyLevel.HIGH,
                CreationDate = DateTimeOffset.Now,
            });
            // Without AdminMail the message to user 0 would have no destination.
            settings.AdminMail = "admin@example.com";
            // Only mails stored after this point belong to the second run.
            int mailsBefore = _fixture.Mails().Length;
            try
            {
                new MessageHandlerShortTerm().Execute(null);
            }
            finally
            {
                settings.AdminMail = "";
            }

            string[] mails = _fixture.Mails().Skip(mailsBefore).ToArray();
            // The pending message from the first run goes to the leader on this run.
            Assert.Contains(mails, m => m.Contains("X-Envelope-To: <" + SyncServiceFixture.LeaderMail + ">") && SyncServiceFixture.Subject(m).StartsWith("Zeiterfassung: Pausenzeit zu kurz"));
            Assert.Contains(mails, m => m.Contains("X-Envelope-To: <admin@example.com>"));
            // Both messages are sent now, so neither recipient has a pending one left.
            Assert.DoesNotContain(facade.GetPendingShortTermMessages(), m => m.RecipientParty.UserID == employee.ID || m.RecipientParty.UserID == 0);
        }
    }
}
