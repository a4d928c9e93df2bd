/*
 * Tests ArbeitszeitUtil's working-time rules in two groups. One group runs without a database and
 * feeds hand-built holidays, calendar entries and shifts to the calculations. The other group
 * reads rules, users and group-linked shifts from a SQL Server database built from the base
 * schema. xUnit creates ArbeitszeitDatabaseFixture once for that class, and its Insert and Rule
 * helpers seed rows with typed parameters. All database tests share one database, so each test
 * keeps to its own user id (101, 102, 103 or a fresh identity) to stay clear of the others' rows.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>The SQL Server stand-in with a database made from the base schema.</summary>
    public class ArbeitszeitDatabaseFixture : SqlServerFixture
    {
        /// <summary>
        /// Name of the database the base fixture creates from the schema script; Cs builds its
        /// connection string from it.
        /// </summary>
        public const string Database = "ArbeitszeitUtilTest";

        /// <summary>
        /// Passes the base class one (name, script path) pair; the script path is built from the
        /// repository root that TestEnvironment reports.
        /// </summary>
        public ArbeitszeitDatabaseFixture()
            : base((Database, Path.Combine(TestEnvironment.RepositoryRoot(), "001_EvroLorAbsenceManagement", "src", "Database", "BaseSchema.sql")))
        {
        }

        public string Cs => ConnectionString(Database);

        /// <summary>
        /// Runs one INSERT with typed parameters and returns the identity it created, or 0 when
        /// SCOPE_IDENTITY is NULL because the table has no identity column.
        /// </summary>
        public long Insert(string sql, params (string Name, SqlDbType Type, object Value)[] parameters)
        {
            // Each call opens and disposes its own connection, so every insert is committed on
            // return and no connection is shared between tests.
            using (var connection = new SqlConnection(Cs))
            using (var command = new SqlCommand(sql + "; SELECT CAST(SCOPE_IDENTITY() AS BIGINT)", connection))
            {
                // A null value is sent as DBNull.Value, because SqlClient treats a parameter whose
                // Value is null as not supplied.
                foreach (var p in parameters)
                    command.Parameters.Add(p.Name, p.Type).Value = p.Value ?? DBNull.Value;
                connection.Open();
                // ExecuteScalar returns the first column of the first row, which here is the
                // result of the appended SELECT.
                object id = command.ExecuteScalar();
                return id == null || id == DBNull.Value ? 0 : Convert.ToInt64(id);
            }
        }

        /// <summary>A working-time rule of the user: minutes on the week day (1 Monday), valid from the date.</summary>
        public void Rule(long userId, int weekDay, int minutes, DateTime? validFrom, bool historical)
        {
            // The deduction is fixed at 50 percent, which the copy test reads back as
            // AbzugProzent. Context type is 0, and the row is marked not deleted and active. A
            // null validFrom stores NULL in gueltigVon.
            Insert("INSERT INTO UserWorkDay (userID, weekDayID, workTime, abzugProzent, gueltigVon, prozentual, HistArbeitszeitDef, contextTyp, geloescht, aktiv) " +
                   "VALUES (@U, @W, @T, 50, @V, 100, @H, 0, 0, 1)",
                ("@U", SqlDbType.BigInt, userId), ("@W", SqlDbType.Int, weekDay), ("@T", SqlDbType.Int, minutes),
                ("@V", SqlDbType.DateTimeOffset, validFrom.HasValue ? (object)new DateTimeOffset(validFrom.Value) : null),
                ("@H", SqlDbType.Bit, historical));
        }
    }

    public class ArbeitszeitUtilTests
    {
        /// <summary>
        /// The one Monday on which every holiday, entry and shift profile below is placed.
        /// </summary>
        private static readonly DateTime Monday = new DateTime(2024, 3, 4);

        private static CalendarEntry Entry(string dayTime)
        {
            return new CalendarEntry { EntryDayTime = new CalendarEntryDayTime(dayTime, dayTime) };
        }

        /// <summary>
        /// One holiday on Monday whose VacationSubtractionValue is the factor the tests below
        /// expect the day's minutes to be scaled by.
        /// </summary>
        private static List<CalendarDate> Holiday(decimal value)
        {
            return new List<CalendarDate> { new CalendarDate { DateValue = Monday, VacationSubtractionValue = value } };
        }

        /// <summary>
        /// Calls MultiplikationsfaktorFeiertage for Monday with 480 planned minutes and empty entry
        /// arrays unless others are given, and returns the span in minutes.
        /// </summary>
        private static double Minutes(bool vorrang, List<CalendarDate> holidays, CalendarEntry[] presences = null, CalendarEntry[] absences = null, bool predefinedAbsence = false)
        {
            return ArbeitszeitUtil.MultiplikationsfaktorFeiertage(vorrang, holidays, 480m, Monday, presences ?? new CalendarEntry[0], absences ?? new CalendarEntry[0], predefinedAbsence).TotalMinutes;
        }

        [Fact]
        public void HolidayFactorScalesTheDayUnlessTheShiftIgnoresHolidays()
        {
            // No holiday leaves 480 minutes. Factor 0.5 gives 480 × 0.5 = 240 and factor 0 gives
            // 0. With vorrang false the holiday is ignored and 480 stays.
            Assert.Equal(480, Minutes(true, new List<CalendarDate>()));
            Assert.Equal(240, Minutes(true, Holiday(0.5m)));
            Assert.Equal(0, Minutes(true, Holiday(0m)));
            Assert.Equal(480, Minutes(false, Holiday(0m)));
        }

        [Fact]
        public void PresenceCountsItsHalfDayAbsenceRemovesIt()
        {
            // A whole-day presence on a holiday of factor 0 restores 480. A morning absence halves
            // the day to 240 and a whole-day absence removes it, unless predefinedAbsence is set,
            // which keeps 480.
            Assert.Equal(480, Minutes(true, Holiday(0m), presences: new[] { Entry("ALL_DAY") }));
            Assert.Equal(240, Minutes(true, new List<CalendarDate>(), absences: new[] { Entry("MORNING") }));
            Assert.Equal(0, Minutes(true, new List<CalendarDate>(), absences: new[] { Entry("ALL_DAY") }));
            Assert.Equal(480, Minutes(true, new List<CalendarDate>(), absences: new[] { Entry("ALL_DAY") }, predefinedAbsence: true));
        }

        [Fact]
        public void ShiftIsInItsOffsetOnWeekDaysWithoutWorkingTime()
        {
            // Working time is set only on Monday (6 to 14 o'clock); Tuesday's pair is empty and
            // the other days are left unset.
            var schicht = new Schicht(new Zeitprofil
            {
                AZMontag = new UhrzeitPaar(Monday.AddHours(6), Monday.AddHours(14)),
                AZDienstag = new UhrzeitPaar(null, null),
            });
            // Monday has working time, so it is not in the offset; Tuesday (empty pair) and
            // Wednesday (unset) both are.
            Assert.False(ArbeitszeitUtil.IstTagImSchichtVersatz(schicht, new DateTimeOffset(Monday)));
            Assert.True(ArbeitszeitUtil.IstTagImSchichtVersatz(schicht, new DateTimeOffset(Monday.AddDays(1))));
            Assert.True(ArbeitszeitUtil.IstTagImSchichtVersatz(schicht, new DateTimeOffset(Monday.AddDays(2))));
        }
    }

    public class ArbeitszeitUtilDatabaseTests : IClassFixture<ArbeitszeitDatabaseFixture>
    {
        private readonly ArbeitszeitDatabaseFixture _db;

        public ArbeitszeitUtilDatabaseTests(ArbeitszeitDatabaseFixture db)
        {
            _db = db;
        }

        [Fact]
        public void HistoricalRuleIsValidFromItsDateUntilTheNextOne()
        {
            // User 101, week day 1: historical rules of 480 and 240 minutes with two start days,
            // plus a non-historical rule of 300 that none of the lookups below return.
            _db.Rule(101, 1, 480, new DateTime(2020, 1, 1), true);
            _db.Rule(101, 1, 240, new DateTime(2022, 1, 3), true);
            _db.Rule(101, 1, 300, null, false);

            // All days checked are Mondays except the last. Before the first start the result is
            // 0, the Monday before the second start 480, and that start day 240. The Tuesday after
            // gives 0 because the rules are for week day 1.
            Assert.Equal(0, ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(101, new DateTime(2019, 12, 30), _db.Cs).Minuten());
            Assert.Equal(480, ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(101, new DateTime(2021, 12, 27), _db.Cs).Minuten());
            Assert.Equal(240, ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(101, new DateTime(2022, 1, 3), _db.Cs).Minuten());
            Assert.Equal(0, ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(101, new DateTime(2022, 1, 4), _db.Cs).Minuten());

            // From a day between the two starts, both rules come back in start order (480, 240);
            // from a day after the second start, only 240.
            var abDatum = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionenFuerMitarbeiterAbDatum(101, new DateTime(2021, 6, 1), _db.Cs);
            Assert.Equal(new[] { 480.0, 240.0 }, abDatum.Select(d => d.Minuten()));
            Assert.Equal(new[] { 240.0 }, ArbeitszeitUtil.ErmittleArbeitszeitDefinitionenFuerMitarbeiterAbDatum(101, new DateTime(2022, 6, 1), _db.Cs).Select(d => d.Minuten()));

            // Only the later historical rule counts as valid now: Monday, 240 minutes.
            WorkDay heute = Assert.Single(ArbeitszeitUtil.ErmittleWorkDayKistMitAktuellenGueltigkeit(101, _db.Cs));
            Assert.Equal(WorkWeekDay.Montag, heute.WeekDay);
            Assert.Equal(240, heute.WorkTime);
        }

        [Fact]
        public void WeekScheduleIsCopiedOnceIntoHistoricalRules()
        {
            // Only a non-historical rule of 450 minutes exists, so historical working time counts
            // as not yet activated.
            _db.Rule(102, 1, 450, null, false);
            Assert.False(ArbeitszeitUtil.HistArbeitszeitBereitsAktiviert(102, _db.Cs));

            // Read as non-historical, the 450 minutes come back as WorkTime in hours: 450 / 60 =
            // 7.5.
            ArbeitszeitDefinition plain = Assert.Single(ArbeitszeitUtil.ErmittleArbeitszeitDefinitionFuerTagUndMitarbeiter(102, WorkWeekDay.Montag, _db.Cs, false));
            Assert.Equal(7.5, plain.WorkTime);
            Assert.Equal(102UL, plain.userID);

            // PartWorkDaysErstellen stores the definition as a historical rule from this
            // ValidFrom. Afterwards the user counts as activated, and the copy keeps 450 minutes
            // and the 50 percent deduction.
            plain.ValidFrom = new DateTime(2023, 2, 1);
            ArbeitszeitUtil.PartWorkDaysErstellen(plain, _db.Cs, 1);

            Assert.True(ArbeitszeitUtil.HistArbeitszeitBereitsAktiviert(102, _db.Cs));
            ArbeitszeitDefinition hist = Assert.Single(ArbeitszeitUtil.ErmittleArbeitszeitDefinitionFuerTagUndMitarbeiter(102, WorkWeekDay.Montag, _db.Cs, true));
            Assert.Equal(new DateTime(2023, 2, 1), hist.ValidFrom);
            Assert.Equal(450, hist.Minuten());
            Assert.Equal(50, hist.AbzugProzent);
        }

        [Fact]
        public void MitarbeiterComesFromTheUserRowAndItsSettings()
        {
            // A fresh user row whose identity Insert returns, so no fixed id is needed.
            long id = _db.Insert("INSERT INTO [User] (surname, firstname, entryDate) VALUES (@S, @F, @E)",
                ("@S", SqlDbType.NVarChar, "Muster"), ("@F", SqlDbType.NVarChar, "Eva"), ("@E", SqlDbType.DateTime, new DateTime(2018, 4, 1)));
            // This setting row with value '1' is what the assertion on
            // IstHistorischeArbeitszeitAktiv below relies on.
            _db.Insert("INSERT INTO UserSetting (userID, setting, value) VALUES (@U, 'UM_ERW_ZEITDEF_AKTIV', '1')", ("@U", SqlDbType.BigInt, id));

            // FullName is surname, comma, first name; an id with no user row gives null.
            Mitarbeiter ma = ArbeitszeitUtil.GetMitarbeiter((ulong)id, _db.Cs);
            Assert.Equal(new DateTime(2018, 4, 1), ma.EntryDate);
            Assert.Equal("Muster, Eva", ma.FullName);
            Assert.True(ma.IstHistorischeArbeitszeitAktiv);
            Assert.Null(ArbeitszeitUtil.GetMitarbeiter(999999, _db.Cs));
        }

        [Fact]
        public void WorktimeOfADayComesFromTheValidShiftsOfTheEmployeesGroups()
        {
            const ulong userId = 103;
            long gruppe = _db.Insert("INSERT INTO Gruppe (bezeichnung, erstelltUserID, erstelltAm) VALUES ('Früh', 1, @A)", ("@A", SqlDbType.DateTimeOffset, DateTimeOffset.Now));
            // Working time only on Monday, 6:00 to 14:30 with a 12:00 to 12:30 break: 8.5 h − 0.5
            // h = 480 minutes. vorrangFeiertage is 1.
            long profil = _db.Insert("INSERT INTO Zeitprofil (bezeichnung, vonArbeitZeitMo, bisArbeitZeitMo, vonPauseZeit, bisPauseZeit, vorrangFeiertage, erstelltUserID, erstelltAm) " +
                                     "VALUES ('Früh', @V, @B, @PV, @PB, 1, 1, @A)",
                ("@V", SqlDbType.DateTime, new DateTime(1900, 1, 1, 6, 0, 0)), ("@B", SqlDbType.DateTime, new DateTime(1900, 1, 1, 14, 30, 0)),
                ("@PV", SqlDbType.DateTime, new DateTime(1900, 1, 1, 12, 0, 0)), ("@PB", SqlDbType.DateTime, new DateTime(1900, 1, 1, 12, 30, 0)),
                ("@A", SqlDbType.DateTimeOffset, DateTimeOffset.Now));
            // One statement for both links: the user's link is open-ended, while the profile's
            // link has an end day.
            string link = "INSERT INTO Gruppe_Kontext (gruppeId, kontextTypId, kontextId, gueltigVon, gueltigBis, erstelltUserID, erstelltAm) VALUES (@G, @T, @K, @V, @B, 1, @A)";
            _db.Insert(link, ("@G", SqlDbType.BigInt, gruppe), ("@T", SqlDbType.Int, KontextTyp.Mitarbeiter.id), ("@K", SqlDbType.BigInt, (long)userId),
                ("@V", SqlDbType.DateTimeOffset, new DateTimeOffset(new DateTime(2024, 1, 1))), ("@B", SqlDbType.DateTimeOffset, null), ("@A", SqlDbType.DateTimeOffset, DateTimeOffset.Now));
            _db.Insert(link, ("@G", SqlDbType.BigInt, gruppe), ("@T", SqlDbType.Int, KontextTyp.Zeitprofil.id), ("@K", SqlDbType.BigInt, profil),
                ("@V", SqlDbType.DateTimeOffset, new DateTimeOffset(new DateTime(2024, 1, 1))), ("@B", SqlDbType.DateTimeOffset, new DateTimeOffset(new DateTime(2024, 6, 30))),
                ("@A", SqlDbType.DateTimeOffset, DateTimeOffset.Now));
            var ma = new Mitarbeiter { ID = userId, KtxId = userId };

            // A Monday inside both links gives 480 minutes and one shift that carries the
            // profile's VorrangFeiertage.
            WorktimeInfo montag = ArbeitszeitUtil.GetWorktime(new DateTime(2024, 3, 4), ma, true, _db.Cs);
            Assert.Equal(480m, montag.Worktime);
            Assert.True(Assert.Single(montag.Schichten).VorrangFeiertage);

            // A later Monday before the profile link's end still counts. A Tuesday (no working
            // time), a Monday after that end, a Monday before both starts, and false as the third
            // argument all give null.
            Assert.Equal(480m, ArbeitszeitUtil.GetWorktime(new DateTime(2024, 6, 24), ma, true, _db.Cs).Worktime);
            Assert.Null(ArbeitszeitUtil.GetWorktime(new DateTime(2024, 3, 5), ma, true, _db.Cs).Worktime);
            Assert.Null(ArbeitszeitUtil.GetWorktime(new DateTime(2024, 7, 1), ma, true, _db.Cs).Worktime);
            Assert.Null(ArbeitszeitUtil.GetWorktime(new DateTime(2023, 12, 25), ma, true, _db.Cs).Worktime);
            Assert.Null(ArbeitszeitUtil.GetWorktime(new DateTime(2024, 3, 4), ma, false, _db.Cs).Worktime);
        }
    }
}
