/*
 * Runs the Utils data managers against a database built from the base schema. UtilsDatabaseFixture
 * is created once for the collection and sets the process-wide connection setting; each test class
 * instance sets it again, and Scalar gives raw SQL checks beside the managers' own results. The
 * tests check that an empty licence table yields an in-memory demo licence, that a user
 * round-trips and an update with an empty password keeps the stored one, and how saving a calendar
 * entry cuts an error-check period short. All tests share one database, so rows written by one
 * remain for the next.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Data.DAL;
using EvroLor.Utils.Licence;
using Xunit;
using Zeiterfassung.DataAccess;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The SQL Server stand-in with a fresh database from the base schema, set as the Utils managers' connection
    /// (Contect.ConnectionString, which is process-wide: the tests using it run in one non-parallel collection).
    /// </summary>
    public class UtilsDatabaseFixture : SqlServerFixture
    {
        /// <summary>
        /// The same name both creates the database through the base class and builds every
        /// connection string the tests use.
        /// </summary>
        public const string Database = "UtilsManagerTest";

        /// <summary>
        /// The tuple pairs the database name with the schema script, found from the repository
        /// root.
        /// </summary>
        public UtilsDatabaseFixture()
            : base((Database, Path.Combine(TestEnvironment.RepositoryRoot(), "001_EvroLorAbsenceManagement", "src", "Database", "BaseSchema.sql")))
        {
            Contect.ConnectionString = ConnectionString(Database);
        }

        /// <summary>
        /// Opens a new connection per call and returns the first column of the first row, null when
        /// there are no rows and DBNull for a SQL NULL.
        /// </summary>
        public object Scalar(string sql)
        {
            using (var connection = new SqlConnection(ConnectionString(Database)))
            using (var command = new SqlCommand(sql, connection))
            {
                connection.Open();
                return command.ExecuteScalar();
            }
        }
    }

    [CollectionDefinition(nameof(UtilsDatabase), DisableParallelization = true)]
    public class UtilsDatabase : ICollectionFixture<UtilsDatabaseFixture>
    {
    }

    [Collection(nameof(UtilsDatabase))]
    public class UtilsManagerTests
    {
        private readonly UtilsDatabaseFixture _db;

        public UtilsManagerTests(UtilsDatabaseFixture db)
        {
            _db = db;
            // Set again for each test instance, so a change to the static setting by another class
            // does not carry over into these tests.
            Contect.ConnectionString = db.ConnectionString(UtilsDatabaseFixture.Database);
        }

        [Fact]
        public void EmptyLicenceTableGivesTheDemoLicenceWithEveryModuleOff()
        {
            Assert.Equal(0, Convert.ToInt32(_db.Scalar("SELECT COUNT(*) FROM License")));
            // Clears the cached licence, so ActiveLicense reads the empty table anew.
            LicensManager.ResetLicense();

            License licence = LicensManager.ActiveLicense;
            Assert.False(LicensManager.IsLicenceNull());
            Assert.Equal("DEMO", licence.OrgName);
            Assert.Equal(LicenseModule.DemoLicenseType, licence.GetlicenseType(ProduktList.keine));
            Assert.Equal(25, licence.GetActiveUsersCount(ProduktList.keine));
            // The demo validity limit lies before today, so the demo licence is already expired.
            Assert.True(licence.GetValidityLimit(ProduktList.keine) < DateTime.Today);
            Assert.False(licence.IsZeiterfassungAktiviert());
            // Enum.GetValues covers every module, including any added to ModulList later.
            foreach (ModulList modul in Enum.GetValues(typeof(ModulList)))
                Assert.False(licence.IsModulAktiviert(modul), modul.ToString());
            // The second count shows the demo licence is not written to the table.
            Assert.Equal(0, Convert.ToInt32(_db.Scalar("SELECT COUNT(*) FROM License")));
        }

        [Fact]
        public void UserIsStoredAndReadBackAndAnUpdateKeepsThePassword()
        {
            var user = new AbsenceUser(0, "Berg", "Anna") { Email = "anna.berg@example.org", PersonalNumber = "P-17", EntryApprovalCount = 2 };
            // Only the sixth argument differs between this call and the update below, true here
            // and false there, and SubstitutionRequired follows it from true to false.
            ulong id = StoredProceduresManager.SetUser(user, "stored-secret", true, 0, false, true, false);
            Assert.True(id > 0);

            DataRow row = StoredProceduresManager.GetUser(id, "de", "NORMAL").Rows[0];
            Assert.Equal("Berg", row["surname"]);
            Assert.Equal("Anna", row["firstname"]);
            Assert.Equal("anna.berg@example.org", row["email"]);
            Assert.Equal("P-17", row["personalNumber"]);
            Assert.Equal(2, Convert.ToInt32(row["entryApprovalCount"]));
            Assert.True(Convert.ToBoolean(row["SubstitutionRequired"]));

            // With the returned id set, the next SetUser updates that user and returns the same
            // id.
            user.ID = id;
            user.SurName = "Berg-Kurz";
            Assert.Equal(id, StoredProceduresManager.SetUser(user, "", true, 0, false, false, false));
            row = StoredProceduresManager.GetUser(id, "de", "NORMAL").Rows[0];
            Assert.Equal("Berg-Kurz", row["surname"]);
            // The update passed an empty password, yet the first one is still stored.
            Assert.Equal("stored-secret", row["loginPassword"]);
            Assert.False(Convert.ToBoolean(row["SubstitutionRequired"]));
        }

        [Fact]
        public void ErrorCheckPeriodEndsTheDayBeforeANewEntry()
        {
            var settings = new TimeTableErrorSettings { UserID = 4711, StartDate = new DateTime(2024, 5, 1), EndDate = new DateTime(2024, 5, 20), LastDate = new DateTime(2024, 5, 20) };
            // Refresh comes before the save so GetItem reflects it; Assert.Same then shows the
            // manager keeps the saved instance itself.
            TimeTableErrorSettingsManager.Refresh();
            Assert.True(TimeTableErrorSettingsManager.Save(settings));
            Assert.Same(settings, TimeTableErrorSettingsManager.GetItem(4711));

            var entry = new CalendarEntry { User = new AbsenceUser(4711, "Berg", "Anna"), EntryStart = new DateTime(2024, 5, 10), EntryEnd = new DateTime(2024, 5, 12) };
            Assert.True(TimeTableErrorSettingsManager.Save(entry));
            // The time table's lookup of the settings leaves the stored period as it is.
            TimeTableErrorSettingsManager.GetItemFirst(4711);
            TimeTableErrorSettings stored = TimeTableErrorSettingsManager.GetListFromSQL(4711);
            Assert.Equal(new DateTime(2024, 5, 1), stored.StartDate);
            // The entry starts inside the period, so its end moves to the day before the entry
            // start, the 10th giving the 9th, and the last date falls back to the 1900 floor.
            Assert.Equal(new DateTime(2024, 5, 9), stored.EndDate);
            Assert.Equal(new DateTime(1900, 1, 1), stored.LastDate);

            // Moved before the period start, the entry leaves no period at all, so start and end
            // both go to the floor value.
            entry.EntryStart = new DateTime(2024, 4, 30);
            Assert.True(TimeTableErrorSettingsManager.Save(entry));
            stored = TimeTableErrorSettingsManager.GetListFromSQL(4711);
            Assert.Equal(new DateTime(1900, 1, 1), stored.StartDate);
            Assert.Equal(new DateTime(1900, 1, 1), stored.EndDate);
        }
    }
}
