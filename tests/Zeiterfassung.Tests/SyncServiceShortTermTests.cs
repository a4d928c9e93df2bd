using System;
using System.IO;
using System.Linq;
using EvroLor.UserManagement;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Xunit;
using Zeiterfassung.SyncService.Jobs;

namespace Zeiterfassung.Tests
{
    /// <summary>The short-term job mails the urgent messages: what the day checks found to the leaders, a changed stamp to its employee.</summary>
    [Collection("SyncService")]
    public class SyncServiceShortTermTests
    {
        private readonly SyncServiceFixture _fixture;

        public SyncServiceShortTermTests(SyncServiceFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void ADayIssueIsMailedToTheLeaderAndMarkedSent()
        {
            // A user who works every day, never checked before. The administrator switches her time tracking on
            // since yesterday (her own general settings; an employee's time tracking is off until then).
            DateTime yesterday = DateTime.Today.AddDays(-1);
            long user = _fixture.NewUser("Neu", "Nora", Gender.female, "nora.neu@example.com", activeSince: yesterday);
            SingletonBusinessFacade facade = SingletonBusinessFacade.Instance;

            // The terminal delivered her check-in of yesterday, and no check-out.
            File.WriteAllLines(Path.Combine(_fixture.ImportDir, "terminal-" + Guid.NewGuid().ToString("N") + ".csv"),
                new[] { user + ";" + yesterday.AddHours(8).ToString("yyyy-MM-ddTHH:mm:ss") + ";KOMMEN" });

            // The long-term job books it and checks the days up to yesterday; the short-term job mails what it found.
            new MessageHandlerLongTerm().Execute(null);
            int mailsBefore = _fixture.Mails().Length;
            new MessageHandlerShortTerm().Execute(null);

            // The day check reports a check-in without check-out as FutureTime ("Buchung in der Zukunft").
            string mail = Assert.Single(_fixture.Mails().Skip(mailsBefore), m => SyncServiceFixture.Subject(m).Contains("Nora Neu"));
            Assert.Equal("Zeiterfassung: Buchung in der Zukunft – Nora Neu, " + yesterday.ToShortDateString(), SyncServiceFixture.Subject(mail));
            Assert.Contains("X-Envelope-To: <" + SyncServiceFixture.LeaderMail + ">", mail);
            Assert.Contains("X-Envelope-From: <" + SyncServiceFixture.SenderMail + ">", mail);
            Assert.DoesNotContain(facade.GetPendingShortTermMessages(), m => m.RecipientParty.UserID == user);

            // Sent once: the next run finds nothing new for her.
            int mailsAfter = _fixture.Mails().Length;
            new MessageHandlerShortTerm().Execute(null);
            Assert.DoesNotContain(_fixture.Mails().Skip(mailsAfter), m => SyncServiceFixture.Subject(m).Contains("Nora Neu"));
        }

        [Fact]
        public void AStampTheAdministratorAddedIsMailedToTheEmployeeAndMarkedSent()
        {
            // The administrator (user 0, as the service works) adds a forgotten check-in of yesterday for the employee.
            SingletonBusinessFacade facade = SingletonBusinessFacade.Instance;
            LoginInfo admin = new LoginInfo { LoggedUser = facade.GetUserByID(0) };
            long? stampId = facade.SetManualTimeStamp(admin, new TimeTableEntryRequest
            {
                UserID = _fixture.EmployeeId, TypeID = 0, IsStart = true, TimeStamp = new DateTimeOffset(DateTime.Today.AddDays(-1).AddHours(7)),
            }, "vergessen");
            long actionId = facade.GetActionHistoryOfTimeStamp(stampId.Value).Single().ID;

            int mailsBefore = _fixture.Mails().Length;
            new MessageHandlerShortTerm().Execute(null);

            string mail = Assert.Single(_fixture.Mails().Skip(mailsBefore), m => m.Contains("X-Envelope-To: <" + SyncServiceFixture.EmployeeMail + ">"));
            Assert.Equal("Zeiterfassung: Buchungsänderung – Erika Muster", SyncServiceFixture.Subject(mail));
            Assert.True(Assert.Single(facade.GetMessagesRelatedToAction(actionId)).IsSent);
        }
    }
}
