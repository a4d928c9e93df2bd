using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using EvroLor.UserManagement;
using EvroLor.Utils;
using Evrolor.Common;
using Xunit;
using Zeiterfassung.SyncService;
using Zeiterfassung.SyncServiceConfig;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// What the sync service needs, on free loopback ports in one temporary folder: the SQL Server stand-in with a
    /// fresh time-tracking database (UM4, from the base schema) and the ERP database (WAWI, from
    /// stubs/ErpDatabase), the SMTP sink (stubs/SmtpSink) storing the mails, an import folder, and the settings file
    /// written through the service's Settings. The service's start (AppStart) has run against UM4; its manager (logged
    /// in as the administrator) has made a unit below the root with two users: an employee and her leader, both with a
    /// mail address.
    /// </summary>
    public class SyncServiceFixture : SqlServerFixture, IDisposable
    {
        public const string SenderMail = "zeiterfassung@example.com";
        public const string EmployeeMail = "erika.muster@example.com";
        public const string LeaderMail = "leo.leiter@example.com";

        private readonly Process _sink;
        private readonly AbsenceOrganisationalUnit _unit;

        public string Temp { get; } = Path.Combine(Path.GetTempPath(), "SyncServiceFixture-" + Guid.NewGuid().ToString("N"));
        public string MailDir => Path.Combine(Temp, "mails");
        public string ImportDir => Path.Combine(Temp, "import");
        public string SettingsFile => Path.Combine(Temp, "SyncSettings.xml");
        public int SmtpPort { get; } = TestEnvironment.FreePort();
        public long EmployeeId { get; }
        public long LeaderId { get; }

        public SyncServiceFixture()
            : base(("UM4", RepositoryFile("001_EvroLorAbsenceManagement", "src", "Database", "BaseSchema.sql")),
                   ("WAWI", RepositoryFile("stubs", "ErpDatabase", "ErpDatabase.sql")))
        {
            Directory.CreateDirectory(MailDir);
            Directory.CreateDirectory(ImportDir);

            string sink = RepositoryFile("stubs", "SmtpSink", "bin", "Debug", "net10.0", "SmtpSink.dll");
            var start = new ProcessStartInfo("dotnet", "\"" + sink + "\" --dir \"" + MailDir + "\" --port " + SmtpPort)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            start.EnvironmentVariables["DOTNET_EnableDiagnostics"] = "0";
            _sink = Process.Start(start);
            if (!TestEnvironment.WaitForPort(SmtpPort, true, TimeSpan.FromSeconds(30), () => _sink.HasExited))
            {
                Dispose();
                throw new InvalidOperationException("The SMTP sink did not start.");
            }

            RemoteSettingsPath.Instance.path = SettingsFile;
            Settings settings = Settings.Instance;
            settings.LCID = 1031;
            settings.ConnectionString = ConnectionString("UM4");
            settings.WawiConnectionString = ConnectionString("WAWI");
            settings.SmtpServer = "127.0.0.1";
            settings.SmtpPort = SmtpPort;
            settings.SmtpMail = SenderMail;
            settings.SmtpName = "Zeiterfassung";
            settings.SmtpSSL = false;
            settings.SmtpLogin = false;
            settings.SmtpUser = "";
            settings.SmtpPW = "";
            settings.AdminMail = "";
            settings.ShortInterval = 5;
            settings.LongInterval = new TimeOfDay { Hour = 3, Minute = 15 };
            settings.WawiSyncInterval = 60;
            settings.ImportDir = ImportDir;
            settings.SaveSettings();
            settings.LoadSettings();

            // The jobs' log lines go to the application log, as the program's App.config sets it.
            global::Common.Logging.LogManager.Adapter = new Zeiterfassung.SyncService.Common.AppLogLoggerFactoryAdapter(
                new global::Common.Logging.Configuration.NameValueCollection { { "level", "DEBUG" } });
            // The facade is one per process: its caches may hold another test database's rows.
            Evrolor.Zeiterfassung.Logic.ZEDesktopInstanceManager.ResetGlobalCache();
            ZESyncServiceInstanceManager.AppStart(settings.ConnectionString);

            // The administrator has switched the time tracking on ten days ago (global setting), so the day checks
            // look at the days since then.
            var facade = Evrolor.Zeiterfassung.Logic.SingletonBusinessFacade.Instance;
            var global = facade.ErmittleGlobaleEinstellungen();
            global.ZeiterfassungAktiv = true;
            global.ZeiterfassungAktivSeit = new DateTimeOffset(DateTime.Today.AddDays(-10));
            if (!facade.GlobaleEinstellungenSpeichern(global))
                throw new InvalidOperationException("The global time-tracking settings were not saved.");

            _unit = new AbsenceOrganisationalUnit(-1, "Test department") { Parent = facade.UM4Manager.GetOrganisationalUnitByID(0) };
            _unit.ID = facade.UM4Manager.SetOrganisationalUnit(_unit);
            if (_unit.ID <= 0)
                throw new InvalidOperationException("SetOrganisationalUnit gave " + _unit.ID);
            EmployeeId = NewUser("Muster", "Erika", Gender.female, EmployeeMail);
            LeaderId = NewUser("Leiter", "Leo", Gender.male, LeaderMail, EvroLor.UserManagement.User.LVL_LEADER);
        }

        public static string RepositoryFile(params string[] parts)
        {
            return Path.Combine(new[] { TestEnvironment.RepositoryRoot() }.Concat(parts).ToArray());
        }

        /// <summary>
        /// A user of the fixture's unit at the given level, made by the administrator through the manager as the
        /// administration does (SetUser, SetUserOrganisationalUnit, SetUserWorkDays), working every day of the week
        /// eight hours. With activeSince, the administrator then switches the user's time tracking on since that day
        /// (the user's own general settings; an employee's time tracking is off until then).
        /// </summary>
        public long NewUser(string surname, string firstname, Gender gender, string email, int level = EvroLor.UserManagement.User.LVL_STANDARD, DateTime? activeSince = null)
        {
            var facade = Evrolor.Zeiterfassung.Logic.SingletonBusinessFacade.Instance;
            var manager = facade.UM4Manager;
            var user = new AbsenceUser(0UL, surname, firstname)
            {
                LoginName = (firstname + "." + surname).ToUpperInvariant(),
                Email = email,
                Gender = gender,
                OrgUnit = _unit,
                EntryDate = new DateTime(2000, 1, 1),
                RetirementDate = new DateTime(2200, 1, 1),
            };
            user.ID = manager.SetUser(user, "");
            if (user.ID == 0UL)
                throw new InvalidOperationException("SetUser gave 0 for " + user.LoginName);
            user.OrgUnitLevel = level;
            foreach (WorkWeekDay day in Enum.GetValues(typeof(WorkWeekDay)))
                user.WorkDays.Add(new WorkDay(day, 480));
            if (!manager.SetUserOrganisationalUnit(user, _unit) || !manager.SetUserWorkDays(user))
                throw new InvalidOperationException("The unit or the working days of " + user.LoginName + " were not saved.");
            if (activeSince != null)
            {
                var settings = facade.ErmittleMitarbeiterEinstellungenFuerAdministrierung(user.ID);
                settings.SwitchAlgemeinEinstellungen = false;
                settings.ZeiterfassungAktiv = true;
                settings.ZeiterfassungAktivSeit = new DateTimeOffset(activeSince.Value);
                Assert.True(facade.MitarbeiterEinstellungenSpeichern(settings, facade.GetMitarbeiter(user.ID)));
            }
            return (long)user.ID;
        }

        public object Scalar(string database, string sql, params (string Name, object Value)[] parameters)
        {
            using (var connection = new SqlConnection(ConnectionString(database)))
            using (var command = new SqlCommand(sql, connection))
            {
                foreach (var p in parameters)
                    command.Parameters.AddWithValue(p.Name, p.Value ?? DBNull.Value);
                connection.Open();
                return command.ExecuteScalar();
            }
        }

        /// <summary>The mails the sink holds, as stored (envelope headers first).</summary>
        public string[] Mails()
        {
            return Directory.GetFiles(MailDir, "*.eml").OrderBy(f => f).Select(File.ReadAllText).ToArray();
        }

        /// <summary>The subject of a stored mail, its encoded words decoded.</summary>
        public static string Subject(string mail)
        {
            Match header = Regex.Match(mail, @"^Subject:(.*(?:\r\n[ \t].*)*)", RegexOptions.Multiline);
            // Adjacent encoded words of the header joined into one, so that no character is split.
            string value = Regex.Replace(header.Groups[1].Value, @"\?=\s*=\?utf-8\?[BQ]\?", "", RegexOptions.IgnoreCase);
            return Regex.Replace(value, @"=\?utf-8\?(B|Q)\?(.*?)\?=", m => Encoding.UTF8.GetString(m.Groups[1].Value.ToUpperInvariant() == "B"
                ? Convert.FromBase64String(m.Groups[2].Value)
                : Regex.Matches(m.Groups[2].Value.Replace('_', ' '), "=([0-9A-F]{2})|.").Cast<Match>()
                    .Select(q => q.Groups[1].Success ? Convert.ToByte(q.Groups[1].Value, 16) : (byte)q.Value[0]).ToArray()),
                RegexOptions.IgnoreCase).Trim();
        }

        public new void Dispose()
        {
            if (_sink != null && !_sink.HasExited)
            {
                _sink.Kill();
                _sink.WaitForExit(10000);
            }
            _sink?.Dispose();
            base.Dispose();
            if (Directory.Exists(Temp))
                Directory.Delete(Temp, true);
        }
    }

    [CollectionDefinition("SyncService", DisableParallelization = true)]
    public class SyncServiceCollection : ICollectionFixture<SyncServiceFixture>
    {
    }
}
