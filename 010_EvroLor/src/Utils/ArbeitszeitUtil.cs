using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using EvroLor.UserManagement;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Data;

namespace EvroLor.Utils
{
    /// <summary>
    /// Working time of an employee on a day: the working-time rules per week day (UserWorkDay rows
    /// with contextTyp 0; the historical ones have HistArbeitszeitDef = 1 and are valid from their
    /// gueltigVon until the next one of the same week day), the shifts of the employee's groups
    /// (Gruppe_Kontext rows for employees and time profiles), and the holiday factor of a day.
    /// Every database lookup opens its own connection from the connection string it is given.
    /// It lives in the EvroLor assembly because it works with Mitarbeiter, WorktimeInfo and
    /// ArbeitszeitDefinition.
    /// </summary>
    public static class ArbeitszeitUtil
    {
        private const string SETTING_HISTORISCHE_ARBEITSZEIT = "UM_ERW_ZEITDEF_AKTIV";
        private const string SETTING_MAX_ARBEITSZEIT = "SUITE_MAX_ARBEITS_ZEIS_AKTIV";

        private const string SQL_SELECT_ARBEITSZEITDEFINITIONEN_TAG =
            "SELECT id, weekDayID, workTime, gueltigVon, prozentual, abzugProzent FROM UserWorkDay " +
            "WHERE userID = @USERID AND weekDayID = @WEEKDAYID AND geloescht = 0 AND aktiv = 1 AND contextTyp = 0 " +
            "AND HistArbeitszeitDef = @HIST ORDER BY gueltigVon DESC";

        private const string SQL_SELECT_HIST_ARBEITSZEITDEFINITIONEN =
            "SELECT id, weekDayID, workTime, gueltigVon, prozentual, abzugProzent FROM UserWorkDay " +
            "WHERE userID = @USERID AND geloescht = 0 AND aktiv = 1 AND contextTyp = 0 AND HistArbeitszeitDef = 1 " +
            "ORDER BY weekDayID ASC, gueltigVon ASC";

        private const string SQL_COUNT_HIST_ARBEITSZEITDEFINITIONEN =
            "SELECT COUNT(*) FROM UserWorkDay " +
            "WHERE userID = @USERID AND geloescht = 0 AND aktiv = 1 AND contextTyp = 0 AND HistArbeitszeitDef = 1";

        private const string SQL_INSERT_HIST_ARBEITSZEITDEFINITION =
            "INSERT INTO UserWorkDay (userID, weekDayID, workTime, abzugProzent, prozentual, gueltigVon, contextTyp, " +
            "HistArbeitszeitDef, geloescht, aktiv, erstelltUserID, erstelltAm) " +
            "VALUES (@USERID, @WEEKDAYID, @WORKTIME, @ABZUG_PROZENT, @PROZENTUAL, @GUELTIG_VON, 0, 1, 0, 1, @ERSTELLT_USER_ID, @ERSTELLT_AM)";

        private const string SQL_SELECT_USER =
            "SELECT userID, surname, firstname, email, loginName, genderValue, personalNumber, entryDate, retirementDate, " +
            "visible, appVisible FROM [User] WHERE userID = @USERID";

        private const string SQL_SELECT_USER_SETTINGS =
            "SELECT setting, value FROM UserSetting WHERE userID = @USERID AND (setting = @SETTING_HIST OR setting = @SETTING_MAX)";

        /// <summary>
        /// The groups an employee belongs to: links that are not deleted, of groups that are active
        /// and not deleted.
        /// </summary>
        private const string SQL_SELECT_GRUPPEN_DES_KONTEXTS =
            "SELECT Gruppe_Kontext.gruppeId, Gruppe_Kontext.gueltigVon, Gruppe_Kontext.gueltigBis " +
            "FROM Gruppe_Kontext INNER JOIN Gruppe ON Gruppe.id = Gruppe_Kontext.gruppeId " +
            "WHERE Gruppe.aktiv = 1 AND Gruppe.geloescht = 0 AND Gruppe_Kontext.geloescht = 0 " +
            "AND Gruppe_Kontext.kontextTypId = @KTXTYP_ID AND Gruppe_Kontext.kontextId = @KTX_ID";

        private const string SQL_SELECT_ZUGEORDNETE_KONTEXTE =
            "SELECT id, kontextId, gueltigVon, gueltigBis, aktiv, vFarbe, hFarbe FROM Gruppe_Kontext " +
            "WHERE gruppeId = @GRUPPE_ID AND kontextTypId = @KTXTYP_ID AND geloescht = 0 ORDER BY gueltigVon ASC, id ASC";

        private const string SQL_SELECT_ZEITPROFIL =
            "SELECT * FROM Zeitprofil WHERE id = @ID AND geloescht = 0";

        /// <summary>
        /// The working-time rules of the user for the week day, newest gueltigVon first (a rule
        /// without gueltigVon comes last). historisch chooses the historical rules
        /// (HistArbeitszeitDef = 1) or the plain week schedule (HistArbeitszeitDef = 0, one row per
        /// week day). WorkTime is in hours (the workTime column holds minutes).
        /// </summary>
        public static List<ArbeitszeitDefinition> ErmittleArbeitszeitDefinitionFuerTagUndMitarbeiter(ulong userId, WorkWeekDay workWeekDay, string connectionString, bool historisch)
        {
            List<ArbeitszeitDefinition> results = new List<ArbeitszeitDefinition>();

            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(SQL_SELECT_ARBEITSZEITDEFINITIONEN_TAG, connection))
            {
                command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = (long)userId;
                command.Parameters.Add("@WEEKDAYID", SqlDbType.Int).Value = (int)workWeekDay;
                command.Parameters.Add("@HIST", SqlDbType.Bit).Value = historisch;

                connection.Open();

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        ArbeitszeitDefinition definition = LeseArbeitszeitDefinition(reader, userId);
                        definition.HistArbeitszeitDef = historisch;
                        results.Add(definition);
                    }
                }
            }

            // Sorted here as well, so that the order does not depend on where the database puts
            // NULL: a rule without gueltigVon matches any day and is taken last.
            return results.OrderByDescending(d => d.ValidFrom).ToList();
        }

        /// <summary>
        /// The historical working-time rule in force on the day for the day's week day: the one
        /// with the latest ValidFrom on or before the day (a rule without ValidFrom matches any
        /// day). With none, an empty rule (0 hours) is returned, so the day has no working time.
        /// </summary>
        public static ArbeitszeitDefinition ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(ulong userId, DateTime tag, string connectionString)
        {
            WorkWeekDay wochentag = ArbeitszeitDefinition.TransformToWorkWeekDay(tag.DayOfWeek);
            List<ArbeitszeitDefinition> definitionen = ErmittleArbeitszeitDefinitionFuerTagUndMitarbeiter(userId, wochentag, connectionString, true);

            ArbeitszeitDefinition result = GueltigAmTag(definitionen, tag);
            if (result == null)
            {
                result = new ArbeitszeitDefinition();
                result.userID = userId;
                result.WeekDay = wochentag;
            }

            return result;
        }

        /// <summary>
        /// The historical working-time rules of the user that are in force from the date on: per
        /// week day the rule valid on the date (if any) and every later one, ordered by week day
        /// and ValidFrom.
        /// </summary>
        public static List<ArbeitszeitDefinition> ErmittleArbeitszeitDefinitionenFuerMitarbeiterAbDatum(ulong userId, DateTime datum, string connectionString)
        {
            List<ArbeitszeitDefinition> results = new List<ArbeitszeitDefinition>();

            foreach (var wochentag in LeseHistorischeDefinitionen(userId, connectionString).GroupBy(d => d.WeekDay))
            {
                List<ArbeitszeitDefinition> definitionen = wochentag.OrderByDescending(d => d.ValidFrom).ToList();

                ArbeitszeitDefinition gueltigAmDatum = GueltigAmTag(definitionen, datum);
                if (gueltigAmDatum != null)
                {
                    results.Add(gueltigAmDatum);
                }

                results.AddRange(definitionen.Where(d => d.ValidFrom.HasValue && d.ValidFrom.Value > datum).OrderBy(d => d.ValidFrom));
            }

            return results.OrderBy(d => d.WeekDay).ThenBy(d => d.ValidFrom).ToList();
        }

        /// <summary>
        /// The user's week days with the historical rule in force today: one WorkDay per week day
        /// that has one, with its minutes and its leave charge (AbzugProzent).
        /// </summary>
        public static WorkDayList ErmittleWorkDayKistMitAktuellenGueltigkeit(ulong userId, string connectionString)
        {
            WorkDayList results = new WorkDayList();
            DateTime heute = DateTime.Now;

            foreach (var wochentag in LeseHistorischeDefinitionen(userId, connectionString).GroupBy(d => d.WeekDay).OrderBy(g => g.Key))
            {
                ArbeitszeitDefinition definition = GueltigAmTag(wochentag.OrderByDescending(d => d.ValidFrom).ToList(), heute);
                if (definition != null)
                {
                    WorkDay workDay = new WorkDay(definition.WeekDay, (int)Math.Round(definition.Minuten()));
                    workDay.AbzugProzent = definition.AbzugProzent;
                    workDay.UserId = userId;
                    results.Add(workDay);
                }
            }

            return results;
        }

        /// <summary>
        /// True when the user already has historical working-time rules (active rows with
        /// HistArbeitszeitDef = 1), so the week schedule must not be copied again.
        /// </summary>
        public static bool HistArbeitszeitBereitsAktiviert(ulong userId, string connectionString)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(SQL_COUNT_HIST_ARBEITSZEITDEFINITIONEN, connection))
            {
                command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = (long)userId;

                connection.Open();

                return Convert.ToInt32(command.ExecuteScalar()) > 0;
            }
        }

        /// <summary>
        /// Stores the rule as a historical working-time rule of its user (a UserWorkDay row with
        /// HistArbeitszeitDef = 1, valid from ValidFrom; without ValidFrom it is valid on any day).
        /// WorkTime is in hours and is stored as minutes.
        /// </summary>
        public static void PartWorkDaysErstellen(ArbeitszeitDefinition definition, string connectionString, ulong erstelltUserId)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(SQL_INSERT_HIST_ARBEITSZEITDEFINITION, connection))
            {
                command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = (long)definition.userID;
                command.Parameters.Add("@WEEKDAYID", SqlDbType.Int).Value = (int)definition.WeekDay;
                command.Parameters.Add("@WORKTIME", SqlDbType.Int).Value = (int)Math.Round(definition.Minuten());
                command.Parameters.Add("@ABZUG_PROZENT", SqlDbType.Float).Value = (double)definition.AbzugProzent;
                command.Parameters.Add("@PROZENTUAL", SqlDbType.Float).Value = definition.Prozentual;
                command.Parameters.Add("@GUELTIG_VON", SqlDbType.DateTimeOffset).Value =
                    definition.ValidFrom.HasValue ? (object)new DateTimeOffset(definition.ValidFrom.Value) : DBNull.Value;
                command.Parameters.Add("@ERSTELLT_USER_ID", SqlDbType.BigInt).Value = (long)erstelltUserId;
                command.Parameters.Add("@ERSTELLT_AM", SqlDbType.DateTimeOffset).Value = DateTimeOffset.Now;

                connection.Open();

                command.ExecuteNonQuery();
            }

            definition.HistArbeitszeitDef = true;
        }

        /// <summary>
        /// The employee from the user row, with the user settings for historical and maximum
        /// working times; null when no user has the ID. A missing entry date counts as 1900-01-01
        /// and a missing retirement date as 2200-01-01, as the absence management reads them.
        /// </summary>
        public static Mitarbeiter GetMitarbeiter(ulong userId, string connectionString)
        {
            Mitarbeiter result = null;

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();

                using (SqlCommand command = new SqlCommand(SQL_SELECT_USER, connection))
                {
                    command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = (long)userId;

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            result = new Mitarbeiter();
                            result.ID = userId;
                            result.KtxId = userId;
                            result.SurName = ZuString(reader["surname"]);
                            result.FirstName = ZuString(reader["firstname"]);
                            result.Email = ZuString(reader["email"]);
                            result.LoginName = ZuString(reader["loginName"]);
                            result.PersonnelNumber = ZuString(reader["personalNumber"]);

                            string gender = ZuString(reader["genderValue"]);
                            if (gender == "male")
                                result.Gender = Evrolor.Zeiterfassung.Gender.Male;
                            else if (gender == "female")
                                result.Gender = Evrolor.Zeiterfassung.Gender.Female;

                            result.EntryDate = ZuDatum(reader["entryDate"]) ?? new DateTime(1900, 1, 1);
                            result.RetirementDate = ZuDatum(reader["retirementDate"]) ?? new DateTime(2200, 1, 1);
                            // The same mapping as the conversion from the absence module's user.
                            result.IsDeleted = !ZuBool(reader["visible"], true);
                            result.IsHidden = !ZuBool(reader["appVisible"], true);
                        }
                    }
                }

                if (result != null)
                {
                    using (SqlCommand command = new SqlCommand(SQL_SELECT_USER_SETTINGS, connection))
                    {
                        command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = (long)userId;
                        command.Parameters.Add("@SETTING_HIST", SqlDbType.NVarChar, 100).Value = SETTING_HISTORISCHE_ARBEITSZEIT;
                        command.Parameters.Add("@SETTING_MAX", SqlDbType.NVarChar, 100).Value = SETTING_MAX_ARBEITSZEIT;

                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                // Only the value "1" switches a setting on, as in the absence management.
                                bool an = ZuString(reader["value"]) == "1";
                                string setting = ZuString(reader["setting"]);
                                if (setting == SETTING_HISTORISCHE_ARBEITSZEIT)
                                    result.IstHistorischeArbeitszeitAktiv = an;
                                else if (setting == SETTING_MAX_ARBEITSZEIT)
                                    result.IstMaxArbeitsZeitAktiv = an;
                            }
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// The contexts of the given type assigned to the group (Gruppe_Kontext rows that are not
        /// deleted), inactive links included with Aktiv false. A time profile comes as a Schicht
        /// (profile data, link id, group, validity and colours), an employee as a
        /// GruppenMitarbeiter. GueltigVon is moved to the start of its day and GueltigBis to the end
        /// of its day (null stays open), so that a day check with &lt;= and &gt;= takes both days
        /// in. Links to a deleted or missing profile or user are left out.
        /// </summary>
        public static ObservableCollection<IGruppenKontext> ErmittleZugeordneteKontexte(ulong gruppenId, KontextTyp ktxTyp, string connectionString)
        {
            ObservableCollection<IGruppenKontext> results = new ObservableCollection<IGruppenKontext>();

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();

                DataTable links = new DataTable();
                using (SqlCommand command = new SqlCommand(SQL_SELECT_ZUGEORDNETE_KONTEXTE, connection))
                using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                {
                    command.Parameters.Add("@GRUPPE_ID", SqlDbType.BigInt).Value = (long)gruppenId;
                    command.Parameters.Add("@KTXTYP_ID", SqlDbType.Int).Value = ktxTyp.id;
                    adapter.Fill(links);
                }

                foreach (DataRow link in links.Rows)
                {
                    ulong kontextId = Convert.ToUInt64(link["kontextId"]);
                    IGruppenKontext gruppenKtx = null;

                    if (ktxTyp.IsZeitprofil())
                    {
                        Zeitprofil zeitprofil = LeseZeitprofil(kontextId, connection);
                        if (zeitprofil != null)
                            gruppenKtx = new Schicht(zeitprofil);
                    }
                    else if (ktxTyp.IsMitarbeiter())
                    {
                        Mitarbeiter mitarbeiter = GetMitarbeiter(kontextId, connectionString);
                        if (mitarbeiter != null)
                            gruppenKtx = new GruppenMitarbeiter(mitarbeiter);
                    }

                    if (gruppenKtx == null)
                        continue;

                    gruppenKtx.Id = Convert.ToUInt64(link["id"]);
                    gruppenKtx.GruppeId = gruppenId;
                    gruppenKtx.GueltigVon = DateTimeUtil.TruncateToMilliseconds(DateTimeUtil.GetStartOfDateWithOffset(ZuDateTimeOffset(link["gueltigVon"]).Value));
                    DateTimeOffset? gueltigBis = ZuDateTimeOffset(link["gueltigBis"]);
                    if (gueltigBis.HasValue)
                        gruppenKtx.GueltigBis = DateTimeUtil.TruncateToMilliseconds(DateTimeUtil.GetEndOfDateWithOffset(gueltigBis.Value));
                    gruppenKtx.Aktiv = ZuBool(link["aktiv"], false);
                    if (link["vFarbe"] != DBNull.Value)
                        gruppenKtx.vFarbe = Convert.ToInt32(link["vFarbe"]);
                    if (link["hFarbe"] != DBNull.Value)
                        gruppenKtx.hFarbe = Convert.ToInt32(link["hFarbe"]);

                    results.Add(gruppenKtx);
                }
            }

            return results;
        }

        /// <summary>
        /// The working time of the employee on the day from the shifts of his groups, in minutes.
        /// Without the shift module, and on days no shift applies to, Worktime is null (the callers
        /// then use the historical rule or the week schedule). A shift applies when the employee's
        /// group link is valid on the day and the shift (a time profile linked to that group) is
        /// active, valid on the day and not in its shift offset (IstTagImSchichtVersatz). The
        /// working time is the sum over these shifts of the profile's time on the day's week day
        /// less its pause; Schichten holds the shifts.
        /// </summary>
        public static WorktimeInfo GetWorktime(DateTime tagesdatum, Mitarbeiter mitarbeiter, bool schichtenModulAktiv, string connectionString)
        {
            WorktimeInfo result = new WorktimeInfo();

            if (!schichtenModulAktiv || mitarbeiter == null)
                return result;

            DataTable gruppen = new DataTable();
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(SQL_SELECT_GRUPPEN_DES_KONTEXTS, connection))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                command.Parameters.Add("@KTXTYP_ID", SqlDbType.Int).Value = KontextTyp.Mitarbeiter.id;
                command.Parameters.Add("@KTX_ID", SqlDbType.BigInt).Value = (long)mitarbeiter.KtxId;
                adapter.Fill(gruppen);
            }

            foreach (DataRow gruppe in gruppen.Rows)
            {
                DateTimeOffset gueltigVon = DateTimeUtil.GetStartOfDateWithOffset(ZuDateTimeOffset(gruppe["gueltigVon"]).Value);
                DateTimeOffset? gueltigBis = ZuDateTimeOffset(gruppe["gueltigBis"]);
                if (gueltigBis.HasValue)
                    gueltigBis = DateTimeUtil.GetEndOfDateWithOffset(gueltigBis.Value);

                if (!IstGueltigAm(gueltigVon, gueltigBis, tagesdatum))
                    continue;

                ulong gruppenId = Convert.ToUInt64(gruppe["gruppeId"]);
                foreach (Schicht schicht in ErmittleZugeordneteKontexte(gruppenId, KontextTyp.Zeitprofil, connectionString))
                {
                    // The day in the shift's own offset, as the shift days of the groups are checked.
                    DateTimeOffset tag = new DateTimeOffset(tagesdatum.Year, tagesdatum.Month, tagesdatum.Day, tagesdatum.Hour, tagesdatum.Minute, tagesdatum.Second, tagesdatum.Millisecond, schicht.GueltigVon.Offset);

                    if (schicht.Aktiv && IstGueltigAm(schicht.GueltigVon, schicht.GueltigBis, tagesdatum) && !IstTagImSchichtVersatz(schicht, tag))
                    {
                        result.Schichten.Add(schicht);
                    }
                }
            }

            if (result.Schichten.Count > 0)
            {
                result.Worktime = result.Schichten.Sum(s => ArbeitsminutenAmTag(s, tagesdatum.DayOfWeek));
            }

            return result;
        }

        /// <summary>
        /// True when the day lies in the shift's offset, that is on a week day the shift's time
        /// profile has no working time for (no complete from/to pair). Such a day belongs to the
        /// other shifts of the group, so the shift does not count on it.
        /// </summary>
        public static bool IstTagImSchichtVersatz(Schicht schicht, DateTimeOffset t)
        {
            UhrzeitPaar paar = ArbeitszeitAmWochentag(schicht, t.DayOfWeek);
            return paar == null || !paar.Von.HasValue || !paar.Bis.HasValue;
        }

        /// <summary>
        /// The target time of the day after holidays and calendar entries. The holiday factor is
        /// the smallest VacationSubtractionValue of the holidays falling on the day (1 without one:
        /// 0 a full holiday, 0.5 a half one); with vorrangFeiertage false (a shift that does not
        /// give holidays priority) holidays are left out. Each half of the day counts half the
        /// working time times that factor: a presence entry covering it (ALL_DAY, or MORNING for
        /// the first and AFTERNOON for the second half) counts it as worked (factor 0 then counts
        /// as 1), an absence entry covering it makes it 0. With predefinedAbsence absences count
        /// like presences, so that the result is the time an absence is credited with.
        /// Example: 480 minutes on a half holiday without entries give 240 minutes. The result is
        /// cut to whole seconds.
        /// </summary>
        public static TimeSpan MultiplikationsfaktorFeiertage(bool vorrangFeiertage, IEnumerable<CalendarDate> feiertage, decimal arbeitszeitMinuten, DateTime tag, IEnumerable<CalendarEntry> anwesenheitsEintraege, IEnumerable<CalendarEntry> abwesenheitsEintraege, bool predefinedAbsence = false)
        {
            DateTime referenzTagAnfang = tag.Date;

            decimal faktor = 1;
            if (vorrangFeiertage && feiertage != null)
            {
                faktor = feiertage
                    .Where(f => f.GetHolidayValue(referenzTagAnfang.Year) == referenzTagAnfang)
                    .Select(f => f.VacationSubtractionValue)
                    .DefaultIfEmpty(1)
                    .Min();
            }

            List<CalendarEntry> anwesenheiten = (anwesenheitsEintraege ?? Enumerable.Empty<CalendarEntry>()).ToList();
            List<CalendarEntry> abwesenheiten = (abwesenheitsEintraege ?? Enumerable.Empty<CalendarEntry>()).ToList();
            if (predefinedAbsence)
            {
                anwesenheiten.AddRange(abwesenheiten);
                abwesenheiten.Clear();
            }

            decimal vormittag = TagesanteilFaktor(faktor, anwesenheiten, abwesenheiten, "MORNING");
            decimal nachmittag = TagesanteilFaktor(faktor, anwesenheiten, abwesenheiten, "AFTERNOON");

            decimal minuten = arbeitszeitMinuten * (vormittag + nachmittag);

            return new TimeSpan(0, 0, (int)Math.Floor(minuten * 60));
        }

        /// <summary>
        /// The share of one half of the day: half the holiday factor, the whole half (factor 0
        /// counting as 1) when a presence covers it, 0 when an absence covers it.
        /// </summary>
        private static decimal TagesanteilFaktor(decimal faktor, List<CalendarEntry> anwesenheiten, List<CalendarEntry> abwesenheiten, string tageshaelfte)
        {
            if (anwesenheiten.Any(e => DecktTageshaelfte(e, tageshaelfte)))
                return 0.5m * (faktor == 0 ? 1 : faktor);

            if (abwesenheiten.Any(e => DecktTageshaelfte(e, tageshaelfte)))
                return 0;

            return faktor / 2;
        }

        private static bool DecktTageshaelfte(CalendarEntry eintrag, string tageshaelfte)
        {
            string id = eintrag.EntryDayTime != null ? eintrag.EntryDayTime.ID : null;
            return id == "ALL_DAY" || id == tageshaelfte;
        }

        /// <summary>
        /// The rule in force on the day from rules of one week day ordered newest first: the first
        /// one with ValidFrom on or before the day, or without ValidFrom; null when none is.
        /// </summary>
        private static ArbeitszeitDefinition GueltigAmTag(List<ArbeitszeitDefinition> neuesteZuerst, DateTime tag)
        {
            foreach (ArbeitszeitDefinition definition in neuesteZuerst)
            {
                if (!definition.ValidFrom.HasValue || tag >= definition.ValidFrom.Value)
                    return definition;
            }

            return null;
        }

        private static List<ArbeitszeitDefinition> LeseHistorischeDefinitionen(ulong userId, string connectionString)
        {
            List<ArbeitszeitDefinition> results = new List<ArbeitszeitDefinition>();

            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(SQL_SELECT_HIST_ARBEITSZEITDEFINITIONEN, connection))
            {
                command.Parameters.Add("@USERID", SqlDbType.BigInt).Value = (long)userId;

                connection.Open();

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        ArbeitszeitDefinition definition = LeseArbeitszeitDefinition(reader, userId);
                        definition.HistArbeitszeitDef = true;
                        results.Add(definition);
                    }
                }
            }

            return results;
        }

        private static ArbeitszeitDefinition LeseArbeitszeitDefinition(IDataRecord reader, ulong userId)
        {
            ArbeitszeitDefinition definition = new ArbeitszeitDefinition();
            definition.Id = Convert.ToUInt64(reader["id"]);
            definition.userID = userId;
            definition.WeekDay = (WorkWeekDay)Convert.ToInt32(reader["weekDayID"]);
            definition.WorkTime = Convert.ToInt32(reader["workTime"]) / 60.0;
            DateTimeOffset? gueltigVon = ZuDateTimeOffset(reader["gueltigVon"]);
            if (gueltigVon.HasValue)
            {
                // Only the clock time of the stored value is kept, without its offset.
                definition.ValidFrom = gueltigVon.Value.DateTime;
            }
            if (reader["prozentual"] != DBNull.Value)
                definition.Prozentual = Convert.ToDouble(reader["prozentual"]);
            if (reader["abzugProzent"] != DBNull.Value)
                definition.AbzugProzent = Convert.ToInt32(reader["abzugProzent"]);
            return definition;
        }

        /// <summary>
        /// The time profile with the id, or null when there is none or it is deleted. A day's or
        /// the pause's times are set only when both the start and the end are.
        /// </summary>
        private static Zeitprofil LeseZeitprofil(ulong zeitprofilId, SqlConnection connection)
        {
            using (SqlCommand command = new SqlCommand(SQL_SELECT_ZEITPROFIL, connection))
            {
                command.Parameters.Add("@ID", SqlDbType.BigInt).Value = (long)zeitprofilId;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    if (!reader.Read())
                        return null;

                    Zeitprofil zp = new Zeitprofil();
                    zp.ZeitprofilId = zeitprofilId;
                    zp.KtxId = zeitprofilId;
                    zp.Bezeichnung = ZuString(reader["bezeichnung"]);
                    zp.Kurzbezeichnung = ZuString(reader["kurzbezeichnung"]);
                    zp.Kommentar = ZuString(reader["kommentar"]);
                    zp.Aktiv = ZuBool(reader["aktiv"], true);
                    zp.Arbeitszeit = ZuBool(reader["arbeitszeit"], false);
                    zp.VorrangFeiertage = ZuBool(reader["vorrangFeiertage"], false);
                    zp.VorrangSonntag = ZuBool(reader["vorrangSonntag"], false);
                    zp.AZMontag = LeseUhrzeitPaar(reader, "vonArbeitZeitMo", "bisArbeitZeitMo");
                    zp.AZDienstag = LeseUhrzeitPaar(reader, "vonArbeitZeitDi", "bisArbeitZeitDi");
                    zp.AZMittwoch = LeseUhrzeitPaar(reader, "vonArbeitZeitMi", "bisArbeitZeitMi");
                    zp.AZDonnerstag = LeseUhrzeitPaar(reader, "vonArbeitZeitDo", "bisArbeitZeitDo");
                    zp.AZFreitag = LeseUhrzeitPaar(reader, "vonArbeitZeitFr", "bisArbeitZeitFr");
                    zp.AZSamstag = LeseUhrzeitPaar(reader, "vonArbeitZeitSa", "bisArbeitZeitSa");
                    zp.AZSonntag = LeseUhrzeitPaar(reader, "vonArbeitZeitSo", "bisArbeitZeitSo");
                    zp.Pause = LeseUhrzeitPaar(reader, "vonPauseZeit", "bisPauseZeit");
                    if (reader["dauer"] != DBNull.Value)
                        zp.Dauer = Convert.ToInt32(reader["dauer"]);
                    return zp;
                }
            }
        }

        private static UhrzeitPaar LeseUhrzeitPaar(IDataRecord reader, string von, string bis)
        {
            DateTime? uzVon = ZuDatum(reader[von]);
            DateTime? uzBis = ZuDatum(reader[bis]);
            if (uzVon.HasValue && uzBis.HasValue)
                return new UhrzeitPaar(uzVon, uzBis);
            return new UhrzeitPaar(null, null);
        }

        private static UhrzeitPaar ArbeitszeitAmWochentag(Zeitprofil zeitprofil, DayOfWeek wochentag)
        {
            switch (wochentag)
            {
                case DayOfWeek.Monday: return zeitprofil.AZMontag;
                case DayOfWeek.Tuesday: return zeitprofil.AZDienstag;
                case DayOfWeek.Wednesday: return zeitprofil.AZMittwoch;
                case DayOfWeek.Thursday: return zeitprofil.AZDonnerstag;
                case DayOfWeek.Friday: return zeitprofil.AZFreitag;
                case DayOfWeek.Saturday: return zeitprofil.AZSamstag;
                default: return zeitprofil.AZSonntag;
            }
        }

        /// <summary>
        /// Minutes of the profile on the week day: from its start to its end (an end at or before
        /// the start lies on the next day, e.g. 22:00 to 06:00 gives 480) less the pause, not
        /// below 0.
        /// </summary>
        private static decimal ArbeitsminutenAmTag(Zeitprofil zeitprofil, DayOfWeek wochentag)
        {
            decimal minuten = Dauer(ArbeitszeitAmWochentag(zeitprofil, wochentag)) - Dauer(zeitprofil.Pause);
            return minuten > 0 ? minuten : 0;
        }

        private static decimal Dauer(UhrzeitPaar paar)
        {
            if (paar == null || !paar.Von.HasValue || !paar.Bis.HasValue)
                return 0;

            TimeSpan dauer = paar.Bis.Value.TimeOfDay - paar.Von.Value.TimeOfDay;
            if (dauer <= TimeSpan.Zero)
                dauer += TimeSpan.FromDays(1);
            return (decimal)dauer.TotalMinutes;
        }

        /// <summary>
        /// Both bounds included; a null end is open. The day is compared in the offset of the
        /// start, from its clock time.
        /// </summary>
        private static bool IstGueltigAm(DateTimeOffset gueltigVon, DateTimeOffset? gueltigBis, DateTime tagesdatum)
        {
            DateTimeOffset tag = new DateTimeOffset(tagesdatum.Year, tagesdatum.Month, tagesdatum.Day, tagesdatum.Hour, tagesdatum.Minute, tagesdatum.Second, tagesdatum.Millisecond, gueltigVon.Offset);
            return gueltigVon <= tag && (gueltigBis == null || gueltigBis.Value >= tag);
        }

        private static string ZuString(object value)
        {
            return value == null || value == DBNull.Value ? null : Convert.ToString(value);
        }

        private static bool ZuBool(object value, bool standard)
        {
            return value == null || value == DBNull.Value ? standard : Convert.ToBoolean(value);
        }

        private static DateTime? ZuDatum(object value)
        {
            if (value == null || value == DBNull.Value)
                return null;
            if (value is DateTimeOffset)
                return ((DateTimeOffset)value).DateTime;
            return Convert.ToDateTime(value);
        }

        private static DateTimeOffset? ZuDateTimeOffset(object value)
        {
            if (value == null || value == DBNull.Value)
                return null;
            if (value is DateTimeOffset)
                return (DateTimeOffset)value;
            if (value is string)
                return DateTimeOffset.Parse((string)value);
            return new DateTimeOffset(Convert.ToDateTime(value));
        }
    }
}
