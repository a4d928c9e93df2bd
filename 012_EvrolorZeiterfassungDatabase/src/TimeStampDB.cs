/*
 * Reads and writes employee time stamps and their action history in the SQL Server tables
 * TimeTable, TimeTableType, TimeTableProject and TimeTableActions. Each method opens its own
 * SqlConnection from SingletoneDBConnection.Instance.connectionString and runs one command with
 * the inherited MyCommandTimeout. Rows are mapped into TimeTableEntry, ZeiterfassungZeitstempel or
 * TimeTableAction objects. A SqlException is logged through AppLogManager and not rethrown; the
 * method then returns null, an empty list or the rows collected so far. The four entry readers
 * share one joined column list with type_ and project_ prefixes, and every entry's type then
 * passes through LocalizeTypeName. InsertTimeTableAction calls
 * RefreshTimeTableErrorSettingsTabelle, which reloads the stamp through GetTimeStampByID_Ver2 and
 * may move the user's error-settings end date back.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Zeiterfassung.DataAccess;

namespace Evrolor.Zeiterfassung.Database
{
    /// <summary>
    /// Datenbankfunktionen, die sich auf Zeitstempel von Mitarbeitern beziehen.
    /// </summary>
    public class TimeStampDB : BaseDB
    {
        /// <summary>
        /// Anfrage für einen Zeitstempel anhand der ID
        /// </summary>
        /// <param name="timeStampId">ID des angefragten Zeitstempels</param>
        /// <returns>Gefundener Zeitstempel der ID oder Null</returns>
        public static Data.TimeTableEntry GetTimeStampByID(long timeStampId)
        {
            // Stays null when no row matches. Stamps flagged isDeleted also count as no match, so
            // callers must expect null.
            TimeTableEntry nextStamp = null;

            // The long ID is formatted straight into the SQL text, so 4711 becomes "timestampID =
            // 4711". Both joins are INNER, so a stamp whose type or project row is missing is not
            // found at all. The type_ and project_ aliases keep the same-named columns of the two
            // lookup tables apart in the reader.
            string sql = @"SELECT " +
                " [TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit], " +
                " ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor, " +
                " ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor" +
                " FROM [TimeTable] " +
                " INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] " +
                String.Format(" INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID] WHERE ([TimeTable].[isDeleted] = 0) and timestampID = {0}", timeStampId);
            // The using block closes the connection on every exit path, including an exception
            // that leaves the method.
            using (SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // Open is outside the try, so a SqlException raised while connecting is not caught
                // here and reaches the caller.
                connection.Open();
                SqlCommand cmd = new SqlCommand(sql, connection);
                // MyCommandTimeout is inherited and is the timeout in seconds shared by every
                // query of this class.
                cmd.CommandTimeout = MyCommandTimeout;

                try
                {
                    // The reader is read to its end inside the using block of the connection.
                    SqlDataReader dr = cmd.ExecuteReader();
                    // maximal ein Datensatz!!
                    while (dr.Read())
                    {
                        // Direct casts such as (int), (long) and (bool) need non-null column
                        // values. A DBNull there throws InvalidCastException, which the
                        // SqlException catch does not handle. The colors and some project flags
                        // use as int? or as bool?, which gives null for DBNull. Comment uses
                        // ToString, which turns DBNull into an empty string. The overtime flag
                        // goes through ToBoolOrNull.
                        nextStamp = new Data.TimeTableEntry
                        {
                            ID = (long) dr["timestampID"],
                            UserID = (long) dr["userID"],
                            Type = new Data.TimeTableType
                            {
                                ID = (int) dr["type_timeTableTypeID"],
                                Name = (string) dr["type_timeTableType"],
                                IsAbsence = (bool) dr["type_isAbsence"],
                                IsOutOfOffice = (bool) dr["type_isOutOfOffice"],
                                IsEnabled = (bool) dr["type_isEnabled"],
                                IsVisible = (bool) dr["type_isVisible"],
                                IsCustom = (bool) dr["type_isCustom"],
                                BackColor = dr["type_backColor"] as int?,
                                ForeColor = dr["type_foreColor"] as int?,
                            },
                            Project = new Data.TimeTableProject
                            {
                                ID = (int)dr["project_timeTableProjectID"],
                                Name = (string)dr["project_timeTableProject"],
                                IsAbsence = dr["project_isAbsence"] as bool?,
                                IsOutOfOffice = dr["project_isOutOfOffice"] as bool?,
                                IsEnabled = (bool)dr["project_isEnabled"],
                                IsVisible = (bool)dr["project_isVisible"],
                                IsCustom = dr["project_isCustom"] as bool?,
                                BackColor = dr["project_backColor"] as int?,
                                ForeColor = dr["project_foreColor"] as int?,
                            },
                            DBTimeStamp = (DateTimeOffset) dr["timeStamp"],
                            IsStart = (bool) dr["isStart"],
                            IsValid = (bool) dr["isValid"],
                            IsDeleted = (bool) dr["isDeleted"],
                            IsPending = (bool) dr["isPending"],
                            Comment = dr["comment"].ToString(),
                            KundeID = (long) dr["kundeID"],
                            AutoWorktime = (bool)dr["autoWorktime"],
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull()
                        };

                        // Anpassung des TimeTableTypes nach dem IsAbsence aus der DB gelesen wurde
                        LocalizeTypeName(dr, nextStamp.Type, "type_timeTableType_DE");
                    }
                }
                catch (SqlException ex)
                {
                    // The error is logged under LogAppModul.Data and also written to Trace. The
                    // method then returns null, or the entry read before the failure.
                    AppLogManager.Error(ex, LogAppModul.Data);
                    Trace.WriteLine(ex.Message);
                }
            }
            // Null means not found, deleted, or a failed query; callers cannot tell these apart.
            return nextStamp;
        }

        /// <summary>
        /// Anfrage für einen Zeitstempel anhand der ID - begrenzter Umfang für Änderungshistory
        /// </summary>
        /// <param name="timeStampId">ID des angefragten Zeitstempels</param>
        /// <returns>Gefundener Zeitstempel der ID oder Null</returns>
        public static Data.TimeTableEntry GetTimeStampByID_Ver2(long timeStampId)
        {
            // Unlike GetTimeStampByID, this query has no isDeleted filter, so stamps flagged as
            // deleted are returned too. RefreshTimeTableErrorSettingsTabelle reads through this
            // method, so an action on a deleted stamp still resolves its UserID.
            TimeTableEntry nextStamp = null;

            // The column list and joins match GetTimeStampByID and only the WHERE clause differs.
            // Any change to the columns or to the mapping below has to be repeated in all four
            // entry readers.
            string sql = @"SELECT " +
                " [TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit], " +
                " ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor, " +
                " ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor" +
                " FROM [TimeTable] " +
                " INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] " +
                String.Format(" INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID] WHERE timestampID = {0}", timeStampId);
            // A fresh connection per call; nothing is shared between methods except the connection
            // string.
            using (SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // As in GetTimeStampByID, a failure to connect is not caught by the try below.
                connection.Open();
                SqlCommand cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                try
                {
                    SqlDataReader dr = cmd.ExecuteReader();
                    // maximal ein Datensatz!!
                    while (dr.Read())
                    {
                        // The mapping is identical to GetTimeStampByID. Here IsDeleted can also
                        // come back true.
                        nextStamp = new Data.TimeTableEntry
                        {
                            ID = (long)dr["timestampID"],
                            UserID = (long)dr["userID"],
                            Type = new Data.TimeTableType
                            {
                                ID = (int)dr["type_timeTableTypeID"],
                                Name = (string)dr["type_timeTableType"],
                                IsAbsence = (bool)dr["type_isAbsence"],
                                IsOutOfOffice = (bool)dr["type_isOutOfOffice"],
                                IsEnabled = (bool)dr["type_isEnabled"],
                                IsVisible = (bool)dr["type_isVisible"],
                                IsCustom = (bool)dr["type_isCustom"],
                                BackColor = dr["type_backColor"] as int?,
                                ForeColor = dr["type_foreColor"] as int?,
                            },
                            Project = new Data.TimeTableProject
                            {
                                ID = (int)dr["project_timeTableProjectID"],
                                Name = (string)dr["project_timeTableProject"],
                                IsAbsence = dr["project_isAbsence"] as bool?,
                                IsOutOfOffice = dr["project_isOutOfOffice"] as bool?,
                                IsEnabled = (bool)dr["project_isEnabled"],
                                IsVisible = (bool)dr["project_isVisible"],
                                IsCustom = dr["project_isCustom"] as bool?,
                                BackColor = dr["project_backColor"] as int?,
                                ForeColor = dr["project_foreColor"] as int?,
                            },
                            DBTimeStamp = (DateTimeOffset)dr["timeStamp"],
                            IsStart = (bool)dr["isStart"],
                            IsValid = (bool)dr["isValid"],
                            IsDeleted = (bool)dr["isDeleted"],
                            IsPending = (bool)dr["isPending"],
                            Comment = dr["comment"].ToString(),
                            KundeID = (long)dr["kundeID"],
                            AutoWorktime = (bool)dr["autoWorktime"],
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull()
                        };

                        // Anpassung des TimeTableTypes nach dem IsAbsence aus der DB gelesen wurde
                        LocalizeTypeName(dr, nextStamp.Type, "type_timeTableType_DE");
                    }
                }
                catch (SqlException ex)
                {
                    // Logged under LogAppModul.Data and echoed to Trace. The method then falls
                    // through and returns what was read so far.
                    AppLogManager.Error(ex, LogAppModul.Data);
                    Trace.WriteLine(ex.Message);
                }
            }
            return nextStamp;
        }

        /// <summary>
        /// Ermittelt alle Zeitstempel an einem bestimmten Tag
        /// </summary>
        public static IEnumerable<TimeTableEntry> GetTimeStampsInDayRange(User user, DateTimeOffset startDate, DateTimeOffset endDate)
        {
            // Filled in ascending timeStamp order. It stays empty when the user has no stamps in
            // the range.
            List<Data.TimeTableEntry> days = new List<Data.TimeTableEntry>();

            using (SqlConnection connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // The connection is opened before the SQL text is built, so a connection failure
                // surfaces before any query work.
                connection.Open();
                // Filters by user and excludes deleted rows. BETWEEN includes both bounds, and
                // ORDER BY timeStamp returns the oldest stamp first.
                string sql = @"SELECT " +
                      @"
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
" +      "WHERE ([TimeTable].[isDeleted] = 0) AND userID = @userID AND timeStamp BETWEEN @startTime AND @endTime ORDER BY timeStamp";

                // The same command setup and timeout as the single-stamp readers.
                SqlCommand cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                // user.ID is read here, so a null user throws NullReferenceException before the
                // query runs.
                cmd.Parameters.Add(new SqlParameter("@userID", System.Data.SqlDbType.BigInt) { Value = user.ID });
                // Both bounds pass through DateTimeUtil.GetStartOfDateWithOffset and
                // GetEndOfDateWithOffset before binding. This is the only difference from
                // GetTimeStampsInTimeRange.
                cmd.Parameters.Add(new SqlParameter("@startTime", System.Data.SqlDbType.DateTimeOffset, 7) { Value = DateTimeUtil.GetStartOfDateWithOffset(startDate) });
                cmd.Parameters.Add(new SqlParameter("@endTime", System.Data.SqlDbType.DateTimeOffset, 7) { Value = DateTimeUtil.GetEndOfDateWithOffset(endDate) });

                try
                {
                    SqlDataReader dr = cmd.ExecuteReader();
                    while (dr.Read())
                    {
                        // Built with the same mapping as the single-stamp readers, so deleted
                        // entries never appear here.
                        var tsEntry = new Data.TimeTableEntry
                        {
                            ID = (long)dr["timestampID"],
                            UserID = (long)dr["userID"],
                            Type = new Data.TimeTableType
                            {
                                ID = (int)dr["type_timeTableTypeID"],
                                Name = (string)dr["type_timeTableType"],
                                IsAbsence = (bool)dr["type_isAbsence"],
                                IsOutOfOffice = (bool)dr["type_isOutOfOffice"],
                                IsEnabled = (bool)dr["type_isEnabled"],
                                IsVisible = (bool)dr["type_isVisible"],
                                IsCustom = (bool)dr["type_isCustom"],
                                BackColor = dr["type_backColor"] as int?,
                                ForeColor = dr["type_foreColor"] as int?,
                            },
                            Project = new Data.TimeTableProject
                            {
                                ID = (int)dr["project_timeTableProjectID"],
                                Name = (string)dr["project_timeTableProject"],
                                IsAbsence = dr["project_isAbsence"] as bool?,
                                IsOutOfOffice = dr["project_isOutOfOffice"] as bool?,
                                IsEnabled = (bool)dr["project_isEnabled"],
                                IsVisible = (bool)dr["project_isVisible"],
                                IsCustom = dr["project_isCustom"] as bool?,
                                BackColor = dr["project_backColor"] as int?,
                                ForeColor = dr["project_foreColor"] as int?,
                            },
                            DBTimeStamp = (DateTimeOffset)dr["timeStamp"],
                            IsStart = (bool)dr["isStart"],
                            IsValid = (bool)dr["isValid"],
                            IsDeleted = (bool)dr["isDeleted"],
                            IsPending = (bool)dr["isPending"],
                            Comment = dr["comment"].ToString(),
                            KundeID = (long)dr["kundeID"],
                            AutoWorktime = (bool)dr["autoWorktime"],
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull()
                        };

                        // Anpassung des TimeTableTypes nach dem IsAbsence aus der DB gelesen wurde
                        LocalizeTypeName(dr, tsEntry.Type, "type_timeTableType_DE");
                        // Entries are added one at a time. If a SqlException interrupts reading,
                        // the rows read before it stay in the returned list.
                        days.Add(tsEntry);
                    }
                }
                catch (SqlException ex)
                {
                    // The exception is logged under LogAppModul.Data and written to Trace. The
                    // list is still returned normally.
                    AppLogManager.Error(ex, LogAppModul.Data);
                    Trace.WriteLine(ex.Message);
                }
            }
            // Never null; an empty list means either no stamps or a failed query.
            return days;
        }

        /// <summary>
        /// Gets the time stamps in time range.
        /// </summary>
        /// <param name="user">The user.</param>
        /// <param name="startZeitpunkt">The start zeitpunkt.</param>
        /// <param name="endZeitpunkt">The end zeitpunkt.</param>
        public static IEnumerable<TimeTableEntry> GetTimeStampsInTimeRange(User user, DateTimeOffset startZeitpunkt, DateTimeOffset endZeitpunkt)
        {
            // Runs the same query as GetTimeStampsInDayRange, but the bounds are used exactly as
            // given.
            var days = new List<TimeTableEntry>();

            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                // Opened outside the try, so connection errors propagate to the caller.
                connection.Open();
                // The WHERE clause is identical to the day-range reader: the user's undeleted
                // stamps, inclusive bounds, ascending by time.
                var sql = @"SELECT " +
                          @"
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
" +      "WHERE ([TimeTable].[isDeleted] = 0) AND userID = @userID AND timeStamp BETWEEN @startTime AND @endTime ORDER BY timeStamp";

                // Same timeout handling as every other command in this class.
                var cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                // Parameters.Add returns the new SqlParameter, whose Value is set in the same
                // expression.
                cmd.Parameters.Add("@userID", System.Data.SqlDbType.BigInt).Value = user.ID;
                // The bounds are bound unchanged, and BETWEEN includes them. For a range from
                // 08:00 to 12:00, a stamp at 12:00:00 is returned but one at 12:00:01 is not.
                cmd.Parameters.Add("@startTime", System.Data.SqlDbType.DateTimeOffset, 7).Value = startZeitpunkt;
                cmd.Parameters.Add("@endTime", System.Data.SqlDbType.DateTimeOffset, 7).Value = endZeitpunkt;

                try
                {
                    var dr = cmd.ExecuteReader();
                    while (dr.Read())
                    {
                        // The same mapping as the other entry readers. A change to one mapping has
                        // to be made in all of them.
                        var tsEntry = new TimeTableEntry
                        {
                            ID = (long)dr["timestampID"],
                            UserID = (long)dr["userID"],
                            Type = new TimeTableType
                            {
                                ID = (int)dr["type_timeTableTypeID"],
                                Name = (string)dr["type_timeTableType"],
                                IsAbsence = (bool)dr["type_isAbsence"],
                                IsOutOfOffice = (bool)dr["type_isOutOfOffice"],
                                IsEnabled = (bool)dr["type_isEnabled"],
                                IsVisible = (bool)dr["type_isVisible"],
                                IsCustom = (bool)dr["type_isCustom"],
                                BackColor = dr["type_backColor"] as int?,
                                ForeColor = dr["type_foreColor"] as int?,
                            },
                            Project = new TimeTableProject
                            {
                                ID = (int)dr["project_timeTableProjectID"],
                                Name = (string)dr["project_timeTableProject"],
                                IsAbsence = dr["project_isAbsence"] as bool?,
                                IsOutOfOffice = dr["project_isOutOfOffice"] as bool?,
                                IsEnabled = (bool)dr["project_isEnabled"],
                                IsVisible = (bool)dr["project_isVisible"],
                                IsCustom = dr["project_isCustom"] as bool?,
                                BackColor = dr["project_backColor"] as int?,
                                ForeColor = dr["project_foreColor"] as int?,
                            },
                            DBTimeStamp = (DateTimeOffset)dr["timeStamp"],
                            IsStart = (bool)dr["isStart"],
                            IsValid = (bool)dr["isValid"],
                            IsDeleted = (bool)dr["isDeleted"],
                            IsPending = (bool)dr["isPending"],
                            Comment = dr["comment"].ToString(),
                            KundeID = (long)dr["kundeID"],
                            AutoWorktime = (bool)dr["autoWorktime"],
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull()
                        };

                        // Anpassung des TimeTableTypes nach dem IsAbsence aus der DB gelesen wurde
                        LocalizeTypeName(dr, tsEntry.Type, "type_timeTableType_DE");
                        // Added after localization, so the list holds the final type names.
                        days.Add(tsEntry);
                    }
                }
                catch (SqlException ex)
                {
                    // Logged under LogAppModul.Data and echoed to Trace. The partial list is
                    // returned.
                    AppLogManager.Error(ex, LogAppModul.Data);
                    Trace.WriteLine(ex.Message);
                }
            }
            return days;
        }

        /// <summary>
        /// Zeit Pausen für eine Benuztzer in Range
        /// </summary>
        public static List<ZeiterfassungZeitstempel> GetPauseTimeStampsInTimeRange(
            long userId,
            DateTimeOffset startZeitpunkt, 
            DateTimeOffset endZeitpunkt)
        {
            // Holds only time, start flag and overtime flag per stamp, without type or project.
            var result = new List<ZeiterfassungZeitstempel>();

            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                connection.Open();
                // Selects only rows with timeTableTypeID 1 for the user that are valid, not
                // pending and not deleted, within the inclusive range, sorted ascending. There are
                // no joins, so no type localization applies to these rows.
                var sql = @"SELECT timestampID, timeStamp, isStart, isMehrArtbeit FROM [TimeTable] WHERE [isDeleted] = 0 AND timeTableTypeID = 1 AND isValid = 1 AND isPending = 0 AND userID = @userID AND timeStamp BETWEEN @startTime AND @endTime ORDER BY timeStamp";

                var cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                // Takes a plain long user ID instead of a User object, unlike the other range
                // readers.
                cmd.Parameters.Add("@userID", System.Data.SqlDbType.BigInt).Value = userId;
                cmd.Parameters.Add("@startTime", System.Data.SqlDbType.DateTimeOffset, 7).Value = startZeitpunkt;
                cmd.Parameters.Add("@endTime", System.Data.SqlDbType.DateTimeOffset, 7).Value = endZeitpunkt;

                try
                {
                    var dr = cmd.ExecuteReader();
                    while (dr.Read())
                    {
                        // UserId comes from the argument converted to ulong, not from the row. The
                        // WHERE filter makes every row belong to that user anyway.
                        var tsEntry = new ZeiterfassungZeitstempel
                        {
                            Id = (long)dr["timestampID"],
                            UserId = (ulong)userId,
                            TimeStamp = (DateTimeOffset)dr["timeStamp"],
                            IstStart = (bool)dr["isStart"],
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull()
                        };

                        // Rows collected before a SqlException stay in the result.
                        result.Add(tsEntry);
                    }
                }
                catch (SqlException ex)
                {
                    // Only logged, with no module and no Trace output. Callers get the rows read
                    // so far.
                    AppLogManager.Error(ex);
                }
            }
            // Never null; an empty list means either no matching stamps or a failed query.
            return result;
        }

        /// <summary>
        /// Lokalisiert den Namen eines Zeittyps entsprechend der CulureInformation, sofern der Typ nicht vom Admin erstellt wurde
        /// </summary>
        private static void LocalizeTypeName(SqlDataReader dr, TimeTableType ttt, string localizedColumn)
        {
            // CurrentUICulture is read on every call, so the name follows the UI culture of the
            // calling thread.
            var culture = System.Globalization.CultureInfo.CurrentUICulture.LCID;
            // LCID 1031 is German (Germany); other German cultures such as de-AT (3079) or de-CH
            // (2055) keep the base name. Custom types always keep their stored name, so callers
            // must set IsCustom before calling this. A DBNull in the localized column makes "as
            // string" yield null, and ?? then keeps the existing name.
            if (culture == 1031 && !ttt.IsCustom) ttt.Name = (dr[localizedColumn] as string) ?? ttt.Name;
        }

        /// <summary>
        /// Ermittelt die gesamte Aktionshistorie eines Zeitstempels
        /// </summary>
        /// <param name="timeStampID">Zeitstempel um das es geht</param>
        /// <returns>Liste der Aktionen</returns>
        public static IEnumerable<TimeTableAction> GetActionHistoryOfTimeStamp(long timeStampID)
        {
            // Filled row by row, but returned only on success. On a SqlException an empty sequence
            // is returned instead.
            var actions = new List<TimeTableAction>();
            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                connection.Open();
                // The INNER JOIN to TimeTable adds the stamp's owner as targetUserID, so actions
                // whose stamp row no longer exists are not listed. There is no isDeleted filter,
                // so deleted stamps keep their history. Without ORDER BY, the order of the actions
                // is whatever the server returns.
                var sql = "SELECT [TimeTableActions].*, [TimeTable].[UserID] AS targetUserID FROM [TimeTableActions] INNER JOIN [TimeTable] ON [TimeTable].[timestampID] = [TimeTableActions].[timestampID] WHERE [TimeTableActions].[timestampID] = @timestampID";
                var cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                // The ID is bound as a bigint parameter rather than formatted into the text.
                cmd.Parameters.Add("@timestampID", System.Data.SqlDbType.BigInt).Value = timeStampID;

                try
                {
                    var dr = cmd.ExecuteReader();
                    // actionType and actionState are read as int and cast to the enums, which
                    // passes values outside the enum definitions through unchecked. actionUserID
                    // and actionDecidedUserID must not be NULL, while the decided time and the old
                    // and new values become null for DBNull. The source strings and the comment
                    // become null for DBNull. sourceGeretTyp goes through ToAppGeretTyp with
                    // AppGeretTyp.Server as the fallback argument, and sourceIP through
                    // ToLongOrDefault(0).
                    while (dr.Read())
                    {
                        // Basics
                        var action = new TimeTableAction
                        {
                            ID = (long)dr["timeTableActionID"],
                            ActionInitiatedUserID = (long)dr["actionUserID"],
                            ActionInitiatedTimeStamp = (DateTimeOffset)dr["actionDateTime"],
                            ActionType = (TimeTableActionTypes)(int)dr["actionType"],
                            ActionState = (TimeTableActionStates)(int)dr["actionState"],
                            ActionDecidedUserID = (long)dr["actionDecidedUserID"],
                            ActionDecidedDateTime = dr["actionDecidedDateTime"] as DateTimeOffset?,
                            TimeTableEntryID = (long)dr["timestampID"],
                            TargetUserID = (long)dr["targetUserID"],
                            OldEntryValue = dr["timestampOldValue"] as DateTimeOffset?,
                            NewEntryValue = dr["timestampNewValue"] as DateTimeOffset?,
                            SourceApplicationInfo = (dr["sourceApplication"] != DBNull.Value) ? (string)dr["sourceApplication"] : null,
                            SourceIpaddress = (dr["sourceIpAddress"] != DBNull.Value) ? (string)dr["sourceIpAddress"] : null,
                            SourceDeviceName = (dr["sourceDeviceName"] != DBNull.Value) ? (string)dr["sourceDeviceName"] : null,
                            SourceGeretTyp = ToAppGeretTyp(dr["sourceGeretTyp"], AppGeretTyp.Server),
                            SourceIPData = dr["sourceIP"].ToLongOrDefault(0),
                            Comment = dr["comment"] != DBNull.Value ? dr["comment"].ToString() : null
                        };
                        // Each row gives exactly one action; duplicates are not merged.
                        actions.Add(action);
                    }

                    // Returning inside the using block still closes the connection.
                    return actions;
                }
                catch (SqlException ex)
                {
                    // Logged without a module and echoed to Trace. Actions already collected are
                    // dropped, and an empty sequence is returned.
                    AppLogManager.Error(ex);
                    Trace.WriteLine(ex.Message);
                    return Enumerable.Empty<TimeTableAction>();
                }
            }
        }

        /// <summary>
        /// Replaces the comment of one stamp, and a null comment is stored as an empty string. The
        /// update is not limited to undeleted rows. An unknown ID changes nothing and raises no
        /// error, because the affected row count is ignored.
        /// </summary>
        public static void AddCommentToTimeStamp(long timeStampID, string comment)
        {
            // Overwrites any existing comment rather than appending to it.
            var sql = "UPDATE TimeTable SET comment = @comment WHERE timestampID = @timestampID";
            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                connection.Open();
                var cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                // NVarChar without a size lets SqlClient take the length from the value.
                cmd.Parameters.Add("@comment", System.Data.SqlDbType.NVarChar).Value = comment ?? string.Empty;
                cmd.Parameters.Add("@timestampID", System.Data.SqlDbType.BigInt).Value = timeStampID;

                try
                {
                    // The returned row count is not checked.
                    cmd.ExecuteNonQuery();
                }
                catch (SqlException ex)
                {
                    // Only logged and traced, so the caller cannot tell whether the update
                    // happened.
                    AppLogManager.Error(ex);
                    Trace.WriteLine(ex.Message);
                }
            }

        }

        /// <summary>
        /// Speichert einen Zeitstempel in der Datenbank und gibt dessen neue ID zurück.
        /// </summary>
        /// <param name="timestamp">Zu speichernder Zeitstempel.</param>
        /// <returns>Neue ID des Zeitstempels.</returns>
        public static long? InsertPanelTimeStamp(TimeTableEntryRequest timestamp, NettoZeitKorrekturTyp actionTyp = NettoZeitKorrekturTyp.Unset)
        {
            // Returns the new timestampID. It returns null when no row came back or a SqlException
            // occurred.
            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                connection.Open();
                // OUTPUT INSERTED returns the generated key from the same statement, so no second
                // query is needed. isValid is always written as 1. isDeleted, autoWorktime and
                // isMehrArtbeit are not set here and get whatever the table defines for them.
                string sql = @"INSERT INTO TimeTable (userID, timeTableTypeID, timeStamp, isStart, comment, projectID, isValid, isPending, [kundeId], nettoZeitKorrekturTyp)" + Environment.NewLine +
                "OUTPUT INSERTED.[timestampID]" + Environment.NewLine +
                "VALUES ( @userID, @typeID, @time, @isStart, @comment, @projectID, 1, @isPending, @kundeId, @typ)";

                SqlCommand cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                // Every value comes straight from the request object without validation here.
                cmd.Parameters.Add(new SqlParameter("userID", System.Data.SqlDbType.BigInt) { Value = timestamp.UserID });
                cmd.Parameters.Add(new SqlParameter("typeID", System.Data.SqlDbType.Int) { Value = timestamp.TypeID });
                cmd.Parameters.Add(new SqlParameter("time", System.Data.SqlDbType.DateTimeOffset, 7) { Value = timestamp.DBTimeStamp });
                cmd.Parameters.Add(new SqlParameter("isStart", System.Data.SqlDbType.Bit) { Value = timestamp.IsStart });
                // A null comment becomes an empty string. With size 1024, a longer comment is cut
                // to 1024 characters when bound.
                cmd.Parameters.Add(new SqlParameter("comment", System.Data.SqlDbType.NVarChar, 1024) { Value = timestamp.Comment ?? string.Empty });
                cmd.Parameters.Add(new SqlParameter("projectID", System.Data.SqlDbType.Int) { Value = timestamp.ProjectID });
                cmd.Parameters.Add(new SqlParameter("isPending", System.Data.SqlDbType.Bit) { Value = timestamp.IsPending });
                cmd.Parameters.Add(new SqlParameter("kundeID", System.Data.SqlDbType.BigInt) { Value = timestamp.KundeID });
                // actionTyp is stored as its int value in nettoZeitKorrekturTyp. Callers that pass
                // nothing write the value of Unset.
                cmd.Parameters.Add(new SqlParameter("typ", System.Data.SqlDbType.Int) { Value = (int)actionTyp });
                // Prepare needs an explicit size for variable-length parameters, which the comment
                // parameter has.
                cmd.Prepare(); // Vorkompilieren

                try
                {
                    SqlDataReader dr = cmd.ExecuteReader();
                    if (dr.Read())
                    {
                        // Both DBCache flags are cleared only after a new row came back, so a
                        // failed insert leaves the cache as it was.
                        DBCache.Instance.IsLastStampOfUserFounded = false;
                        DBCache.Instance.IsLastCheckOfUserFounded = false;

                        // timestampID is bigint, so the boxed value unboxes directly as long.
                        return (long)dr["timestampID"];
                    }
                    else return null;
                }
                catch (SqlException ex)
                {
                    // Logged without a module and traced, then null is returned just as in the
                    // no-row case.
                    AppLogManager.Error(ex);
                    Trace.WriteLine(ex.Message);
                    return null;
                }
            }
        }

        /// <summary>
        /// TimeTableErrorSettings-Tabelle wird aufgefrischt, wenn sich eine Aktion mit einem Datum bezieht, das bereits abgeschlossen war.
        /// endDate-Feld des Fehlerdatensatzes wird geändert.
        /// </summary>
        /// <param name="timeTableAction">Zeitstempeländerung</param>
        public static void RefreshTimeTableErrorSettingsTabelle(TimeTableAction timeTableAction)
        {
            // Builds today's midnight from DateTime.Now in parts. Hours, minutes, seconds and
            // milliseconds are all set to zero.
            var currentYear = DateTime.Now.Year;
            var currentMonth = DateTime.Now.Month;
            var currentDay = DateTime.Now.Day;
            var currentHour = 0;
            var currentMinute = 0;
            var currentSecond = 0;
            var currentMillisecond = 0;

            // The implicit conversion from the local DateTime supplies the local UTC offset used
            // for currentDate.
            DateTimeOffset currentDateTimeOffset = DateTime.Now;
            DateTimeOffset currentDate = new DateTimeOffset(currentYear, currentMonth, currentDay, currentHour, currentMinute,
                currentSecond, currentMillisecond, currentDateTimeOffset.Offset);

            // Only an action whose old or new value lies before today's midnight matters. Moving a
            // stamp within today leaves the error settings unchanged.
            if (((timeTableAction.OldEntryValue != null) && (timeTableAction.OldEntryValue < currentDate)) || ((timeTableAction.NewEntryValue != null) && (timeTableAction.NewEntryValue < currentDate)))
            {
                // Starting value for the minimum. When OldEntryValue is null, the outer condition
                // guarantees that NewEntryValue is earlier, so it replaces this value below.
                DateTime minDate = DateTime.Now;

                if (timeTableAction.OldEntryValue != null)
                {
                    // GetStartOfDay is applied to the DateTime part of the offset value, which is
                    // its clock time in its own offset.
                    minDate = timeTableAction.OldEntryValue.Value.DateTime.GetStartOfDay();
                }

                // Comparing with a null NewEntryValue yields false, so a null new value never
                // replaces minDate. Example: an old value three days ago at 14:30 and a new value
                // five days ago at 09:00 give minDate at the start of five days ago.
                if (((DateTimeOffset)(minDate) > timeTableAction.NewEntryValue) && (timeTableAction.NewEntryValue != null))
                {
                    minDate = timeTableAction.NewEntryValue.Value.DateTime.GetStartOfDay();
                }

                // The _Ver2 reader also finds deleted stamps, and it is used here only to learn
                // the owning user.
                Data.TimeTableEntry ts = GetTimeStampByID_Ver2(timeTableAction.TimeTableEntryID);
                // Takes the first error-settings item for that user, passing false as the second
                // argument.
                TimeTableErrorSettings existingErrorData = TimeTableErrorSettingsManager.GetItemFirst(ts.UserID, false);
                // EndDate only moves backwards: if it already lies on or before minDate, nothing
                // is saved. Example: EndDate at yesterday with minDate at the start of five days
                // ago sets EndDate to that earlier day and saves it.
                if (minDate < existingErrorData.EndDate)
                {
                    existingErrorData.EndDate = minDate;
                    TimeTableErrorSettingsManager.Save(existingErrorData);
                }
            }
        }

        /// <summary>
        /// Fügt eine TimeTableAktion hinzu. Wird in die Datenbank gelegt.
        /// </summary>
        /// <param name="timeTableAction">Die Aktion die gespeichert werden soll.</param>
        public static long? InsertTimeTableAction(TimeTableAction timeTableAction)
        {
            // Stays null if the insert returns no row.
            long? actionId = null;
            using (var connection = new SqlConnection(SingletoneDBConnection.Instance.connectionString))
            {
                connection.Open();
                // OUTPUT INSERTED returns the new timeTableActionID from the same statement.
                string sql = @"INSERT INTO [TimeTableActions] ([actionUserID],[actionDateTime],[actionType],[actionState],[actionDecidedUserID],[actionDecidedDateTime],[timestampID],[timestampOldValue],[timestampNewValue],[sourceApplication],[sourceIp],[sourceIpAddress],[sourceDeviceName],[sourceGeretTyp],[comment])" + Environment.NewLine +
                "OUTPUT INSERTED.[timeTableActionID]" + Environment.NewLine +
                "VALUES ( @userID, @time, @type, @state, @decideUserID, @decideTime, @timestampID, @oldValue, @newValue, @sourceApplication, @sourceIp, @sourceIpAddress, @sourceDeviceName, @sourceGeretTyp, @comment)";

                SqlCommand cmd = new SqlCommand(sql, connection);
                cmd.CommandTimeout = MyCommandTimeout;

                cmd.Parameters.Add(new SqlParameter("userID", System.Data.SqlDbType.BigInt) { Value = timeTableAction.ActionInitiatedUserID });
                cmd.Parameters.Add(new SqlParameter("time", System.Data.SqlDbType.DateTimeOffset, 7) { Value = timeTableAction.ActionInitiatedTimeStamp });
                // ActionType and ActionState are enum values bound to Int parameters.
                cmd.Parameters.Add(new SqlParameter("type", System.Data.SqlDbType.Int) { Value = timeTableAction.ActionType });
                cmd.Parameters.Add(new SqlParameter("state", System.Data.SqlDbType.Int) { Value = timeTableAction.ActionState });
                cmd.Parameters.Add(new SqlParameter("decideUserID", System.Data.SqlDbType.BigInt) { Value = timeTableAction.ActionDecidedUserID });
                // Nullable date values go through SqlUtil.ConvertToDbNull. The nullable strings
                // below use ?? DBNull.Value to store NULL.
                cmd.Parameters.Add(new SqlParameter("decideTime", System.Data.SqlDbType.DateTimeOffset, 7) { Value = SqlUtil.ConvertToDbNull(timeTableAction.ActionDecidedDateTime) });
                cmd.Parameters.Add(new SqlParameter("timestampID", System.Data.SqlDbType.BigInt) { Value = timeTableAction.TimeTableEntryID });
                cmd.Parameters.Add(new SqlParameter("oldValue", System.Data.SqlDbType.DateTimeOffset, 7) { Value = SqlUtil.ConvertToDbNull(timeTableAction.OldEntryValue) });
                cmd.Parameters.Add(new SqlParameter("newValue", System.Data.SqlDbType.DateTimeOffset, 7) { Value = SqlUtil.ConvertToDbNull(timeTableAction.NewEntryValue) });
                cmd.Parameters.Add(new SqlParameter("sourceApplication", System.Data.SqlDbType.NVarChar, 256) { Value = (object)timeTableAction.SourceApplicationInfo ?? DBNull.Value });
                // The numeric sourceIp column is always written as 0, while the address text goes
                // into sourceIpAddress.
                cmd.Parameters.Add(new SqlParameter("sourceIp", System.Data.SqlDbType.BigInt) { Value = 0 });
                cmd.Parameters.Add(new SqlParameter("sourceIpAddress", System.Data.SqlDbType.NVarChar) { Value = (object)timeTableAction.SourceIpaddress ?? DBNull.Value });
                cmd.Parameters.Add(new SqlParameter("sourceDeviceName", System.Data.SqlDbType.NVarChar) { Value = (object)timeTableAction.SourceDeviceName ?? DBNull.Value });
                // The device type is stored as its enum name via ToString, not as a number.
                cmd.Parameters.Add(new SqlParameter("sourceGeretTyp", System.Data.SqlDbType.NVarChar) { Value = timeTableAction.SourceGeretTyp.ToString() });
                // Unlike the source fields, a null comment is stored as an empty string, and a
                // longer comment is cut to 1024 characters.
                cmd.Parameters.Add(new SqlParameter("comment", System.Data.SqlDbType.NVarChar, 1024) { Value = timeTableAction.Comment ?? string.Empty });

                try
                {
                    SqlDataReader dr = cmd.ExecuteReader();
                    if (dr.Read())
                    {
                        // Set only when the OUTPUT row was read.
                        actionId = (long)dr["timeTableActionID"];
                    }
                }
                catch (SqlException ex)
                {
                    // On a SqlException the method returns null before
                    // RefreshTimeTableErrorSettingsTabelle runs, so a failed insert never changes
                    // the error settings.
                    AppLogManager.Error(ex);
                    Trace.WriteLine(ex.Message);
                    return null;
                }
            }
            // Runs after the using block has closed this connection, and also when the insert
            // returned no row. Exceptions thrown inside it are not caught here and reach the
            // caller.
            RefreshTimeTableErrorSettingsTabelle(timeTableAction);
            return actionId;
        }
    }
}
