/*
 * Each test makes its own employee through the shared FacadeFixture and acts as that employee or
 * as the administrator by logging in through the fixture. It then checks one job's result as the
 * facade reports it. The "Facade" collection gives all its test classes one fixture and keeps them
 * from running in parallel. The login state persists in the facade, which is why each test logs in
 * again before the part it checks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using EvroLor.UserManagement;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Logic;
using Xunit;
using Zeiterfassung.DesktopClient.GuiLogic;
using User = Evrolor.Zeiterfassung.Data.User;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The desktop client's jobs on a fresh database, through the facade and the client's window logic (GuiLogic)
    /// as its windows call them (WPF does not run on Mono): the connect check, the time table's messages, the
    /// attendance board, the booking panel's figures, the payments overview and its PDF, the month closing and the
    /// settings. The licence check before the login is passed by (the demo licence has expired).
    /// </summary>
    [Collection("Facade")]
    public class DesktopClientJobsTests
    {
        private readonly FacadeFixture _fixture;

        public DesktopClientJobsTests(FacadeFixture fixture)
        {
            _fixture = fixture;
        }

        private SingletonBusinessFacade Facade => _fixture.Facade;

        [Fact]
        public void TheConnectCheckPassesOnTheProgramsDatabaseAndRefusesMaster()
        {
            // ucConnect runs this before it takes a connection; error 2812 (no such procedure) means another database.
            const string check = "EXEC GetGlobalParameter 'MAX_CLIENT_VERSION'";
            // On the program's database the procedure exists and the call returns without error.
            using (var connection = new SqlConnection(_fixture.Connection))
            {
                connection.Open();
                new SqlCommand(check, connection).ExecuteNonQuery();
            }
            using (var connection = new SqlConnection(_fixture.ConnectionString("master")))
            {
                connection.Open();
                // master never has the procedure, so the call must throw rather than pass, and the
                // exception's number identifies the case.
                Assert.Equal(2812, Assert.Throws<SqlException>(() => new SqlCommand(check, connection).ExecuteNonQuery()).Number);
            }
        }

        [Fact]
        public void ARequestAndTheDayCheckOfItsDayShowUnderTheEntryWithTheirLinks()
        {
            AbsenceUser employee = _fixture.NewEmployee("Antrag", "Anton");
            // Yesterday, so the stamp lies in a finished day that the day check can report.
            DateTime day = DateTime.Today.AddDays(-1);
            // A manual start stamp made as the employee with a reason; the returned id is used
            // below to load the entry again.
            long? stampID = Facade.SetManualTimeStamp(_fixture.Login(employee), new TimeTableEntryRequest
            {
                UserID = (long)employee.ID, TypeID = 0, IsStart = true, TimeStamp = new DateTimeOffset(day.AddHours(8)),
            }, "forgot to stamp");
            // The sync service's day check reports the day.
            User user = Facade.GetUserByID((long)employee.ID);
            // A missing-end issue for the same day, stored as a second message next to the stamp's
            // request.
            Facade.InsertTimeTableMessage(Facade.CreateIssueNotificationMessage(TimeTableDayIssue.ErrorMissingEnd, day, user));

            _fixture.LoginAdmin();
            // Both messages are found from the entry: the manual stamp's request and the day
            // check.
            List<TimeTableMessage> messages = ZeittabelleGuiService.NachrichtenDesEintrags(Facade.GetTimeStampByID(stampID.Value));
            Assert.Equal(2, messages.Count);
            TimeTableMessage request = messages.Single(m => m.Type == MessageType.StampActionRequest);
            // The request offers show, approve and reject in this order; the day message has one
            // link, to the user's day, compared on the path only.
            Assert.Equal(new[] { "LinkShow", "BtnApprove", "BtnReject" }, ZeittabelleGuiService.Verweise(request).Select(l => l.Key));
            KeyValuePair<string, Uri> dayLink = ZeittabelleGuiService.Verweise(messages.Single(m => m != request)).Single();
            Assert.Equal("LinkUserDay", dayLink.Key);
            Assert.Equal(new TimeTableDay { User = user, Date = day }.GetBaseUri().AbsolutePath, dayLink.Value.AbsolutePath);
        }

        [Fact]
        public void TheAttendanceBoardShowsAnActiveEmployeeAtWork()
        {
            AbsenceUser employee = _fixture.NewEmployee("Tafel", "Theo");
            // Started as the employee and checked as the administrator, whose board lists the
            // visible users.
            Facade.StartWorkDay(_fixture.Login(employee));

            _fixture.LoginAdmin();
            User tile = Facade.GetVisibleUsers().Single(u => u.ID == (long)employee.ID);
            // The user shown on the tile is active and currently at work.
            Assert.True(Facade.GetUserByID(tile.ID, false, false, true, false, false).IsActive);
            Assert.True(Facade.GetCurrentStatus(tile).AtWork);
        }

        [Fact]
        public void TheBookingPanelShowsTodaysWorkedTimeAndBalance()
        {
            AbsenceUser employee = _fixture.NewEmployee("Panel", "Paula");
            // Today up to two hours, booked by a terminal.
            DateTime end = DateTime.Today.AddMinutes((int)(DateTime.Now - DateTime.Today).TotalMinutes);
            // End is now truncated to whole minutes; start is two hours earlier but not before
            // midnight, e.g. at 00:45 the start clamps to 00:00 and the span is 45 minutes.
            DateTime start = end.AddHours(-2) < DateTime.Today ? DateTime.Today : end.AddHours(-2);
            FacadeFixture.BookByTerminal((long)employee.ID, (start, true), (end, false));

            // As MainWindow.statsTimer_Tick asks for the logged-in employee's figures.
            LoginInfo session = _fixture.Login(employee);
            var saldenDerMonate = new Dictionary<DateTime, TimeSpan>();
            bool cancel = false;
            // Both ref arguments may be filled or changed by the call; only the returned stats are
            // checked.
            UserAccountStats stats = Facade.GetCurrentUserAccountStats(session.LoggedUser, ref saldenDerMonate, ref cancel);
            // The new employee's planned day is 8 hours on weekdays and none at weekends, so the
            // balance is e.g. 2 h − 8 h = −6 h on a weekday.
            TimeSpan planned = TimeSpan.FromHours(DateTime.Today.DayOfWeek == DayOfWeek.Saturday || DateTime.Today.DayOfWeek == DayOfWeek.Sunday ? 0 : 8);
            Assert.Equal(end - start, stats.TodayActualWorkTime);
            Assert.Equal(end - start - planned, stats.TodayWorkTimeBalance);
        }

        [Fact]
        public void APayoutAndATimeOffAreListedWithTheirHoursInTheOverviewAndItsPdfInTheChosenOrder()
        {
            AbsenceUser employee = _fixture.NewEmployee("Zahlung", "Zora");
            _fixture.LoginAdmin();
            // The report path is set to the test run's base directory before the PDF is generated.
            Facade.UM4Manager.SetGlobalParameter("Berichtspfad", AppDomain.CurrentDomain.BaseDirectory);
            // The kinds wndOvertime offers, each booked as it books them.
            List<CalendarEntryType> arten = Facade.UM4Manager.GetCalendarEntryTypes().Cast<CalendarEntryType>()
                .Where(t => t.IstAusZahlung || t.IsZeAbsenceDays || t.IstGutSchrift || t.IstReduzierung).ToList();
            // Four types match the filter; the two used below must each match exactly one.
            Assert.Equal(4, arten.Count);
            // The payout on a Tuesday, the time off on the Wednesday after (a time off on a day with another entry collides).
            DateTime day = _fixture.FirstTuesday;
            foreach (var (art, tag, minutes) in new[] { (arten.Single(t => t.IstAusZahlung), day, 150), (arten.Single(t => t.IsZeAbsenceDays), day.AddDays(1), 240) })
            {
                var entry = new CalendarEntry { UserID = employee.ID, EntryStart = tag, EntryEnd = tag, Type = art, OverTimeMinutes = minutes, IstOverTimeCustom = true, Comment = "" };
                string meldung = "";
                // A non-zero id means the entry was created; the dictionary supplies the collision
                // text returned through meldung.
                Assert.NotEqual(0UL, Facade.CreateOvertimeEntryInUM4(entry, new Dictionary<string, string> { { "DialogUeberstundenEntryCollision", "collision" } }, ref meldung));
            }

            Mitarbeiter mitarbeiter = Facade.GetMitarbeiter(employee.ID);
            int alle = (int)UberstundenEintragArt.Alle;
            // Both kinds over the two days: 150 minutes as 2.5 hours and 240 as 4.0, compared
            // sorted because list order is not checked here.
            var liste = Facade.GetPaymentsAndLeisureBalancing(mitarbeiter, alle, day, day.AddDays(1), false);
            Assert.Equal(new[] { 2.5, 4.0 }, liste.Select(e => e.Stunden).OrderBy(h => h));

            // The PDF in the list's order: hours descending.
            string pdf = File.ReadAllText(ZahlungsuebersichtGuiService.PdfBerichtGenerieren(mitarbeiter, alle, day, day.AddDays(1), "Stunden", ListSortDirection.Descending, false), Encoding.GetEncoding(1252));
            int four = pdf.IndexOf("(4:00)"), twoAndAHalf = pdf.IndexOf("(2:30)");
            Assert.True(four >= 0 && twoAndAHalf > four, "4:00 before 2:30 in the PDF");
        }

        [Fact]
        public void AMonthClosedWithABalanceOfThreeHoursReadsThreeHours()
        {
            AbsenceUser employee = _fixture.NewEmployee("Abschluss", "Arne");
            _fixture.LoginAdmin();
            // The month is taken from the fixture's active-since day, date part only.
            DateTime month = _fixture.ActiveSince.Date;
            // As wndMonatsabschluss closes it with the new balance entered.
            MonatsabschlussGuiService.MonatAbschliessen(Facade.GetMitarbeiter(employee.ID), month, 3m, "closed", null);
            Assert.True(Facade.IsMonatAbgeschlossen(employee.ID, month));
            // After closing, the month reads as closed and the standard overtime account holds
            // exactly the 3 hours entered.
            Assert.Equal(3m, Facade.GetKontostandUeberstundenStandardkonto((long)employee.ID, month));
        }

        [Fact]
        public void ABalanceSetWithoutACommentIsStoredAndSetAgain()
        {
            AbsenceUser employee = _fixture.NewEmployee("Saldo", "Sina");
            _fixture.LoginAdmin();
            DateTime month = _fixture.ActiveSince.Date;
            // The first for a month without a balance, the second over it.
            foreach (double hours in new[] { 2.0, 4.5 })
            {
                // With a null comment, 2.0 hours creates the month's balance and 4.5 replaces it;
                // each value is read back as the same decimal.
                Facade.SetKontostandUeberstunden(employee.ID, month, hours, null);
                Assert.Equal((decimal)hours, Facade.GetKontostandUeberstundenStandardkonto((long)employee.ID, month));
            }
        }

        [Fact]
        public void TheAdministratorAddsAProjectAndAnActivityInTheSettings()
        {
            AbsenceUser employee = _fixture.NewEmployee("Rechte", "Rita");
            _fixture.Login(employee);
            // A plain employee may administer neither projects nor entry types; the administrator
            // may do both.
            Assert.False(Facade.LoggedUserMayAdminProjects());
            Assert.False(Facade.LoggedUserMayAdminEntryTypes());

            _fixture.LoginAdmin();
            Assert.True(Facade.LoggedUserMayAdminProjects() && Facade.LoggedUserMayAdminEntryTypes());
            // A random six-character suffix keeps the name unique on a reused database, so Single
            // finds only this test's project.
            string name = "Umbau " + Guid.NewGuid().ToString("N").Substring(0, 6);
            Facade.InsertTimeProject(new TimeTableProject { Name = name, IsEnabled = true, IsVisible = true, IsCustom = true, ForeColor = -16777216, BackColor = -1 });
            TimeTableProject project = Facade.GetTimeProjects().Single(p => p.Name == name);
            project.Name = name + " Nord";
            // The rename is saved and found again by id, not by the old name.
            Facade.UpdateTimeProject(project);
            Assert.Equal(name + " Nord", Facade.GetTimeProjects().Single(p => p.ID == project.ID).Name);
            // An activity without colours keeps none.
            Facade.InsertTimeType(new TimeTableType { Name = name, IsAbsence = false, IsOutOfOffice = true, IsEnabled = true, IsVisible = true, IsCustom = true });
            // The activity is found by name and keeps its out-of-office flag.
            TimeTableType type = Facade.GetTimeTypes().Single(t => t.Name == name);
            Assert.True(type.IsOutOfOffice);
            Assert.Null(type.ForeColor);
            Assert.Null(type.BackColor);
        }

        [Fact]
        public void TheAdministratorAddsSurchargeSettings()
        {
            _fixture.LoginAdmin();
            // A new rule (id 0), valid from next month.
            DateTime from = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
            // A standard rule with Saturday work, a Saturday surcharge of 25 and night work from
            // 22 to 6.
            Facade.SaveZuschlagEinstellungen(new Zuschlag { ValidFrom = from, Typ = ZuschlagTyp.Standardzuschlag, SamtagsArbeit = true, SamtagZuschlag = 25, NachtarbeitVon = 22, NachtarbeitBis = 6 });
            // The saved rule is found among all rules by its start day and Saturday surcharge.
            Assert.Contains(Facade.GetZuschlagEinstellungen().Zuschlagen, z => z.ValidFrom == from && z.SamtagZuschlag == 25);
        }
    }
}
