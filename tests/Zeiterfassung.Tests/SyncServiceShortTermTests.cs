using System;
using System.Linq;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Xunit;
using Zeiterfassung.SyncService.Jobs;

namespace Zeiterfassung.Tests
{
    /// <summary>S2: the short-term job mails the urgent messages of the day checks to the leaders.</summary>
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
            SingletonBusinessFacade facade = SingletonBusinessFacade.Instance;
            User employee = facade.GetUserByID(_fixture.EmployeeId);
            DateTimeOffset day = new DateTimeOffset(DateTime.Today.AddDays(-3));
            // The message the day check stores for an issue it finds.
            facade.InsertTimeTableMessage(facade.CreateIssueNotificationMessage(TimeTableDayIssue.NoEntriesOnWorkDay, day, employee));
            Assert.Contains(facade.GetPendingShortTermMessages(), m => m.RecipientParty.UserID == employee.ID);
            int mailsBefore = _fixture.Mails().Length;

            new MessageHandlerShortTerm().Execute(null);

            string mail = _fixture.Mails().Skip(mailsBefore).Single(m => SyncServiceFixture.Subject(m).Contains(day.Date.ToShortDateString()));
            Assert.Contains("X-Envelope-To: <" + SyncServiceFixture.LeaderMail + ">", mail);
            Assert.Contains("X-Envelope-From: <" + SyncServiceFixture.SenderMail + ">", mail);
            Assert.Equal("Zeiterfassung: Keine Buchungen an einem Arbeitstag – Erika Muster, " + day.Date.ToShortDateString(), SyncServiceFixture.Subject(mail));
            Assert.DoesNotContain(facade.GetPendingShortTermMessages(), m => m.RecipientParty.UserID == employee.ID);
        }
    }
}
