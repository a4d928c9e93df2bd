using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using EvroLor.UserManagement;
using EvroLor.Utils;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// A unit below the root with a leader and two members (all working Monday to Friday), made through the
    /// AbsenceManager's own methods as the administration does. The test project does not reference the absence
    /// management assembly, so it is loaded from the web module's bin folder and called by reflection.
    /// </summary>
    public class WebModuleTeam
    {
        public const string Password = "Team#2026";
        public const string AdminPassword = "Admin#2026";

        public AbsenceOrganisationalUnit Unit { get; }
        public AbsenceUser Leader { get; }
        public AbsenceUser Member { get; }
        public AbsenceUser Deputy { get; }

        private readonly object _manager;

        public WebModuleTeam(string absenceManagementDll, string connectionString)
        {
            EvroLor.Utils.Data.DAL.Contect.ConnectionString = connectionString;
            Type type = Assembly.LoadFrom(absenceManagementDll).GetType("EvroLor.AbsenceManagement.AbsenceManager", true);
            _manager = Activator.CreateInstance(type, EvroLor.DataManagement.DbEngine.MSSQL, connectionString);
            object[] login = { 0UL, AdminPassword, string.Empty, false, false, false };
            if (!(bool)Call("AuthenticateUser", login))
                throw new InvalidOperationException("Login of the administrator: " + login[2]);

            Unit = new AbsenceOrganisationalUnit(-1, "Testabteilung") { Parent = (OrganisationalUnit)Call("GetOrganisationalUnitByID", 0) };
            Unit.ID = (int)Call("SetOrganisationalUnit", Unit);
            if (Unit.ID <= 0)
                throw new InvalidOperationException("SetOrganisationalUnit gave " + Unit.ID);
            Leader = NewUser("Leiter", "Lena", "lena.leiter", User.LVL_LEADER);
            Member = NewUser("Muster", "Erika", "erika.muster", User.LVL_STANDARD);
            Deputy = NewUser("Vertreter", "Max", "max.vertreter", User.LVL_STANDARD);
        }

        /// <summary>Deputies named on a request of the type must accept it first (DEPUTY_MUST_APPROVE, the type's deputy activation).</summary>
        public void DeputiesMustApprove(int typeId)
        {
            if (!(bool)Call("SetGlobalParameter", "DEPUTY_MUST_APPROVE", "1"))
                throw new InvalidOperationException("SetGlobalParameter failed");
            CalendarEntryType type = ((CalendarEntryTypeList)Call("GetCalendarEntryTypes")).Single(t => t.ID == typeId);
            type.DeputyActivation = DeputyTypesOfActivation.Optional;
            if ((int)Call("SetCalendarEntryType", type) <= 0)
                throw new InvalidOperationException("SetCalendarEntryType failed");
        }

        private AbsenceUser NewUser(string surname, string firstname, string login, int level)
        {
            var user = new AbsenceUser(0UL, surname, firstname)
            {
                LoginName = login,
                Email = login + "@example.org",
                OrgUnit = Unit,
                EntryDate = new DateTime(2000, 1, 1),
                RetirementDate = new DateTime(2200, 1, 1),
                Birthday = new DateTime(1980, 5, 17),
            };
            user.ID = (ulong)Call("SetUser", user, Password);
            if (user.ID == 0UL)
                throw new InvalidOperationException("SetUser gave 0 for " + login);
            user.OrgUnitLevel = level;
            if (!(bool)Call("SetUserOrganisationalUnit", user, Unit))
                throw new InvalidOperationException("SetUserOrganisationalUnit failed for " + login);
            foreach (WorkWeekDay day in new[] { WorkWeekDay.Montag, WorkWeekDay.Dienstag, WorkWeekDay.Mittwoch, WorkWeekDay.Donnerstag, WorkWeekDay.Freitag })
                user.WorkDays.Add(new WorkDay(day, 480));
            if (!(bool)Call("SetUserWorkDays", user))
                throw new InvalidOperationException("SetUserWorkDays failed for " + login);
            return user;
        }

        /// <summary>Calls the manager's method of that name taking these arguments (ref arguments come back in the array).</summary>
        private object Call(string name, params object[] args)
        {
            MethodInfo method = _manager.GetType().GetMethods().Single(m => m.Name == name && m.GetParameters().Length == args.Length
                && m.GetParameters().Zip(args, (p, a) => a == null || p.ParameterType.IsByRef || p.ParameterType.IsInstanceOfType(a)).All(ok => ok));
            return method.Invoke(_manager, args);
        }
    }

    /// <summary>
    /// The SQL Server stand-in with a fresh database from the base schema, the team in it, and the web module started
    /// on that database. The team is made in this process through Contect.ConnectionString (process-wide), so the
    /// class runs in a collection of its own, apart from the parallel ones.
    /// </summary>
    public class WebModuleDatabaseFixture : SqlServerFixture, IDisposable
    {
        public const string Database = "UM4";

        public WebModuleTeam Team { get; }
        public WebModuleFixture Web { get; }

        public WebModuleDatabaseFixture()
            : base((Database, Path.Combine(TestEnvironment.RepositoryRoot(), "001_EvroLorAbsenceManagement", "src", "Database", "BaseSchema.sql")))
        {
            try
            {
                string bin = Path.Combine(TestEnvironment.RepositoryRoot(), "011_UMWebModul", "src", "UMWebModul", "bin");
                Team = new WebModuleTeam(Path.Combine(bin, "EvroLor.AbsenceManagement.dll"), ConnectionString(Database));
                Web = new WebModuleFixture(ConnectionString(Database));
            }
            catch
            {
                base.Dispose();
                throw;
            }
        }

        /// <summary>A browser of its own (own cookies, so own session) on the web module.</summary>
        public WebBrowser Browser()
        {
            return new WebBrowser(Web.Port);
        }

        public new void Dispose()
        {
            Web.Dispose();
            base.Dispose();
        }
    }

    [CollectionDefinition(nameof(WebModuleDatabase), DisableParallelization = true)]
    public class WebModuleDatabase
    {
    }

    /// <summary>One browser: its session cookie, requests without following redirects.</summary>
    public class WebBrowser
    {
        private readonly Uri _base;
        private readonly CookieContainer _cookies = new CookieContainer();

        public WebBrowser(int port)
        {
            _base = new Uri("http://127.0.0.1:" + port + "/");
        }

        public (HttpStatusCode Status, string Location, string Body) Get(string path)
        {
            return Send(path, null);
        }

        /// <summary>POST of a form with these fields (name=value pairs).</summary>
        public (HttpStatusCode Status, string Location, string Body) Post(string path, params string[] fields)
        {
            return Send(path, string.Join("&", fields.Select(f =>
            {
                int eq = f.IndexOf('=');
                return Uri.EscapeDataString(f.Substring(0, eq)) + "=" + Uri.EscapeDataString(f.Substring(eq + 1));
            })));
        }

        private (HttpStatusCode Status, string Location, string Body) Send(string path, string form)
        {
            var request = (HttpWebRequest)WebRequest.Create(new Uri(_base, path));
            request.Proxy = null;
            request.AllowAutoRedirect = false;
            request.CookieContainer = _cookies;
            request.Timeout = 120000;
            if (form != null)
            {
                byte[] data = Encoding.UTF8.GetBytes(form);
                request.Method = "POST";
                request.ContentType = "application/x-www-form-urlencoded";
                request.ContentLength = data.Length;
                using (Stream body = request.GetRequestStream())
                    body.Write(data, 0, data.Length);
            }
            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e) when (e.Response != null)
            {
                response = (HttpWebResponse)e.Response;
            }
            using (response)
            using (var reader = new StreamReader(response.GetResponseStream()))
            {
                string location = response.Headers["Location"];
                return (response.StatusCode, location == null ? null : new Uri(_base, location).AbsolutePath, reader.ReadToEnd());
            }
        }

        /// <summary>Logs in; the answer of the login POST.</summary>
        public (HttpStatusCode Status, string Location, string Body) LogIn(string login, string password)
        {
            Get("/Account/Login");
            return Post("/Account/Login", "UserName=" + login, "Password=" + password);
        }
    }

    /// <summary>
    /// The web module's jobs through HTTP, with the team's member (Erika Muster) and leader (Lena Leiter):
    /// each request test asks for leave in a week of its own in the next year.
    /// </summary>
    [Collection(nameof(WebModuleDatabase))]
    public class WebModuleJobsTests : IClassFixture<WebModuleDatabaseFixture>
    {
        private readonly WebModuleDatabaseFixture _db;

        public WebModuleJobsTests(WebModuleDatabaseFixture db)
        {
            _db = db;
        }

        /// <summary>Monday of the given week of next year.</summary>
        private static DateTime Monday(int week)
        {
            DateTime day = new DateTime(DateTime.Today.Year + 1, 1, 1).AddDays(7 * week);
            while (day.DayOfWeek != DayOfWeek.Monday)
                day = day.AddDays(-1);
            return day;
        }

        private static string D(DateTime day)
        {
            return day.ToString("dd.MM.yyyy");
        }

        private WebBrowser LoggedIn(AbsenceUser user)
        {
            WebBrowser browser = _db.Browser();
            var login = browser.LogIn(user.LoginName, WebModuleTeam.Password);
            Assert.Equal("/Application", login.Location);
            return browser;
        }

        /// <summary>The ID of the leave type ("Urlaub") in the request form.</summary>
        private static string LeaveType(string form)
        {
            string vacation = Regex.Match(form, "<option value=\"(\\d+)\"[^>]*>Urlaub</option>").Groups[1].Value;
            Assert.NotEqual("", vacation);
            return vacation;
        }

        /// <summary>The request form's fields for whole-day leave from first to last, with the given dates' text and deputy.</summary>
        private static string[] RequestFields(string form, string first, string last, AbsenceUser deputy = null)
        {
            return new[]
            {
                "CalendarEntryTypes=" + LeaveType(form),
                "DeputySelect=" + (deputy == null ? "-1" : deputy.ID.ToString()), "DeputySelect2=-1", "DeputySelect3=-1", "DeputySelect4=-1", "DeputySelect5=-1",
                "EntryState=APPLICATION", "EntryPeriod=ALL_DAY",
                "datepickerStart=" + first, "datepickerEnd=" + last,
                "txtInfo=Testantrag",
            };
        }

        /// <summary>
        /// The member's request from Monday to Wednesday of the week (with the deputy given), checked and submitted as
        /// the form offers; the ID of the entry it made.
        /// </summary>
        private ulong Submit(WebBrowser member, int week, AbsenceUser deputy = null)
        {
            DateTime first = Monday(week), last = first.AddDays(2);
            string[] fields = RequestFields(member.Get("/Application/Index").Body, D(first), D(last), deputy);
            Assert.Equal("/Application", member.Post("/Application/Index", fields.Concat(new[] { "btnProof=x" }).ToArray()).Location);
            string page = member.Get("/Application/Index").Body;
            // A warning asks yes or no (btnOkApprove), a check without one offers to apply (btnApprove).
            foreach (string button in new[] { "btnOkApprove", "btnApprove" }.Where(b => page.Contains("name=\"" + b + "\"")).Take(1).ToList())
            {
                Assert.Equal("/Application", member.Post("/Application/Index", fields.Concat(new[] { button + "=x" }).ToArray()).Location);
                page = member.Get("/Application/Index").Body;
            }
            if (page.Contains("name=\"btnOK\""))
                member.Post("/Application/Index", fields.Concat(new[] { "btnOK=x" }).ToArray());

            return EntryId(member, first, last);
        }

        /// <summary>The ID of the newest entry from first to last in Entry/All.</summary>
        private static ulong EntryId(WebBrowser browser, DateTime first, DateTime last)
        {
            Match row = Regex.Match(browser.Get("/Entry/All").Body,
                "<td>" + D(first) + "</td>\\s*<td>" + D(last) + "</td>(?:(?!</tr>).)*/Entry/Details/(\\d+)", RegexOptions.Singleline);
            Assert.True(row.Success, "no entry from " + D(first) + " to " + D(last));
            return ulong.Parse(row.Groups[1].Value);
        }

        /// <summary>The state text that Entry/Details shows.</summary>
        private static string Status(WebBrowser browser, ulong id)
        {
            var details = browser.Get("/Entry/Details/" + id);
            Assert.Equal(HttpStatusCode.OK, details.Status);
            return Regex.Match(details.Body, "<td id=\"status\">\\s*([^<]*?)\\s*</td>").Groups[1].Value;
        }

        // A new visitor gets a session with its manager: the start page forwards to the form, which asks for the login.
        [Fact]
        public void StartPageForwardsARunningSessionToTheRequestFormWhichAsksForTheLogin()
        {
            WebBrowser browser = _db.Browser();
            Assert.Equal("/Application", browser.Get("/").Location);
            Assert.Equal("/Account/Login", browser.Get("/Application").Location);
            var login = browser.Get("/Account/Login");
            Assert.Equal(HttpStatusCode.OK, login.Status);
            Assert.Contains(TestEnvironment.WebText("TXT_LOG_IN_INFO"), login.Body);
        }

        [Fact]
        public void LogInLeadsToTheRequestFormAndLogOffEndsTheSession()
        {
            WebBrowser member = LoggedIn(_db.Team.Member);
            var form = member.Get("/Application");
            Assert.Equal(HttpStatusCode.OK, form.Status);
            Assert.Contains(TestEnvironment.WebText("TXT_HELLO") + " Erika Muster", form.Body);
            Assert.Contains(TestEnvironment.WebText("BTN_LOG_OUT"), form.Body);

            Assert.Equal("/Account/Login", member.Get("/Account/LogOff").Location);
            Assert.Equal("/Account/Login", member.Get("/Application").Location);
        }

        [Fact]
        public void ARequestSubmittedThroughTheFormExists()
        {
            WebBrowser member = LoggedIn(_db.Team.Member);
            ulong id = Submit(member, 10);

            Assert.Equal(TestEnvironment.WebText("STATE_APPLICATION"), Status(member, id));
            string details = member.Get("/Entry/Details/" + id).Body;
            Assert.Contains("<td>Urlaub</td>", details);
            Assert.Contains("<td>" + D(Monday(10)) + "</td>", details);
        }

        [Fact]
        public void ThePendingRequestIsListedForTheMemberAndTheLeader()
        {
            ulong id = Submit(LoggedIn(_db.Team.Member), 12);
            string link = "href=\"/Entry/Details/" + id + "\"";

            WebBrowser leader = LoggedIn(_db.Team.Leader);
            Assert.Matches("<td>\\s*" + TestEnvironment.WebText("STATE_APPLICATION") + "\\s*</td>\\s*<td><a " + link, leader.Get("/Entry/Index").Body);
            Assert.Contains(link, leader.Get("/Entry/All").Body);
            Assert.Contains(link, LoggedIn(_db.Team.Member).Get("/Entry/Index").Body);
        }

        [Fact]
        public void TheLeaderApprovesTheRequest()
        {
            ulong id = Submit(LoggedIn(_db.Team.Member), 14);
            WebBrowser leader = LoggedIn(_db.Team.Leader);
            Assert.Contains("name=\"btnGenehmigen\"", leader.Get("/Entry/Details/" + id).Body);

            Assert.Equal("/Entry", leader.Post("/Entry/Details/" + id, "btnGenehmigen=x").Location);
            Assert.Equal(TestEnvironment.WebText("STATE_APPROVAL"), Status(leader, id));
            // Decided: no longer pending, still among all requests.
            string link = "href=\"/Entry/Details/" + id + "\"";
            Assert.DoesNotContain(link, leader.Get("/Entry/Index").Body);
            Assert.Contains(link, leader.Get("/Entry/All").Body);
        }

        [Fact]
        public void TheTeamCalendarShowsTheEntryInItsWeekAndMovesByWeek()
        {
            Submit(LoggedIn(_db.Team.Member), 16);
            DateTime monday = Monday(16);
            WebBrowser leader = LoggedIn(_db.Team.Leader);
            leader.Get("/Overview");

            Assert.Equal("/Overview", leader.Post("/Overview/Index", "dayID=" + monday.Day, "monthID=" + monday.Month, "yearID=" + monday.Year,
                "UnitSelect=" + _db.Team.Unit.ID, "search=").Location);
            string week = leader.Get("/Overview").Body;
            Assert.Contains(monday.ToString("dd.MM.yyyy"), week);
            Assert.Matches("<td>Erika Muster</td>\\s*(<td><span[^>]*>Urlaub</span></td>\\s*){3}", week);

            Assert.Equal("/Overview", leader.Post("/Overview/Index", "dayID=" + monday.Day, "monthID=" + monday.Month, "yearID=" + monday.Year,
                "btnWeekNext=x", "search=Leiter").Location);
            string next = leader.Get("/Overview").Body;
            Assert.Contains(monday.AddDays(7).ToString("dd.MM.yyyy"), next);
            Assert.Contains("<td>Lena Leiter</td>", next);
            Assert.DoesNotContain("<td>Erika Muster</td>", next);

            // A month step shows the whole next month.
            leader.Post("/Overview/Index", "dayID=" + monday.Day, "monthID=" + monday.Month, "yearID=" + monday.Year, "btnMonthNext=x", "search=");
            DateTime month = new DateTime(monday.Year, monday.Month, 1).AddMonths(1);
            string days = string.Join("", Regex.Matches(leader.Get("/Overview").Body, "<th>\\w+ (\\d\\d\\.\\d\\d\\.\\d{4})").Cast<Match>().Select(m => m.Groups[1].Value + ";"));
            Assert.Equal(string.Join("", Enumerable.Range(0, DateTime.DaysInMonth(month.Year, month.Month)).Select(i => D(month.AddDays(i)) + ";")), days);
        }

        [Fact]
        public void TheLeaveReportShowsTheFiguresOfTheUnitsUsers()
        {
            WebBrowser leader = LoggedIn(_db.Team.Leader);
            leader.Get("/Report");
            DateTime day = new DateTime(DateTime.Today.Year, 12, 31);
            Assert.Equal("/Report", leader.Post("/Report/Index", "datepickerStart=" + D(day),
                "startDayDP=31", "startMonthDP=12", "startYearDP=" + day.Year, "UnitSelect=" + _db.Team.Unit.ID).Location);
            string report = leader.Get("/Report").Body;
            Assert.Contains(TestEnvironment.WebText("TXT_REPORT_HEADER"), report);
            Assert.Contains("value=\"" + D(day) + "\"", report);
            foreach (string name in new[] { "Erika Muster", "Lena Leiter" })
                Assert.Matches("<td>" + name + "</td>(\\s*<td>-?[0-9]+(,[0-9]+)?</td>){10}", report);
        }

        // A request over the member's own one of the same type, confirmed with yes, replaces it: the old one is cancelled.
        [Fact]
        public void ARequestConfirmedOverOneOfTheSameTypeReplacesIt()
        {
            WebBrowser member = LoggedIn(_db.Team.Member);
            ulong old = Submit(member, 18);
            DateTime first = Monday(18).AddDays(1), last = first.AddDays(2);
            string[] fields = RequestFields(member.Get("/Application/Index").Body, D(first), D(last));
            // The check names the entry already there (an error); its OK replaces it.
            member.Post("/Application/Index", fields.Concat(new[] { "btnProof=x" }).ToArray());
            string checkedForm = member.Get("/Application/Index").Body;
            Assert.Contains(string.Format(WebUtility.HtmlDecode(TestEnvironment.WebText("MSG_GleichTypInGleichPeriod")), "Urlaub", D(Monday(18)), D(Monday(18).AddDays(2))), checkedForm);
            Assert.Contains("name=\"btnOkApprove\"", checkedForm);
            Assert.Equal("/Application", member.Post("/Application/Index", fields.Concat(new[] { "btnOkApprove=x" }).ToArray()).Location);

            ulong id = EntryId(member, first, last);
            Assert.NotEqual(old, id);
            Assert.Equal(TestEnvironment.WebText("STATE_APPLICATION"), Status(member, id));
            Assert.Equal("CANCELATION", Status(member, old));
        }

        // With deputies on, the named deputy sees the request and accepts it on Details; the leader decides after.
        [Fact]
        public void TheNamedDeputyAcceptsTheRequestBeforeTheLeaderApprovesIt()
        {
            WebBrowser member = LoggedIn(_db.Team.Member);
            _db.Team.DeputiesMustApprove(int.Parse(LeaveType(member.Get("/Application/Index").Body)));
            ulong id = Submit(member, 20, _db.Team.Deputy);

            WebBrowser deputy = LoggedIn(_db.Team.Deputy);
            Assert.Contains("href=\"/Entry/Details/" + id + "\"", deputy.Get("/Entry/Index").Body);
            string details = deputy.Get("/Entry/Details/" + id).Body;
            Assert.Contains("name=\"btnStellvertretungAnnehmen\"", details);
            Assert.Contains("name=\"btnStellvertretungAblehnen\"", details);
            Assert.Equal("/Entry", deputy.Post("/Entry/Details/" + id, "btnStellvertretungAnnehmen=x").Location);

            WebBrowser leader = LoggedIn(_db.Team.Leader);
            Assert.Equal("DEPUTYAPPROVAL", Status(leader, id));
            Assert.Equal("/Entry", leader.Post("/Entry/Details/" + id, "btnGenehmigen=x").Location);
            Assert.Equal(TestEnvironment.WebText("STATE_APPROVAL"), Status(leader, id));
        }

        // Error paths: a wrong password shows the manager's message; an empty start date fails as the form's date lines do.
        [Fact]
        public void WrongPasswordShowsTheManagersMessageAndAnEmptyStartDateFails()
        {
            var wrong = _db.Browser().LogIn("erika.muster", "falsch");
            Assert.Equal(HttpStatusCode.OK, wrong.Status);
            Assert.Contains(TestEnvironment.WebText("MSG_WrongPassword", "001_EvroLorAbsenceManagement/src/My/Resources/Resources.resx"), wrong.Body);

            WebBrowser member = LoggedIn(_db.Team.Member);
            string[] fields = RequestFields(member.Get("/Application/Index").Body, "", "");
            var check = member.Post("/Application/Index", fields.Concat(new[] { "btnProof=x" }).ToArray());
            Assert.Equal(HttpStatusCode.InternalServerError, check.Status);
            Assert.Contains("FormatException", check.Body);
        }
    }
}
