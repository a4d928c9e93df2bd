using System;
using System.Collections.Generic;
using System.Linq;
using EvroLor.UserManagement;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Logic;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The business facade (014) started the way the desktop client starts it: the SQL Server stand-in with a fresh
    /// database from the base schema, ZEDesktopInstanceManager.AppStart, then a login of the administrator, who
    /// makes the employees the tests book for (AbsenceManager.SetUser, unit 0, Monday to Friday 8 hours) and switches
    /// the time tracking on since the first day of last month (global and the employee's own settings).
    /// The facade is one per process: the caches are cleared before the start and after the tests, as the desktop
    /// does when it switches databases.
    /// </summary>
    public class FacadeFixture : SqlServerFixture, IDisposable
    {
        public const string AdminPassword = "Admin#2026";
        public const string Password = "Team#2026";

        public string Connection { get; }
        public DateTimeOffset ActiveSince { get; } = new DateTimeOffset(new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(-1));
        public bool Started { get; }
        public LoginInfo AdminLogin { get; }

        /// <summary>The first Tuesday of last month, a working day since the time tracking is on.</summary>
        public DateTime FirstTuesday => Enumerable.Range(0, 7).Select(d => ActiveSince.Date.AddDays(d)).First(d => d.DayOfWeek == DayOfWeek.Tuesday);

        public FacadeFixture()
            : base(("UM4", SyncServiceFixture.RepositoryFile("001_EvroLorAbsenceManagement", "src", "Database", "BaseSchema.sql")))
        {
            Connection = ConnectionString("UM4");
            try
            {
                ZEDesktopInstanceManager.ResetGlobalCache();
                Started = ZEDesktopInstanceManager.AppStart(Connection);
                AdminLogin = LoginAdmin();
                // The administrator switches the time tracking on since the first day of last month.
                var global = Facade.ErmittleGlobaleEinstellungen();
                global.ZeiterfassungAktiv = true;
                global.ZeiterfassungAktivSeit = ActiveSince;
                Assert.True(Facade.GlobaleEinstellungenSpeichern(global));
            }
            catch
            {
                Dispose();
                throw;
            }
        }

        public SingletonBusinessFacade Facade => SingletonBusinessFacade.Instance;

        /// <summary>
        /// A new employee in the root unit with a password, made by the administrator (a leader with LVL_LEADER);
        /// settings, when given, sets more of his own settings before they are saved.
        /// </summary>
        public AbsenceUser NewEmployee(string surname, string firstname, int level = EvroLor.UserManagement.User.LVL_STANDARD, Action<MitarbeiterEinstellungen> settings = null)
        {
            LoginAdmin();
            var manager = Facade.UM4Manager;
            string login = (firstname + "." + surname + "." + Guid.NewGuid().ToString("N").Substring(0, 6)).ToLowerInvariant();
            var user = new AbsenceUser(0UL, surname, firstname)
            {
                LoginName = login,
                Email = login + "@example.org",
                OrgUnit = manager.GetOrganisationalUnitByID(0),
                EntryDate = new DateTime(2000, 1, 1),
                RetirementDate = new DateTime(2200, 1, 1),
            };
            user.ID = manager.SetUser(user, Password);
            Assert.NotEqual(0UL, user.ID);
            user.OrgUnitLevel = level;
            Assert.True(manager.SetUserOrganisationalUnit(user, user.OrgUnit));
            foreach (WorkWeekDay day in new[] { WorkWeekDay.Montag, WorkWeekDay.Dienstag, WorkWeekDay.Mittwoch, WorkWeekDay.Donnerstag, WorkWeekDay.Freitag })
                user.WorkDays.Add(new WorkDay(day, 480));
            Assert.True(manager.SetUserWorkDays(user));
            // His own general settings: time tracking on since the global start (an employee's is off until then).
            var own = Facade.ErmittleMitarbeiterEinstellungenFuerAdministrierung(user.ID);
            own.SwitchAlgemeinEinstellungen = false;
            own.ZeiterfassungAktiv = true;
            own.ZeiterfassungAktivSeit = ActiveSince;
            settings?.Invoke(own);
            Assert.True(Facade.MitarbeiterEinstellungenSpeichern(own, Facade.GetMitarbeiter(user.ID)));
            // Logged off as the desktop does: the caches (units with their members, settings) are read anew.
            ZEDesktopInstanceManager.LogOff();
            return user;
        }

        public LoginInfo Login(AbsenceUser user)
        {
            return Facade.LoginManual(new ManualLoginCredentials { Name = user.LoginName, Password = Password });
        }

        public LoginInfo LoginAdmin()
        {
            return Facade.LoginManual(new ManualLoginCredentials { Name = "ADMIN", Password = AdminPassword });
        }

        /// <summary>
        /// A user's stamps as a terminal recorded them offline and the sync service's import books them (as finger
        /// entries, type 0); each is booked.
        /// </summary>
        public static void BookByTerminal(long user, params (DateTime Time, bool IsStart)[] stamps)
        {
            SingletonBusinessFacade facade = SingletonBusinessFacade.Instance;
            LoginInfo terminal = new LoginInfo { LoggedUser = facade.GetUserByID(user), fromOffLine = true };
            foreach (var (time, isStart) in stamps)
                Assert.NotNull(facade.SetManualTimeStamp(terminal, new TimeTableEntryRequest
                {
                    UserID = user, TypeID = 0, IsStart = isStart, TimeStamp = new DateTimeOffset(time), isFingerEntry = true,
                }, "terminal"));
        }

        public new void Dispose()
        {
            ZEDesktopInstanceManager.ResetGlobalCache();
            ZEDesktopInstanceManager.ConnectionStringReset();
            SingletonBusinessFacade.Instance.UM4Manager = null;
            base.Dispose();
        }
    }

    [CollectionDefinition("Facade", DisableParallelization = true)]
    public class FacadeCollection : ICollectionFixture<FacadeFixture>
    {
    }

    /// <summary>The facade on a fresh database: start, logins, a day's time booking, month values, corrections, refusals.</summary>
    [Collection("Facade")]
    public class FacadeDatabaseTests
    {
        private readonly FacadeFixture _fixture;

        public FacadeDatabaseTests(FacadeFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void TheDesktopAndWebStartsRunAndTheAdministratorLogsIn()
        {
            Assert.True(_fixture.Started);
            Assert.Equal(0L, _fixture.AdminLogin.LoggedUser.ID);
            ZEWebClientInstanceManager.AppStart(_fixture.Connection);
            Assert.Equal(_fixture.Connection, ZEWebClientInstanceManager.ConnectionString);
            LoginInfo admin = _fixture.LoginAdmin();
            Assert.Equal(0L, admin.LoggedUser.ID);
        }

        [Fact]
        public void TheListsTheDesktopLoadsAfterTheLoginAreRead()
        {
            SingletonBusinessFacade facade = _fixture.Facade;
            _fixture.LoginAdmin();
            Assert.Equal(new[] { 0, 1, 2 }, facade.GetTimeTypes().Select(t => t.ID).OrderBy(i => i).Take(3));
            Assert.Contains(facade.GetTimeProjects(), p => p.ID == 0);
            Assert.NotNull(facade.GetVisibleUsers());
            Assert.NotNull(facade.ErmittleMitarbeiter());
            Assert.NotNull(facade.ErmittleProjekte());
            Assert.NotNull(facade.GetPendingTimeTableActionsForApproval().ToList());
            Assert.NotNull(facade.GetPendingShortTermMessages().ToList());
            Assert.NotNull(facade.GetZuschlagEinstellungen());
            Assert.NotNull(facade.ErmittlePausenGlobalEinstellungStandard());
            Assert.NotNull(facade.ErmittleEinstellungKurzPausen());
            Assert.NotNull(facade.GetUeberstundenEntnahmeArten());
            Assert.NotNull(facade.GetLoginUsersForZE());
        }

        [Fact]
        public void ADayIsBookedWithAPauseAndReadBack()
        {
            AbsenceUser employee = _fixture.NewEmployee("Muster", "Erika");
            LoginInfo session = _fixture.Login(employee);
            SingletonBusinessFacade facade = _fixture.Facade;

            facade.StartWorkDay(session);
            Assert.True(facade.GetCurrentStatus(session).AtWork);
            facade.StartPause(session);
            Assert.True(facade.GetCurrentStatus(session).InType?.IsPause ?? false);
            facade.EndPause(session);
            facade.EndWorkDay(session);
            Assert.False(facade.GetCurrentStatus(session).AtWork);

            DateTimeOffset today = new DateTimeOffset(DateTime.Today);
            List<TimeTableEntry> stamps = facade.GetTimeStampsInDayRange(session, today, today).OrderBy(s => s.TimeStamp).ThenBy(s => s.ID).ToList();
            Assert.Equal(new[] { "0 start", "1 start", "1 end", "0 end" }, stamps.Select(s => s.Type.ID + (s.IsStart ? " start" : " end")));
            Assert.All(stamps, s => Assert.Equal((long)employee.ID, s.UserID));
        }

        [Fact]
        public void TheMonthValuesOfAUserAreCalculated()
        {
            AbsenceUser employee = _fixture.NewEmployee("Monat", "Max");
            SingletonBusinessFacade facade = _fixture.Facade;
            // A terminal recorded a working day of last month for him, 08:00 to 16:00 (stamps recorded offline,
            // booked as the sync service's import books them).
            DateTime month = _fixture.ActiveSince.Date;
            DateTime day = _fixture.FirstTuesday;
            FacadeFixture.BookByTerminal((long)employee.ID, (day.AddHours(8), true), (day.AddHours(16), false));

            Mitarbeiter mitarbeiter = facade.GetMitarbeiter(employee.ID);
            var werte = facade.GetMonatsWerte(mitarbeiter, month);
            int workDays = Enumerable.Range(0, DateTime.DaysInMonth(month.Year, month.Month)).Select(d => month.AddDays(d))
                .Count(d => d.DayOfWeek != DayOfWeek.Saturday && d.DayOfWeek != DayOfWeek.Sunday);
            Assert.Equal(TimeSpan.FromHours(8 * workDays), werte.SollArbeitszeit);
            Assert.Equal(TimeSpan.FromHours(8), werte.Arbeitszeit);
            Assert.Equal(TimeSpan.FromHours(8 - 8 * workDays), werte.DiffArbeitszeit);

            // The same month as the report reads it, day by day.
            var bericht = facade.GetData4Monatsbericht(employee.ID, month);
            Assert.Equal(DateTime.DaysInMonth(month.Year, month.Month), bericht.Tage.Count);
            Assert.Equal(TimeSpan.FromHours(8), bericht.Tage.Single(t => t.tagesdatum == day).Tagesarbeitszeit);
        }

        [Fact]
        public void TheAdministratorsCorrectionOfAStampIsApplied()
        {
            AbsenceUser employee = _fixture.NewEmployee("Korrektur", "Klara");
            SingletonBusinessFacade facade = _fixture.Facade;
            facade.StartWorkDay(_fixture.Login(employee));
            long stampId = facade.GetLastStampOfUser((long)employee.ID).ID;

            // As the correction window sends it: a whole minute of the day.
            DateTimeOffset corrected = new DateTimeOffset(DateTime.Today.AddHours(7));
            LoginInfo admin = _fixture.LoginAdmin();
            facade.EditTimeStamp(admin, stampId, corrected, "Terminal ausgefallen");
            Assert.Equal(corrected, facade.GetTimeStampByID(stampId).TimeStamp);
            Assert.True(facade.GetActionHistoryOfTimeStamp(stampId).Last().ActionState.IsCountedAsExecuted());
        }

        [Fact]
        public void AnEmployeesCorrectionWaitsIsShownPendingAndTheLeadersApprovalAppliesIt()
        {
            AbsenceUser employee = _fixture.NewEmployee("Antrag", "Anton");
            AbsenceUser leader = _fixture.NewEmployee("Leiter", "Lena", EvroLor.UserManagement.User.LVL_LEADER);
            SingletonBusinessFacade facade = _fixture.Facade;
            LoginInfo session = _fixture.Login(employee);
            facade.StartWorkDay(session);
            TimeTableEntry stamp = facade.GetLastStampOfUser((long)employee.ID);
            DateTimeOffset corrected = new DateTimeOffset(DateTime.Today.AddHours(7));
            facade.EditTimeStamp(session, stamp.ID, corrected, "Zug verspätet");
            Assert.Equal(stamp.TimeStamp, facade.GetTimeStampByID(stamp.ID).TimeStamp);

            // The time table (LoadEntrieClass) marks the entry: its latest change counts as pending, and the pending
            // action is the move to the new time.
            List<TimeTableAction> history = facade.GetActionHistoryOfTimeStamp(stamp.ID).ToList();
            TimeTableAction change = history.Last(a => a.ActionType == TimeTableActionTypes.Move || a.ActionType == TimeTableActionTypes.Manual
                || a.ActionType == TimeTableActionTypes.RequestManual || a.ActionType == TimeTableActionTypes.Delete);
            Assert.True(change.ActionState.IsCountedAsPending());
            TimeTableAction pending = history.Last(a => a.ActionState == TimeTableActionStates.Pending);
            Assert.Equal(TimeTableActionTypes.Move, pending.ActionType);
            Assert.Equal(corrected, pending.NewEntryValue);

            // The leader approves it as the message link does (HyperlinkHandler.NavigateAction).
            LoginInfo leaderSession = _fixture.Login(leader);
            Assert.Contains(facade.GetPendingTimeTableActionsForApproval(), a => a.ID == pending.ID);
            TimeTableAction zeItem = facade.GetTimeTableAction(pending.ID);
            Assert.Equal(TimeTableActionStates.Open, zeItem.ActionState);
            Assert.True(facade.LoggedUserMayDecideAction(zeItem.ActionType, zeItem.TargetUserID));
            facade.AcceptTimeTableDecisionAction(leaderSession, zeItem);

            Assert.Equal(corrected, facade.GetTimeStampByID(stamp.ID).TimeStamp);
            Assert.True(facade.GetTimeTableAction(pending.ID).ActionState.IsCountedAsExecuted());
            Assert.DoesNotContain(facade.GetPendingTimeTableActionsForApproval(), a => a.ID == pending.ID);
        }

        [Fact]
        public void WrongLoginsAndImpossibleBookingsAreRefused()
        {
            AbsenceUser employee = _fixture.NewEmployee("Fehler", "Fritz");
            SingletonBusinessFacade facade = _fixture.Facade;
            Assert.Throws<WrongPasswordException>(() => facade.LoginManual(new ManualLoginCredentials { Name = employee.LoginName, Password = "wrong" }));
            Assert.Throws<WrongPasswordException>(() => facade.LoginManual(new ManualLoginCredentials { Name = "ADMIN", Password = "wrong" }));
            Assert.Throws<WrongPasswordException>(() => facade.LoginAdmin("wrong"));
            Assert.ThrowsAny<LoginException>(() => facade.LoginManual(new ManualLoginCredentials { Name = "nobody.here", Password = "x" }));

            // Not at work: no pause, no end of pause, no end of the day.
            LoginInfo session = _fixture.Login(employee);
            Assert.Throws<TimeTrackingStateException>(() => facade.StartPause(session));
            Assert.Throws<TimeTrackingStateException>(() => facade.EndPause(session));
            Assert.Throws<TimeTrackingStateException>(() => facade.EndWorkDay(session));

            // At work: a second start of the day is refused, and so is the end of a pause not started.
            facade.StartWorkDay(session);
            Assert.Throws<TimeTrackingStateException>(() => facade.StartWorkDay(session));
            Assert.Throws<TimeTrackingStateException>(() => facade.EndPause(session));
            DateTimeOffset today = new DateTimeOffset(DateTime.Today);
            Assert.Single(facade.GetTimeStampsInDayRange(session, today, today));
        }
    }
}
