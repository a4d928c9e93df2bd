/*
 * Gives the time-tracking application its MS SQL access: reading and writing time stamps in
 * TimeTable, their types and projects, each user's state row, the action history with its
 * decisions, and queued messages. Every database call builds a fresh SqlConnection from
 * ConnString, runs one command with the shared MyCommandTimeout and maps the rows into domain
 * objects, and most methods log and rethrow a SqlException. Start and end stamps are paired by
 * queries that look only at the directly following or preceding stamp of the same user.
 * GetLastStampOfUser and GetLastCheckOfUser store their results in the shared DBCache, and several
 * writers reset its found flags afterwards. Type names pass through LocalizeTypeName after
 * mapping, which swaps in the German name for types that are not custom.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Globalization;
using System.Linq;

namespace Evrolor.Zeiterfassung.Database
{
    /// <summary>
    /// MS SQL database client
    /// </summary>
    public class MsSqlDBClient
    {
        /// <summary>
        /// SQL command timeout value. Set to two minutes
        /// </summary>
        public const int MyCommandTimeout = 120;

        /// <summary>
        /// ADO.Net MS SQL connection string used when calling constructor.
        /// </summary>
        public string ConnString { get; private set; }

        /// <summary>
        /// create a new db client
        /// </summary>
        /// <param name="ConnectionString">the ADO.NET connection string to use</param>
        public MsSqlDBClient(string ConnectionString) {
            // The string is stored as given and nothing is validated or opened here, so a
            // malformed or unreachable connection string only shows up when a method first opens a
            // connection, or as false from TestConnection.
            this.ConnString = ConnectionString;
        }

        /// <summary>
        /// Check the connection can be established.
        /// </summary>
        /// <returns>true if connection test can be established - false otherwise.</returns>
        public bool TestConnection() {
            // Strings that are null, blank or shorter than five characters are rejected before a
            // SqlConnection is built, so an empty setting returns false without a connect attempt
            // and without a parsing exception.
            if (string.IsNullOrWhiteSpace(ConnString) || ConnString.Length < 5) {
                return false;
            }

            try
            {
                // Opening and disposing one connection is the whole test. Any exception is caught
                // below and reported as false, whether it comes from a malformed string in the
                // SqlConnection constructor, a network failure or a failed login, so the caller
                // learns only that the connection failed, not why.
                using (SqlConnection conn = new SqlConnection(ConnString))
                {
                    conn.Open();
                }
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Find end time stamp entry for time stamp.
        /// The timeStamp parameter must me a start entry for work time (typeId=0).
        /// </summary>
        /// <param name="timestamp">a timeStamp of type "start working day"</param>
        /// <returns>null if no time stamp entry (end of work) exist otherwise time stamp id</returns>
        public long? GetMatchingEndTimeStampID(TimeTableEntry timestamp)
        {
            // Only start stamps can have a matching end; an end stamp is logged and rejected with
            // ArgumentException before any connection is opened. The result has three states: the
            // ID of the matching end; -1 when the next stamp is not a matching end, or when
            // nothing follows a start dated today or earlier; and null when nothing follows a
            // start dated after today.
            if (!timestamp.IsStart)
            {
                AppLogManager.Info("Timestamp must be a start entry!");
                throw new System.ArgumentException("Timestamp must be a start entry!");
            }

            // Each call opens its own connection. SqlClient pools connections by default, and the
            // using block closes this one, returning it to the pool, even when an exception leaves
            // the method.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // Takes the user's first non-deleted stamp at or after the start's time, ignoring
                // the start's own ID. For a type-0 start the last condition limits candidates to
                // type 0, while for any other type every type is a candidate. The CASE turns that
                // first row into NULL when it is another start or has a different type, so only an
                // end of the same type directly after the start counts. Example: a start at 08:00
                // whose next row is an end of the same type at 12:00 gives that row's ID, and a
                // next row that is a start at 13:00 gives NULL.
                const string query = @"SELECT TOP 1 (CASE WHEN ([isStart] = 1) OR ([timeTableTypeID] <> @typeID) THEN NULL ELSE [timestampID] END) AS [matchID] 
                                    FROM [TimeTable]
                                    WHERE ([TimeTable].[isDeleted] = 0) AND ([timestampID] <> @id) AND ([userID] = @userID) AND ([timeStamp] >= @time)
                                    AND (@typeID <> 0 OR [timeTableTypeID] = @typeID)
                                    ORDER BY [timeStamp]";

                // DBTimeStamp, not TimeStamp, is the reference point both for the query and for
                // the day comparison in the empty-result branch.
                DateTimeOffset time = timestamp.DBTimeStamp;

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                // @id keeps the start row itself out of the candidates. Stored with this time,
                // that row satisfies timeStamp >= @time, could come first, and would then always
                // produce NULL from the CASE.
                command.Parameters.Add(new SqlParameter("id", SqlDbType.BigInt) { Value = timestamp.ID });
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = timestamp.UserID });
                command.Parameters.Add(new SqlParameter("typeID", SqlDbType.BigInt) { Value = timestamp.Type.ID });
                command.Parameters.Add(new SqlParameter("time", SqlDbType.DateTimeOffset, 7) { Value = time });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    // TOP 1 returns at most one row. A DBNull matchID becomes a null long? through
                    // the as-cast and is reported as -1, which is the same value used for an empty
                    // result on a day up to today.
                    if (dr.Read())
                    {
                        var answer = (dr["matchID"] as long?);
                        return (answer.HasValue ? answer.Value : -1);
                    } else
                    {
                        DateTime now = DateTime.Now;
                        // With no later stamp at all, the start's day decides. time.Date is the
                        // date in the stamp's own offset, and now.Date is the machine's local
                        // date. A start dated after today yields null, and any other start without
                        // a follower yields -1. Example: a start dated tomorrow with nothing after
                        // it returns null; one from yesterday returns -1.
                        if (time.Date > now.Date)
                        {
                            return null;
                        }
                    }
                    return -1; //no
                }
                catch (SqlException oEX)
                {
                    // Only SqlException from the reader is logged here. conn.Open sits outside the
                    // try, so a failure to connect propagates without this log entry; in both
                    // cases the using block disposes the connection.
                    AppLogManager.Error(oEX);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// Find end time stamp entry for time stamp.
        /// The timeStamp parameter must me a start entry for work time (typeId=0).
        /// </summary>
        /// <param name="timestamp">a timeStamp of type "start working day"</param>
        /// <returns>null if no time stamp entry (end of work) exist otherwise time stamp id</returns>
        public long? GetMatchingEndTimeStampIDForUser(TimeTableEntry timestamp)
        {
            // The contract and query match GetMatchingEndTimeStampID, with two differences. The
            // query has no @id filter, and when no later stamp exists, null is returned for a
            // start dated today instead of one dated after today.
            if (!timestamp.IsStart)
            {
                AppLogManager.Info("Timestamp must be a start entry!");
                throw new System.ArgumentException("Timestamp must be a start entry!");
            }

            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // Candidates are the user's non-deleted stamps at or after @time, oldest first.
                // The type condition and the CASE work as in GetMatchingEndTimeStampID, but here
                // no row is excluded by ID.
                const string query = @"SELECT TOP 1 (CASE WHEN ([isStart] = 1) OR ([timeTableTypeID] <> @typeID) THEN NULL ELSE [timestampID] END) AS [matchID] 
                                    FROM [TimeTable]
                                    WHERE ([TimeTable].[isDeleted] = 0)  AND ([userID] = @userID) AND ([timeStamp] >= @time)
                                    AND (@typeID <> 0 OR [timeTableTypeID] = @typeID)
                                    ORDER BY [timeStamp]";

                DateTimeOffset time = timestamp.DBTimeStamp;

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                // Only userID, typeID and time are bound, because this query text references no
                // @id.
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = timestamp.UserID });
                command.Parameters.Add(new SqlParameter("typeID", SqlDbType.BigInt) { Value = timestamp.Type.ID });
                command.Parameters.Add(new SqlParameter("time", SqlDbType.DateTimeOffset, 7) { Value = time });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    // At most one row comes back. A NULL matchID, meaning the first candidate is a
                    // start or of another type, is turned into -1.
                    if (dr.Read())
                    {
                        var answer = (dr["matchID"] as long?);
                        return (answer.HasValue ? answer.Value : -1);
                    }
                    else
                    {
                        DateTime now = DateTime.Now;
                        // The stamp's year, month and day, in its own offset, are compared with
                        // the local clock's. Only a start dated today with no later stamp gives
                        // null; earlier and later dates give -1. Example: a start from this
                        // morning with nothing after it returns null, and the same situation for a
                        // start two days old returns -1.
                        if (now.Year == time.Year && now.Month == time.Month && now.Day == time.Day)
                        {
                            return null;
                        }
                    }
                    return -1; //no
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// Find start time stamp entry for time stamp
        /// The time stamp given as param must be an entry for end of work (typeId=0)
        /// </summary>
        /// <param name="timestamp">must be an entry for end of work (typeId=0)</param>
        /// <returns>The timestampID of the match start time stamp id</returns>
        public long? GetMatchingStartTimeStampID(TimeTableEntry timestamp)
        {
            // This mirrors GetMatchingEndTimeStampID, looking backwards. Only end stamps are
            // accepted; a start stamp is logged and rejected with ArgumentException. The result is
            // the ID of the start directly before the end. It is -1 when the previous row is not a
            // matching start, or when nothing precedes an end dated up to today, and null when
            // nothing precedes an end dated after today.
            if (timestamp.IsStart)
            {
                AppLogManager.Info("Timestamp must be an end entry!");
                throw new System.ArgumentException("Timestamp must be an end entry!");
            }

            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // Takes the user's latest non-deleted stamp at or before the end's time, other
                // than the end itself, newest first. The CASE turns it into NULL when it is
                // another end (isStart = 0) or of a different type. A type-0 end sees only type-0
                // candidates, while other types see all types. Example: an end at 17:00 with a
                // same-type start at 08:00 and nothing in between gives the 08:00 ID; an end at
                // 12:00 in between gives NULL and so -1.
                const string query = @"SELECT TOP 1 (CASE WHEN ([isStart] = 0) OR ([timeTableTypeID] <> @typeID) THEN NULL ELSE [timestampID] END) As [matchID] 
                                FROM [TimeTable]
                                WHERE  ([TimeTable].[isDeleted] = 0) AND ([timestampID] <> @id) AND ([userID] = @userID) AND ([timeStamp] <= @time)
                                AND (@typeID <> 0 OR [timeTableTypeID] = @typeID)
                                ORDER BY [timeStamp] DESC";

                DateTimeOffset time = timestamp.DBTimeStamp;
                time.AddSeconds(1);

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                // @id keeps the end row itself out of the candidates, since it would satisfy
                // timeStamp <= @time.
                command.Parameters.Add(new SqlParameter("id", SqlDbType.BigInt) { Value = timestamp.ID });
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = timestamp.UserID });
                command.Parameters.Add(new SqlParameter("typeID", SqlDbType.BigInt) { Value = timestamp.Type.ID });
                command.Parameters.Add(new SqlParameter("time", SqlDbType.DateTimeOffset, 7) { Value = time });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    // TOP 1 gives at most one row, and a DBNull matchID maps to -1 through the
                    // long? as-cast.
                    if (dr.Read())
                    {
                        var answer = (dr["matchID"] as long?);
                        return (answer.HasValue) ? answer.Value : -1;
                    } else
                    {
                        DateTime now = DateTime.Now;
                        // Without an earlier stamp, an end dated after the local today gives null
                        // and any other end gives -1, by the same day rule as
                        // GetMatchingEndTimeStampID.
                        if (time.Date > now.Date)
                        {
                            return null;
                        }

                    }
                    return -1; //no
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    // Besides the application log, the message goes to the Trace listeners before
                    // the exception is rethrown to the caller.
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// Check if timeStamp is valid for maximum work time.
        /// </summary>
        /// <param name="timestamp">timestamp to check time validity.</param>
        /// <param name="maxArbeitsZeit">validity range</param>
        /// <returns>  true if timestamp is inside range - false if not</returns>
        public bool CheckTimeStampIsInWorkTime(TimeTableEntry timestamp, TimeSpan maxArbeitsZeit)
        {
            // Finds the user's latest non-deleted type-0 stamp at or before the given stamp's
            // DBTimeStamp. The stamp is accepted only when that type-0 stamp is a start lying no
            // more than maxArbeitsZeit earlier. Example with the last type-0 stamp a start at
            // 08:00 and a 10-hour maximum: a stamp at 17:30 (9.5 hours) returns true, and one at
            // 19:00 (11 hours) returns false. If the latest type-0 stamp is an end, the result is
            // false whatever the distance.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // The type filter is fixed to 0 and not taken from the passed stamp, so the check
                // always relates to type-0 stamps, whatever the type of the stamp being checked.
                // ORDER BY DESC with TOP 1 picks the newest one.
                const string query = @"SELECT TOP 1 [isStart], [timeStamp] FROM [TimeTable] WHERE ([TimeTable].[isDeleted] = 0) AND  ([userID] = @userID) AND ([timeTableTypeID] = 0) AND ([timeStamp] <= @time) ORDER BY [timeStamp] DESC";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = timestamp.UserID });
                command.Parameters.Add(new SqlParameter("time", SqlDbType.DateTimeOffset, 7) { Value = timestamp.DBTimeStamp });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    // A found row is first checked for distance: the entry's TimeStamp minus the
                    // row's time must not exceed maxArbeitsZeit. A distance exactly equal passes,
                    // because the test is a strict greater-than. If it passes, the row's isStart
                    // is returned, so only a preceding start counts as being inside work time.
                    if (dr.Read())
                    {
                        //find out if timeStamp is valid
                        if (timestamp.TimeStamp - (DateTimeOffset) dr["timeStamp"] > maxArbeitsZeit)
                            return false;

                        return (bool)dr["isStart"];
                    }
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }

                // No type-0 stamp at or before the time, for instance before a user's first
                // check-in, gives false.
                return false;

            }
        }

        /// <summary>
        /// updates the time value of a time stamp
        /// </summary>
        /// <param name="timeStampID">ID of the time stamp to be updated</param>
        /// <param name="newValue">new DateTimeOffset of the time stamp</param>
        public void UpdatePanelTimeStampTime(long timeStampID, DateTimeOffset newValue, NettoZeitKorrekturTyp actionTyp = NettoZeitKorrekturTyp.KeinKorrekturTyp)
        {
            // Overwrites the stamp's time and its nettoZeitKorrekturTyp in one statement. When
            // actionTyp is omitted the column is set to KeinKorrekturTyp, so an earlier correction
            // type on the row is replaced, not kept. An unknown ID updates no row and raises no
            // error.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE TimeTable SET timeStamp = @time, nettoZeitKorrekturTyp = @typ  WHERE timestampID = @timestampID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timestampID", SqlDbType.BigInt) { Value = timeStampID });
                command.Parameters.Add(new SqlParameter("time", SqlDbType.DateTimeOffset, 7) { Value = newValue });
                // The enum is stored as its int value, so renumbering members of
                // NettoZeitKorrekturTyp would change the meaning of rows already stored.
                command.Parameters.Add(new SqlParameter("typ", SqlDbType.Int) { Value = (int)actionTyp });
                // Prepare asks the server to compile the statement with the declared parameter
                // types. It needs an open connection, which is why conn.Open comes first.
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();

                    // invalidate cached user timestamps
                    if (DBCache.Instance != null && DBCache.Instance.LastStampOfUser != null && DBCache.Instance.LastStampOfUser.ID == timeStampID)
                    {
                        // Only the cached last stamp is compared by ID, yet both flags that
                        // GetLastStampOfUser and GetLastCheckOfUser set to true are reset.
                        // Example: if the cache holds stamp 42 and stamp 42 is moved, both flags
                        // drop to false, while moving stamp 41 leaves the cache as it is.
                        DBCache.Instance.IsLastStampOfUserFounded = false;
                        DBCache.Instance.IsLastCheckOfUserFounded = false;
                    }

                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves a specific time stamp value by its ID 
        /// </summary>
        /// <param name="timeStampID">the ID of the time stamp</param>
        /// <returns>The time stamp</returns>
        public TimeTableEntry GetTimeStampByID(long timeStampID)
        {
            int nSelectedCultureLCID = CultureInfo.CurrentUICulture.LCID;

            // Loads one stamp with its type and project joined in. Because of the INNER JOINs, a
            // stamp whose type or project row is missing is treated as not found. Deleted stamps
            // are not filtered out; they come back with IsDeleted set to true.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // The type_ and project_ alias prefixes keep apart the columns that TimeTable,
                // TimeTableType and TimeTableProject share, such as isAbsence and foreColor, and
                // the mapping reads by these aliases. The same select list appears in
                // GetTimeStampsInPeriod, GetTimeStampsForDayRangePairs and the three GetLast
                // readers, so a column change has to be made in each of them.
                const string query = @"SELECT 
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
WHERE timestampID = @timestampID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timestampID", SqlDbType.BigInt) { Value = timeStampID });

                command.Prepare();

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    // The direct casts to long, int, bool, string and DateTimeOffset need non-NULL
                    // values and throw InvalidCastException on DBNull. The as-casts and
                    // ToBoolOrNull give null instead, which is why the nullable project flags and
                    // the colours are read with as. Comment goes through ToString, so a NULL
                    // comment becomes an empty string.
                    if (dr.Read())
                    {
                        var entry = new TimeTableEntry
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
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull(),
                        };
                        // This runs after the object is built because it needs Type.IsCustom.
                        // Under a German UI culture, a type that is not custom takes its name from
                        // the type_timeTableType_DE column.
                        LocalizeTypeName(dr, entry.Type, "type_timeTableType_DE");
                        return entry;
                    }

                    // When no row matches, the miss is logged and thrown as
                    // TimeTrackingStateException. The catch below handles only SqlException, so
                    // this exception reaches the caller unchanged.
                    AppLogManager.Error("No time stamp entry with this ID (timeStampID:" + timeStampID + ") exists!");
                    throw new TimeTrackingStateException("No time stamp entry with this ID (timeStampID:" + timeStampID + ") exists!");
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// deletes a specific time stamp
        /// </summary>
        /// <param name="timeStampID">the ID of the time stamp, which should be deleted</param>
        /// <param name="actionTyp">NettoZeitKorrekturTyp: Kein Korrektur Typ, AutoWorktime, Netto wird nicht addiert</param>
        public void DeleteTimeStamp(long timeStampID, NettoZeitKorrekturTyp actionTyp = NettoZeitKorrekturTyp.KeinKorrekturTyp)
        {
            // Deletion is soft: the row stays, and only IsDeleted is set, together with the
            // correction type. Queries here that filter isDeleted = 0 stop seeing the stamp, while
            // GetTimeStampByID, GetLastActivityTime and GetLastMinusOneStampOfUser still return
            // it. Calling again with the same ID just sets the same values again.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE TimeTable SET IsDeleted = 1, nettoZeitKorrekturTyp = @typ WHERE timestampID = @timestampID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timestampID", SqlDbType.BigInt) { Value = timeStampID });
                // actionTyp defaults to KeinKorrekturTyp, so a delete without it overwrites any
                // correction type the row had.
                command.Parameters.Add(new SqlParameter("typ", SqlDbType.Int) { Value = (int)actionTyp });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();

                    // invalidate cached user timestamps
                    if (DBCache.Instance != null && DBCache.Instance.LastStampOfUser != null && DBCache.Instance.LastStampOfUser.ID == timeStampID)
                    {
                        // The cache is reset only if the deleted stamp is the cached last stamp;
                        // deleting any other stamp leaves both flags untouched.
                        DBCache.Instance.IsLastStampOfUserFounded = false;
                        DBCache.Instance.IsLastCheckOfUserFounded = false;
                    }

                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// updates the comment value of a time stamp
        /// </summary>
        /// <param name="timeStampID">ID of the time stamp to be updated</param>
        /// <param name="comment">new comment value of the time stamp</param>
        public void UpdatePanelTimeStampComment(long timeStampID, string comment)
        {
            // Replaces the comment only. Unlike the time and delete updates, this method does not
            // touch DBCache, and an unknown ID changes nothing without raising an error.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE TimeTable SET Comment = @comment WHERE timestampID = @timestampID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timestampID", SqlDbType.BigInt) { Value = timeStampID });
                // A null comment is written as an empty string, never as NULL, so readers get an
                // empty string in both cases. The explicit size of 1024 is there because Prepare
                // needs a size for every variable-length parameter.
                command.Parameters.Add(new SqlParameter("comment", SqlDbType.NVarChar, 1024) { Value = comment ?? string.Empty });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves the last activity time stamp (that is, the value of the "lastActivity" field) value of a time stamp
        /// </summary>
        /// <param name="timeStampID">the ID of the time stamp</param>
        /// <returns>last activity time stamp</returns>
        public DateTimeOffset? GetLastActivityTime(long timeStampID)
        {
            // Reads the lastActivity column of one stamp without looking at isDeleted. A NULL
            // column gives null through the as-cast, while a missing row throws
            // TimeTrackingStateException, so callers can tell an unset value from an unknown ID.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT [lastActivity] FROM [TimeTable] WHERE timestampID = @timestampID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timestampID", SqlDbType.BigInt) { Value = timeStampID });
                command.Prepare();

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                        return dr["lastActivity"] as DateTimeOffset?;

                    AppLogManager.Error("No time stamp entry with this ID (timeStampID:" + timeStampID + ") exists!");
                    throw new TimeTrackingStateException("No time stamp entry with this ID (timeStampID:" + timeStampID + ") exists!");
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves a specific time type 
        /// </summary>
        /// <param name="typeID">the ID of the time type</param>
        /// <returns>The time type</returns>
        public TimeTableType GetTimeTypeByID(int typeID)
        {
            int nSelectedCultureLCID = CultureInfo.CurrentUICulture.LCID;

            // Reads one type with SELECT *, so every TimeTableType column is available to the
            // mapping and to LocalizeTypeName. The lookup is by exact ID and ignores isEnabled and
            // isVisible, so disabled or hidden types are returned too.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT * FROM TimeTableType WHERE timeTableTypeID = @typeID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("typeID", SqlDbType.Int) { Value = typeID });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    // A missing type throws DatabaseEntryNotFoundException, while the stamp
                    // lookups throw TimeTrackingStateException. Both are logged first and pass the
                    // SqlException catch unchanged.
                    if (!dr.Read())
                    {
                        AppLogManager.Error(string.Format("Time stamp type with ID {0} does not exist!", typeID));
                        throw new DatabaseEntryNotFoundException(string.Format("Time stamp type with ID {0} does not exist!", typeID));
                    }

                    // The reader's indexer falls back to a case-insensitive match, so the casing
                    // of names such as BackColor and ForeColor need not match the column names. A
                    // NULL colour becomes null through as int?.
                    var type = new TimeTableType
                    {
                        ID = (int)dr["timeTableTypeID"],
                        Name = (string)dr["timeTableType"],
                        IsAbsence = (bool)dr["isAbsence"],
                        IsOutOfOffice = (bool)dr["isOutOfOffice"],
                        IsEnabled = (bool)dr["isEnabled"],
                        IsVisible = (bool)dr["isVisible"],
                        IsCustom = (bool)dr["isCustom"],
                        BackColor = dr["BackColor"] as int?,
                        ForeColor = dr["ForeColor"] as int?,
                    };
                    LocalizeTypeName(dr, type, "timeTableType_DE");
                    return type;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves all time types
        /// </summary>
        /// <returns>Collection of time types</returns>
        public IEnumerable<TimeTableType> GetTimeTypes()
        {
            int nSelectedCultureLCID = CultureInfo.CurrentUICulture.LCID;

            // Returns every type, including disabled, hidden and custom ones, in the order the
            // server delivers them, since the query has no ORDER BY. An empty table gives an empty
            // list, never null, and each name passes through LocalizeTypeName.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT * FROM TimeTableType";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;

                try
                {
                    // The list is filled completely before it is returned, so the using block can
                    // close the reader's connection without affecting what the caller holds.
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableType> types = new List<TimeTableType>();
                    while (dr.Read())
                    {
                        var type = new TimeTableType
                        {
                            ID = (int)dr["timeTableTypeID"],
                            Name = (string)dr["timeTableType"],
                            IsAbsence = (bool)dr["isAbsence"],
                            IsOutOfOffice = (bool)dr["isOutOfOffice"],
                            IsEnabled = (bool)dr["isEnabled"],
                            IsVisible = (bool)dr["isVisible"],
                            IsCustom = (bool)dr["isCustom"],
                            BackColor = dr["BackColor"] as int?,
                            ForeColor = dr["ForeColor"] as int?,
                        };
                        LocalizeTypeName(dr, type, "timeTableType_DE");
                        types.Add(type);
                    }

                    return types;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves a specific time project 
        /// </summary>
        /// <param name="projectID">the ID of the time project</param>
        /// <returns>The time project</returns>
        public TimeTableProject GetTimeProjectByID(int projectID)
        {
            int nSelectedCultureLCID = CultureInfo.CurrentUICulture.LCID;

            // For projects, isAbsence, isOutOfOffice and isCustom are nullable and read with as
            // bool?, while isEnabled and isVisible must be non-NULL. Project names are not passed
            // through LocalizeTypeName, so Name is always the base column.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT * FROM TimeTableProject WHERE timeTableProjectID = @projectID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("projectID", SqlDbType.Int) { Value = projectID });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    // A missing project is logged and thrown as DatabaseEntryNotFoundException,
                    // the same contract as GetTimeTypeByID.
                    if (!dr.Read())
                    {
                        AppLogManager.Error(string.Format("Time stamp project with ID {0} does not exist!", projectID));
                        throw new DatabaseEntryNotFoundException(string.Format("Time stamp project with ID {0} does not exist!", projectID));
                    }

                    return new TimeTableProject
                    {
                        ID = (int)dr["timeTableProjectID"],
                        Name = (string)dr["timeTableProject"],
                        IsAbsence = dr["isAbsence"] as bool?,
                        IsOutOfOffice = dr["isOutOfOffice"] as bool?,
                        IsEnabled = (bool)dr["isEnabled"],
                        IsVisible = (bool)dr["isVisible"],
                        IsCustom = dr["isCustom"] as bool?,
                        BackColor = dr["BackColor"] as int?,
                        ForeColor = dr["ForeColor"] as int?,
                    };
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves all time projects
        /// </summary>
        /// <returns>Collection of time projects</returns>
        public IEnumerable<TimeTableProject> GetTimeProjects()
        {
            int nSelectedCultureLCID = CultureInfo.CurrentUICulture.LCID;

            // Uses the same mapping as GetTimeProjectByID for every row, with no filter and no
            // ORDER BY. An empty table yields an empty list.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT * FROM TimeTableProject";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableProject> projects = new List<TimeTableProject>();
                    while (dr.Read())
                        projects.Add(new TimeTableProject
                        {
                            ID = (int)dr["timeTableProjectID"],
                            Name = (string)dr["timeTableProject"],
                            IsAbsence = dr["isAbsence"] as bool?,
                            IsOutOfOffice = dr["isOutOfOffice"] as bool?,
                            IsEnabled = (bool)dr["isEnabled"],
                            IsVisible = (bool)dr["isVisible"],
                            IsCustom = dr["isCustom"] as bool?,
                            BackColor = dr["BackColor"] as int?,
                            ForeColor = dr["ForeColor"] as int?,
                        });

                    return projects;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves all time stamps in a specified period
        /// </summary>
        /// <param name="userId">the ID of the user</param>
        /// <param name="startDate">the start date of the period</param>
        /// <param name="endDate">the end date of the period</param>
        /// <returns>Collection of time stamps</returns>
        public IEnumerable<TimeTableEntry> GetTimeStampsInPeriod(long userId, DateTimeOffset startDate, DateTimeOffset endDate)
        {
            // Widens the period to whole days through DateTimeUtil, then returns the user's
            // non-deleted stamps of every type, newest first. Example: a startDate at 14:00 on day
            // A and an endDate at 09:00 on day C become the start of day A and the end of day C,
            // so the stamps of days A, B and C are included, subject to the strict comparisons in
            // the query.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // Konvertiere das Startdatum und Enddatum auf den Beginn und das Ende des Tages im korrekten Offset
                DateTimeOffset startOfDay = DateTimeUtil.GetStartOfDateWithOffset(startDate);
                DateTimeOffset endOfDay = DateTimeUtil.GetEndOfDateWithOffset(endDate);

                // The WHERE uses strict > and < against the day bounds, so a stamp lying exactly
                // on either bound is left out. ORDER BY timeStamp desc puts the latest stamp
                // first.
                const string query = @"SELECT 
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
 WHERE userID = @userID AND timeStamp > @START_DATE AND timeStamp < @ENDA_DATE AND isDeleted = 0 ORDER BY timeStamp desc";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = userId });
                // ENDA_DATE is the name this query text uses, and a parameter name must match its
                // placeholder exactly, apart from the @ prefix.
                command.Parameters.Add(new SqlParameter("START_DATE", SqlDbType.DateTimeOffset, 7) { Value = startOfDay });
                command.Parameters.Add(new SqlParameter("ENDA_DATE", SqlDbType.DateTimeOffset, 7) { Value = endOfDay });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableEntry> entries = new List<TimeTableEntry>();
                    // Each row builds its own TimeTableType and TimeTableProject objects, so
                    // entries sharing a type or project do not share those objects. This reader
                    // also maps AutoWorktime.
                    while (dr.Read())
                    {
                        var entry = new TimeTableEntry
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
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull(),
                        };
                        LocalizeTypeName(dr, entry.Type, "type_timeTableType_DE");
                        entries.Add(entry);
                    }

                    return entries;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        /// <summary>
        /// retrieves all time stamps that constitute valid time tracking ranges (from "start tracking" to "end tracking" entries)
        /// </summary>
        /// <param name="userId">the ID of the user</param>
        /// <param name="startDate">the start of the period</param>
        /// <param name="endDate">the end of the period</param>
        /// <returns>Collection of time stamps</returns>
        public IEnumerable<TimeTableEntry> GetTimeStampsForDayRangePairs(long userId, DateTimeOffset startDate, DateTimeOffset endDate)
        {
            // Returns every non-deleted stamp of the user, of any type, between two bounds chosen
            // so that complete type-0 start–end pairs are covered, in ascending time order. The
            // lower bound is the first type-0 start at or after startDate. The upper bound is the
            // last type-0 end whose own start lies at or before endDate, so it can lie after
            // endDate when a shift crosses it.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // Example: startDate Monday 00:00 and endDate Monday 23:59, with type-0 stamps
                // start 08:00, end 17:00, start 22:00 and end Tuesday 02:00. fse gives 08:00. For
                // each end, cse finds the nearest start at or before it: 08:00 for the 17:00 end
                // and 22:00 for the Tuesday end. Both starts lie before endDate, so lee takes the
                // later end, Tuesday 02:00. Every stamp from Monday 08:00 to Tuesday 02:00 is
                // returned, including stamps of other types in between.
                const string query = @"SELECT 
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
WHERE
([TimeTable].[timeStamp] BETWEEN ((
    SELECT TOP (1) [fse].[timeStamp]
    FROM [TimeTable] AS [fse]
    WHERE ([fse].[timeStamp] >= @startTime) AND ([fse].[isStart] = 1) AND ([fse].[timeTableTypeID] = 0) AND ([fse].[isDeleted] = 0) AND ([fse].[userID] = @userID)
    ORDER BY [fse].[timeStamp]
    )) AND ((
    SELECT TOP (1) [lee].[timeStamp]
    FROM [TimeTable] AS [lee]
    WHERE (((
        SELECT TOP (1) [cse].[timeStamp]
        FROM [TimeTable] AS [cse]
        WHERE ([cse].[timeStamp] <= [lee].[timeStamp]) AND ([cse].[isStart] = 1) AND ([cse].[timeTableTypeID] = 0) AND ([cse].[isDeleted] = 0) AND ([cse].[userID] = @userID)
        ORDER BY [cse].[timeStamp] DESC
        )) <= @endTime) AND ([lee].[isStart] = 0) AND ([lee].[timeTableTypeID] = 0) AND ([lee].[isDeleted] = 0) AND ([lee].[userID] = @userID)
    ORDER BY [lee].[timeStamp] DESC
    ))) AND  ([TimeTable].[isDeleted] = 0) AND userID = @userID ORDER BY timeStamp";

                // If the user has no type-0 start at or after startDate, or no end qualifies for
                // the upper bound, that subquery yields NULL. BETWEEN with NULL is never true, so
                // the method returns an empty list. BETWEEN is inclusive, so both bound stamps
                // belong to the result.
                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = userId });
                // startDate and endDate are bound as given, without the day widening that
                // GetTimeStampsInPeriod applies.
                command.Parameters.Add(new SqlParameter("startTime", SqlDbType.DateTimeOffset, 7) { Value = startDate });
                command.Parameters.Add(new SqlParameter("endTime", SqlDbType.DateTimeOffset, 7) { Value = endDate });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableEntry> entries = new List<TimeTableEntry>();
                    // The mapping matches GetTimeStampsInPeriod, including AutoWorktime, and each
                    // row's type name is localized separately.
                    while (dr.Read())
                    {
                        var entry = new TimeTableEntry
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
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull(),
                        };
                        LocalizeTypeName(dr, entry.Type, "type_timeTableType_DE");
                        entries.Add(entry);
                    }

                    return entries;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
            }
        }

        public static AppGeretTyp ToAppGeretTyp(object input, AppGeretTyp defaultValue)
        {
            // Converts a database value to AppGeretTyp by name. Enum.TryParse is case-sensitive
            // here and also accepts numeric strings, returning that number as the enum value. The
            // catch, and so defaultValue, applies only when something throws, chiefly the string
            // cast of a non-string such as DBNull. An unparsable string or a null reference does
            // not throw and returns whatever TryParse left in result, which is the enum's zero
            // value.
            try
            {
                AppGeretTyp result;
                Enum.TryParse((string)input, out result);
                return result;
            }
            catch (Exception)
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// retrieves the collection of actions belonging to a time stamp
        /// </summary>
        /// <param name="timeStampID">the ID of the time stamp</param>
        /// <returns>Collection of time stamp actions</returns>
        public IEnumerable<TimeTableAction> GetActionHistoryOfTimeStamp(long timeStampID)
        {
            // Returns every action recorded for one stamp, oldest first by actionDateTime, with
            // the stamp owner's user ID added as targetUserID through the join. A stamp without
            // actions gives an empty list, and so does an ID with no TimeTable row, because of the
            // INNER JOIN. Deleted stamps keep their history here, since the join does not look at
            // isDeleted.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT [TimeTableActions].*, [TimeTable].[UserID] AS targetUserID
                            FROM [TimeTableActions]
                            INNER JOIN [TimeTable] ON [TimeTable].[timestampID] = [TimeTableActions].[timestampID]
                            WHERE [TimeTableActions].[timestampID] = @timestampID order by actionDateTime";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timestampID", SqlDbType.BigInt) { Value = timeStampID });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableAction> entries = new List<TimeTableAction>();
                    // The same action mapping appears in GetTimeTableActionByID and
                    // GetAllPendingTimeTableActions. actionDecidedUserID is cast directly and must
                    // be non-NULL even for undecided actions, while actionDecidedDateTime may be
                    // NULL. Text source fields become null on DBNull, sourceGeretTyp goes through
                    // ToAppGeretTyp, and sourceIP goes through ToLongOrDefault with 0.
                    while (dr.Read())
                        entries.Add(new TimeTableAction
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
                            SourceApplicationInfo = dr["sourceApplication"] != DBNull.Value ? (string)dr["sourceApplication"] : null,
                            SourceIpaddress = dr["sourceIpAddress"] != DBNull.Value ? (string)dr["sourceIpAddress"] : null,
                            SourceDeviceName = dr["sourceDeviceName"] != DBNull.Value ? (string)dr["sourceDeviceName"] : null,
                            SourceGeretTyp = ToAppGeretTyp(dr["sourceGeretTyp"], AppGeretTyp.Undefined),
                            SourceIPData = dr["sourceIP"].ToLongOrDefault(0),
                            Comment = dr["comment"] != DBNull.Value ? dr["comment"].ToString() : null,
                        });

                    return entries;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    // Close inside the using block closes the connection at once, and the later
                    // Dispose from using does nothing more on a closed connection.
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// inserts a new time type
        /// </summary>
        /// <param name="timeStampType">the time type to insert</param>
        public void InsertTimeType(TimeTableType timeStampType)
        {
            // Inserts a row from the object's flags, name and colours. The database assigns the
            // ID, which is not read back, so timeStampType.ID keeps whatever value it had.
            // Unlisted columns such as timeTableType_DE, syncExchange and sendMail get whatever
            // the table supplies; if the _DE column ends up NULL, LocalizeTypeName keeps the base
            // name.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                string query = @"INSERT INTO TimeTableType (isAbsence, isOutOfOffice, isEnabled, isVisible, isCustom, timeTableType, foreColor, backColor)" + Environment.NewLine +
                                     @"VALUES (@isAbsence, @isOutOfOffice, @isEnabled, @isVisible, @isCustom, @timeTableType, @foreColor, @backColor)";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("isAbsence", SqlDbType.Bit) { Value = timeStampType.IsAbsence });
                command.Parameters.Add(new SqlParameter("isOutOfOffice", SqlDbType.Bit) { Value = timeStampType.IsOutOfOffice });
                command.Parameters.Add(new SqlParameter("isEnabled", SqlDbType.Bit) { Value = timeStampType.IsEnabled });
                command.Parameters.Add(new SqlParameter("isVisible", SqlDbType.Bit) { Value = timeStampType.IsVisible });
                command.Parameters.Add(new SqlParameter("isCustom", SqlDbType.Bit) { Value = timeStampType.IsCustom });
                // The name parameter is sized at 100 characters, because Prepare needs a size for
                // an NVarChar parameter.
                command.Parameters.Add(new SqlParameter("timeTableType", SqlDbType.NVarChar, 100) { Value = timeStampType.Name });
                // A null colour goes through SqlUtil.ConvertToDbNull and is stored as NULL.
                command.Parameters.Add(new SqlParameter("foreColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampType.ForeColor) });
                command.Parameters.Add(new SqlParameter("backColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampType.BackColor) });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates a time type
        /// </summary>
        /// <param name="timeStampType">the time type to update</param>
        public void UpdateTimeType(TimeTableType timeStampType)
        {
            // Rewrites all listed fields of the type with the given ID and leaves the _DE name,
            // syncExchange and sendMail untouched. An unknown ID updates nothing and raises no
            // error.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE TimeTableType SET isAbsence = @isAbsence, isOutOfOffice = @isOutOfOffice, isEnabled = @isEnabled, isVisible = @isVisible, isCustom = @isCustom, timeTableType = @timeTableType, foreColor = @foreColor, backColor = @backColor WHERE timeTableTypeID = @typeID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("isAbsence", SqlDbType.Bit) { Value = timeStampType.IsAbsence });
                command.Parameters.Add(new SqlParameter("isOutOfOffice", SqlDbType.Bit) { Value = timeStampType.IsOutOfOffice });
                command.Parameters.Add(new SqlParameter("isEnabled", SqlDbType.Bit) { Value = timeStampType.IsEnabled });
                command.Parameters.Add(new SqlParameter("isVisible", SqlDbType.Bit) { Value = timeStampType.IsVisible });
                command.Parameters.Add(new SqlParameter("isCustom", SqlDbType.Bit) { Value = timeStampType.IsCustom });
                command.Parameters.Add(new SqlParameter("timeTableType", SqlDbType.NVarChar, 100) { Value = timeStampType.Name });
                command.Parameters.Add(new SqlParameter("foreColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampType.ForeColor) });
                command.Parameters.Add(new SqlParameter("backColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampType.BackColor) });
                command.Parameters.Add(new SqlParameter("typeID", SqlDbType.Int) { Value = timeStampType.ID });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                    // Both DBCache found flags are reset after any type update, whichever type
                    // changed, because cached stamps carry the type name, colours and flags as
                    // they were read.
                    DBCache.Instance.IsLastStampOfUserFounded = false;
                    DBCache.Instance.IsLastCheckOfUserFounded = false;

                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// deletes a time type
        /// </summary>
        /// <param name="timeStampType">the time type to delete</param>
        /// <returns>true if the deletion was successful, false otherwise</returns>
        public bool DeleteTimeType(TimeTableType timeStampType)
        {
            // Removes the type row for good, unlike the soft delete of stamps. The result is true
            // whenever the statement ran, even if no row had that ID. A failing statement rethrows
            // its SqlException, so a caller sees either true or an exception.
            bool result = false;
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"DELETE FROM TimeTableType WHERE timeTableTypeID = @typeID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("typeID", SqlDbType.Int) { Value = timeStampType.ID });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                    result = true;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
            return result;
        }

        /// <summary>
        /// inserts a new time project
        /// </summary>
        /// <param name="timeStampProject">the time project to insert</param>
        public void InsertTimeProject(TimeTableProject timeStampProject)
        {
            // Follows the pattern of InsertTimeType for TimeTableProject: the new ID is not read
            // back, and unlisted columns such as timeTableProject_DE, syncExchange and sendMail
            // are left to the table.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                string query = @"INSERT INTO TimeTableProject (isAbsence, isOutOfOffice, isEnabled, isVisible, isCustom, timeTableProject, foreColor, backColor)" + Environment.NewLine +
                                     @"VALUES (@isAbsence, @isOutOfOffice, @isEnabled, @isVisible, @isCustom, @timeTableProject, @foreColor, @backColor)";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                // For projects, isAbsence, isOutOfOffice and isCustom are nullable and go through
                // SqlUtil.ConvertToDbNull, as do the colours.
                command.Parameters.Add(new SqlParameter("isAbsence", SqlDbType.Bit) { Value = SqlUtil.ConvertToDbNull(timeStampProject.IsAbsence) });
                command.Parameters.Add(new SqlParameter("isOutOfOffice", SqlDbType.Bit) { Value = SqlUtil.ConvertToDbNull(timeStampProject.IsOutOfOffice) });
                command.Parameters.Add(new SqlParameter("isEnabled", SqlDbType.Bit) { Value = timeStampProject.IsEnabled });
                command.Parameters.Add(new SqlParameter("isVisible", SqlDbType.Bit) { Value = timeStampProject.IsVisible });
                command.Parameters.Add(new SqlParameter("isCustom", SqlDbType.Bit) { Value = SqlUtil.ConvertToDbNull(timeStampProject.IsCustom) });
                command.Parameters.Add(new SqlParameter("timeTableProject", SqlDbType.NVarChar, 100) { Value = timeStampProject.Name });
                command.Parameters.Add(new SqlParameter("foreColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampProject.ForeColor) });
                command.Parameters.Add(new SqlParameter("backColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampProject.BackColor) });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates a time project
        /// </summary>
        /// <param name="timeStampProject">the time project to update</param>
        public void UpdateTimeProject(TimeTableProject timeStampProject)
        {
            // Rewrites all listed fields of the project with the given ID and stores null flags
            // and colours as NULL. Both DBCache found flags are reset afterwards, since cached
            // stamps hold the project data as it was read.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE TimeTableProject SET isAbsence = @isAbsence, isOutOfOffice = @isOutOfOffice, isEnabled = @isEnabled, isVisible = @isVisible, isCustom = @isCustom, timeTableProject = @timeTableProject, foreColor = @foreColor, backColor = @backColor WHERE timeTableProjectID = @projectID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("isAbsence", SqlDbType.Bit) { Value = SqlUtil.ConvertToDbNull(timeStampProject.IsAbsence) });
                command.Parameters.Add(new SqlParameter("isOutOfOffice", SqlDbType.Bit) { Value = SqlUtil.ConvertToDbNull(timeStampProject.IsOutOfOffice) });
                command.Parameters.Add(new SqlParameter("isEnabled", SqlDbType.Bit) { Value = timeStampProject.IsEnabled });
                command.Parameters.Add(new SqlParameter("isVisible", SqlDbType.Bit) { Value = timeStampProject.IsVisible });
                command.Parameters.Add(new SqlParameter("isCustom", SqlDbType.Bit) { Value = SqlUtil.ConvertToDbNull(timeStampProject.IsCustom) });
                command.Parameters.Add(new SqlParameter("timeTableProject", SqlDbType.NVarChar, 100) { Value = timeStampProject.Name });
                command.Parameters.Add(new SqlParameter("foreColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampProject.ForeColor) });
                command.Parameters.Add(new SqlParameter("backColor", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(timeStampProject.BackColor) });
                command.Parameters.Add(new SqlParameter("projectID", SqlDbType.Int) { Value = timeStampProject.ID });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                    DBCache.Instance.IsLastStampOfUserFounded = false;
                    DBCache.Instance.IsLastCheckOfUserFounded = false;

                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// deletes a time project
        /// </summary>
        /// <param name="timeStampProject">the time project to delete</param>
        /// <returns>true if the deletion was successful, false otherwise</returns>
        public bool DeleteTimeProject(TimeTableProject timeStampProject)
        {
            // A hard delete with the same true-or-exception contract as DeleteTimeType.
            // GetDBUserState joins the running project with an INNER JOIN, so if a project still
            // set as some user's runningProject is deleted, that user's state then reads as null.
            bool result = false;
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"DELETE FROM TimeTableProject WHERE timeTableProjectID = @projectID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("projectID", SqlDbType.Int) { Value = timeStampProject.ID });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                    result = true;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
            return result;
        }

        /// <summary>
        /// retrieves the time stamp ID where the "running project" setting was last changed for this user
        /// </summary>
        /// <param name="userId">the ID of the user</param>
        /// <returns>Time stamp ID if one exists, null otherwise</returns>
        public long? GetLastStartProjektStamp(long userId)
        {
            // Returns the ID of the user's newest non-deleted stamp whose project equals the
            // runningProject in TimeTableUserState. Joining on both projectID and userID limits
            // matches to this user's own state row. With no state row, or no stamp on that
            // project, the result is null.
            long? res = null;
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                try
                {
                    conn.Open();

                    const string query = @"SELECT TOP 1 TimeTable.timestampID FROM TimeTable INNER JOIN TimeTableUserState AS ttt ON TimeTable.projectID = ttt.runningProject AND ttt.userID = TimeTable.userID WHERE TimeTable.isDeleted = 0 AND TimeTable.userID = @userID ORDER BY timeStamp DESC";

                    SqlCommand command = new SqlCommand(query, conn);
                    command.CommandTimeout = MyCommandTimeout;
                    command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = userId });

                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                    {
                        // The (long) cast requires a non-NULL timestampID. The first row is the
                        // newest because of ORDER BY timeStamp DESC.
                        res = (long)dr["timestampID"];
                        return res;
                    }
                    return default(long?);
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves the time stamp ID where the last projectstamp from given datetime was set for this user
        /// </summary>
        /// <param name="userId">the ID of the user</param>
        /// <param name="datetime">the Datetime to find out last projectstamp</param>
        /// <returns>Time stamp ID if one exists, null otherwise</returns>
        public long? GetOpenProjektStamp(long userId, DateTime datetime)
        {
            // Returns null when the user has no non-deleted stamp on the running project at or
            // before datetime; a later stamp on that project does not count.
            long? res = null;
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                try
                {
                    conn.Open();

                    // The query is that of GetLastStartProjektStamp, limited to stamps at or
                    // before the given time.
                    const string query = @"SELECT TOP 1 TimeTable.timestampID FROM TimeTable INNER JOIN TimeTableUserState AS ttt ON TimeTable.projectID = ttt.runningProject AND ttt.userID = TimeTable.userID WHERE TimeTable.isDeleted = 0 AND TimeTable.userID = @userID AND TimeTable.timeStamp <= @datetime ORDER BY timeStamp DESC";

                    SqlCommand command = new SqlCommand(query, conn);
                    command.CommandTimeout = MyCommandTimeout;
                    command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = userId });
                    // new DateTimeOffset(DateTime) takes its offset from the value's Kind: zero
                    // for Utc, and the local zone's offset for Local and Unspecified. Example: an
                    // Unspecified 10:00 on a machine at UTC+2 becomes 10:00 +02:00, which is 08:00
                    // UTC, before being compared with the stored offsets.
                    command.Parameters.Add(new SqlParameter("datetime", SqlDbType.DateTimeOffset, 7) { Value = new DateTimeOffset(datetime) });

                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                    {
                        res = (long)dr["timestampID"];
                        return res;
                    }
                    return default(long?);
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves the ID of the last check in or check out time stamp of this user
        /// </summary>
        /// <param name="userId">the ID of the user</param>
        /// <param name="isStart">1 for the last check in, 0 for the last check out</param>
        /// <returns>Time stamp ID if one exists, null otherwise</returns>
        public long? GetLastCheckInStamp(long userId, int isStart = 0)
        {
            // Returns the ID of the user's newest non-deleted type-0 stamp with the requested
            // isStart. The default of 0 selects ends despite the method name, so a caller who
            // wants the last start must pass 1.
            long? res = null;
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                try
                {
                    conn.Open();

                    const string query = @"SELECT TOP 1 TimeTable.timestampID FROM TimeTable WHERE TimeTable.isDeleted = 0 AND TimeTable.userID = @userID AND timeTableTypeID = 0 AND isStart = @isStart ORDER BY timeStamp DESC";

                    SqlCommand command = new SqlCommand(query, conn);
                    command.CommandTimeout = MyCommandTimeout;
                    command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = userId });
                    // isStart is bound as Int against the bit column, so SQL Server compares the
                    // bit as an integer: 1 and 0 match, and any other number matches no row and
                    // yields null.
                    command.Parameters.Add(new SqlParameter("isStart", SqlDbType.Int) { Value = isStart });

                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                    {
                        res = (long)dr["timestampID"];
                        return res;
                    }
                    return default(long?);
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }


        /// <summary>
        /// retrieves the last time status of a user
        /// </summary>
        /// <param name="user">the user whose latest change date is to be retrieved</param>
        public TimeTableEntry GetLastCheckOfUser(User user)
        {
            // Looks up the user's newest non-deleted type-0 stamp inside a two-day window and
            // records the outcome in DBCache. A found entry, or null, goes into LastCheckOfUser
            // with IsLastCheckOfUserFounded set to true, while a SqlException sets the flag to
            // false. The flag therefore means a lookup completed, even one that found nothing.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                try
                {
                    conn.Open();

const string query = @"SELECT TOP 1 
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
WHERE ([TimeTable].[isDeleted] = 0) AND userID = @userID AND ttt.timeTableTypeID = 0 AND timeStamp < @NOW AND timeStamp > @MAX_ALT ORDER BY timeStamp DESC";

                    SqlCommand command = new SqlCommand(query, conn);
                    command.CommandTimeout = MyCommandTimeout;
                    command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = user.ID });
                    // The upper bound is DateTimeUtil.GetEndOfDay of now, and the lower bound is
                    // that same value minus two days; both comparisons are strict. If GetEndOfDay
                    // yields the end of day D, the lower bound is the end of day D-2, so stamps of
                    // days D-1 and D qualify, and a user whose last check is older gets null.
                    command.Parameters.Add(new SqlParameter("@NOW", SqlDbType.DateTimeOffset) { Value = DateTimeUtil.GetEndOfDay(DateTimeOffset.Now) });
                    command.Parameters.Add(new SqlParameter("@MAX_ALT", SqlDbType.DateTimeOffset) { Value = DateTimeUtil.GetEndOfDay(DateTimeOffset.Now).AddDays(-2) });

                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                    {
                        var Item = new TimeTableEntry()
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
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull(),
                        };
                        LocalizeTypeName(dr, Item.Type, "type_timeTableType_DE");

                        // The cache keeps the very object that is returned, so any change a caller
                        // makes to it is visible through DBCache.Instance.LastCheckOfUser.
                        DBCache.Instance.LastCheckOfUser = Item;
                        DBCache.Instance.IsLastCheckOfUserFounded = true;

                        return Item;
                    }

                    // No row is also a completed lookup: the cache stores null with the flag set
                    // to true, which separates "no check in the window" from "not looked up".
                    DBCache.Instance.LastCheckOfUser = null;
                    DBCache.Instance.IsLastCheckOfUserFounded = true;
                    return null; // no item
                }
                catch (SqlException oEX)
                {
                    // On a SqlException the flag is reset, but LastCheckOfUser keeps its previous
                    // value. Because conn.Open sits inside this try, a failed connect resets the
                    // flag too.
                    DBCache.Instance.IsLastCheckOfUserFounded = false;
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves the last time status of a user
        /// </summary>
        /// <param name="user">the user whose latest change date is to be retrieved</param>
        public TimeTableEntry GetLastStampOfUser(User user, DateTimeOffset? date = null)
        {
            // Works like GetLastCheckOfUser, but over stamps of every type and with the window
            // anchored on date instead of always on now. Passing no date uses now and sets
            // isCacheUser, which changes how a miss is cached.
            DateTime start = DateTime.Now;
            bool isCacheUser = false;
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                try
                {
                    // date is substituted before the connection opens, so both window bounds are
                    // derived from one and the same instant.
                    if (date == null)
                    {
                        date = DateTimeOffset.Now;
                        isCacheUser = true;
                    }
                    conn.Open();

                    const string query = @"SELECT TOP 1 
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
WHERE ([TimeTable].[isDeleted] = 0) AND userID = @userID AND timeStamp < @NOW AND timeStamp > @MAX_ALT ORDER BY timeStamp DESC";

                    SqlCommand command = new SqlCommand(query, conn);
                    command.CommandTimeout = MyCommandTimeout;
                    command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = user.ID });
                    // The window lies strictly below DateTimeUtil.GetEndOfDay(date) and strictly
                    // above that value minus two days, so a past date finds the newest stamp as of
                    // that day's end.
                    command.Parameters.Add(new SqlParameter("@NOW", SqlDbType.DateTimeOffset) { Value = DateTimeUtil.GetEndOfDay(date.Value) });
                    command.Parameters.Add(new SqlParameter("@MAX_ALT", SqlDbType.DateTimeOffset) { Value = DateTimeUtil.GetEndOfDay(date.Value).AddDays(-2) });

                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                    {
                        // This is the only mapping in this class that fills TimeTableTypeID,
                        // through ToLongOrDefault, in addition to Type.ID.
                        var Item = new TimeTableEntry()
                        {
                            ID = (long)dr["timestampID"],
                            TimeTableTypeID = dr["timeTableTypeID"].ToLongOrDefault(),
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
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull(),
                        };
                        LocalizeTypeName(dr, Item.Type, "type_timeTableType_DE");

                        // Every found row is cached, whether or not date was passed, so a lookup
                        // for a past date replaces the cached last stamp with that day's entry.
                        DBCache.Instance.LastStampOfUser = Item;
                        DBCache.Instance.IsLastStampOfUserFounded = true;

                        double diff = (DateTime.Now - start).TotalMilliseconds;

                        return Item;
                    }

                    // A miss changes the cache only when date was passed. A call without date that
                    // finds nothing leaves LastStampOfUser and its flag as they were.
                    if (!isCacheUser)
                    {
                        DBCache.Instance.LastStampOfUser = null;
                        DBCache.Instance.IsLastStampOfUserFounded = true;
                    }
                    return null; // no item
                }
                catch (SqlException oEX)
                {
                    // Any SqlException, including one from conn.Open inside this try, clears the
                    // found flag, while LastStampOfUser keeps its value.
                    DBCache.Instance.IsLastStampOfUserFounded = false;
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves the last time status of a user
        /// </summary>
        /// <param name="user">the user whose latest change date is to be retrieved</param>
        public TimeTableEntry GetLastMinusOneStampOfUser(User user)
        {
            // Returns the user's second-newest stamp before the current instant by reading the two
            // newest rows and discarding the first. The query has no isDeleted filter and no lower
            // time bound, so deleted stamps take part in the ranking.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                try
                {
                    conn.Open();

                    const string query = @"SELECT TOP 2 
[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
 FROM [TimeTable] 
INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] 
INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]
 WHERE userID = @userID AND timeStamp < @NOW  ORDER BY timeStamp DESC";

                    SqlCommand command = new SqlCommand(query, conn);
                    command.CommandTimeout = MyCommandTimeout;
                    command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = user.ID });
                    command.Parameters.Add(new SqlParameter("@NOW", SqlDbType.DateTimeOffset) { Value = DateTimeOffset.Now });

                    SqlDataReader dr = command.ExecuteReader();

                    // The first Read moves past the newest row, and its result is ignored. With
                    // two rows, the second Read lands on the one before; with one or no rows it
                    // returns false and the method returns null.
                    dr.Read();

                    if (dr.Read())
                    {
                        var Item = new TimeTableEntry()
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
                            IsMehrMaxArtbeitZeit = dr["isMehrArtbeit"].ToBoolOrNull(),
                        };
                        LocalizeTypeName(dr, Item.Type, "type_timeTableType_DE");

                        return Item;
                    }

                    return null; // no item
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves the latest state of the time tracking DB for a specific user
        /// </summary>
        /// <param name="user">the user whose DB state is to be retrieved</param>
        public DBUserState GetDBUserState(User user)
        {
            // Reads the user's TimeTableUserState row with its running project and, if set, the
            // type that pauses it. Because of the INNER JOIN on runningProject, a row whose
            // project ID has no TimeTableProject row is not found and null is returned, the same
            // as for a user without a state row. The LEFT JOIN lets pausedType be NULL or
            // unmatched.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                try
                {
                    conn.Open();

                    const string query = @"SELECT  [TimeTableUserState].[userID], [TimeTableUserState].[isPaused],
[TimeTableUserState].[currentKundeID],
ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,
ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor
FROM [TimeTableUserState]
	INNER JOIN [TimeTableProject] AS ttp ON [TimeTableUserState].runningProject = ttp.timeTableProjectID
	LEFT OUTER JOIN [TimeTableType] AS ttt ON [TimeTableUserState].pausedType = ttt.timeTableTypeID WHERE userID = @userID";

                    SqlCommand command = new SqlCommand(query, conn);
                    command.CommandTimeout = MyCommandTimeout;
                    command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = user.ID });

                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                    {
                        // typeID is null when the LEFT JOIN found no type. InterruptedType is then
                        // null and the other type_ columns, which are NULL, are never cast.
                        // currentKundeID is cast directly and must be non-NULL.
                        var typeID = (dr["type_timeTableTypeID"] as int?);
                        return new DBUserState()
                        {
                            IsPauseInterrupted = (bool)dr["isPaused"],
                            InterruptedType = typeID.HasValue ? new TimeTableType
                            {
                                ID = typeID.Value,
                                Name = (string)dr["type_timeTableType"],
                                IsAbsence = (bool)dr["type_isAbsence"],
                                IsOutOfOffice = (bool)dr["type_isOutOfOffice"],
                                IsEnabled = (bool)dr["type_isEnabled"],
                                IsVisible = (bool)dr["type_isVisible"],
                                IsCustom = (bool)dr["type_isCustom"],
                                BackColor = dr["type_backColor"] as int?,
                                ForeColor = dr["type_foreColor"] as int?,
                            } : null,
                            RunningProject = new TimeTableProject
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
                            CurrentKundeID = (long)dr["currentKundeID"],
                        };
                    }

                    return null; // no item
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates the running project of a user
        /// </summary>
        /// <param name="user">the user whose running project is to be changed</param>
        /// <param name="project">the new running project</param>
        public void UpdateRunningProject(User user, TimeTableProject project)
        {
            // Upserts the user's state row. An existing row gets the new runningProject; otherwise
            // a row is inserted with isPaused 0, pausedType 0 and currentKundeID 0. A null project
            // stores 0.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"if EXISTS (SELECT * FROM [dbo].[TimeTableUserState] WHERE [userID] = @userID)
                UPDATE [dbo].[TimeTableUserState] SET [runningProject] = @projectID WHERE [userID] = @userID
                else
                INSERT INTO [dbo].[TimeTableUserState] ([userID], [runningProject], [isPaused], [pausedType], [currentKundeID])
                VALUES	(@userID, @projectID, 0, 0, 0)";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = user.ID });
                command.Parameters.Add(new SqlParameter("projectID", SqlDbType.Int) { Value = project?.ID ?? 0 });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();

                    // Both DBCache found flags are reset after every running-project change,
                    // whether the row was updated or inserted.
                    DBCache.Instance.IsLastStampOfUserFounded = false;
                    DBCache.Instance.IsLastCheckOfUserFounded = false;

                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates the current customer ID of a user
        /// </summary>
        /// <param name="user">the user whose current customer ID is to be changed</param>
        /// <param name="kundeID">the new current customer ID</param>
        public void UpdateCurrentKundeID(User user, long kundeID)
        {
            // Applies the same upsert pattern to currentKundeID; a newly inserted row gets
            // runningProject 0, isPaused 0 and pausedType 0. This method does not touch DBCache.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"if EXISTS (SELECT * FROM [dbo].[TimeTableUserState] WHERE [userID] = @userID)
                UPDATE [dbo].[TimeTableUserState] SET [currentKundeID] = @kundeID WHERE [userID] = @userID
                else
                INSERT INTO [dbo].[TimeTableUserState] ([userID], [runningProject], [isPaused], [pausedType], [currentKundeID])
                VALUES	(@userID, 0, 0, 0, @kundeID)";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = user.ID });
                command.Parameters.Add(new SqlParameter("kundeID", SqlDbType.BigInt) { Value = kundeID });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates the paused state of a user
        /// </summary>
        /// <param name="user">the user whose paused state is to be updated</param>
        /// <param name="isPaused">wether the user state is paused</param>
        /// <param name="type">the type (can be null) through which the state is paused -- only of interest when the user state is paused</param>
        public void UpdatePausedState(User user, bool isPaused, TimeTableType type)
        {
            // Upserts isPaused and pausedType together, and the type is written as given even when
            // isPaused is false. The INSERT branch lists no currentKundeID, so that column takes
            // whatever the table supplies. A null type stores NULL through
            // ConvertToDbNull(type?.ID), and GetDBUserState then reports no InterruptedType.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"if EXISTS (SELECT * FROM [dbo].[TimeTableUserState] WHERE [userID] = @userID)
                UPDATE [dbo].[TimeTableUserState] SET [isPaused] = @isPaused, [pausedType] = @typeID WHERE [userID] = @userID
                else
                INSERT INTO [dbo].[TimeTableUserState] ([userID], [runningProject], [isPaused], [pausedType])
                VALUES	(@userID, 0, @isPaused, @typeID)";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("userID", SqlDbType.BigInt) { Value = user.ID });
                command.Parameters.Add(new SqlParameter("isPaused", SqlDbType.Bit) { Value = isPaused });
                command.Parameters.Add(new SqlParameter("typeID", SqlDbType.Int) { Value = SqlUtil.ConvertToDbNull(type?.ID) });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                    DBCache.Instance.IsLastStampOfUserFounded = false;
                    DBCache.Instance.IsLastCheckOfUserFounded = false;

                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves a specific time stamp actions 
        /// </summary>
        /// <param name="timeTableActionID">the ID of the time stamp action</param>
        /// <returns>The time stamp action</returns>
        public TimeTableAction GetTimeTableActionByID(long timeTableActionID)
        {
            // Loads one action, with the owner of its stamp as targetUserID. Because of the INNER
            // JOIN, an action whose stamp row is gone counts as missing; a missing action is
            // logged and thrown as TimeTrackingStateException.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT [TimeTableActions].*, [TimeTable].[UserID] AS targetUserID
FROM [TimeTableActions]
INNER JOIN [TimeTable] ON [TimeTable].[timestampID] = [TimeTableActions].[timestampID]
WHERE [TimeTableActions].[timeTableActionID] = @timeTableActionID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timeTableActionID", SqlDbType.BigInt) { Value = timeTableActionID });

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    if (dr.Read())
                        return new TimeTableAction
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
                            SourceApplicationInfo = dr["sourceApplication"] != DBNull.Value ? (string)dr["sourceApplication"] : null,
                            SourceIpaddress = dr["sourceIpAddress"] != DBNull.Value ? (string)dr["sourceIpAddress"] : null,
                            SourceDeviceName = dr["sourceDeviceName"] != DBNull.Value ? (string)dr["sourceDeviceName"] : null,
                            SourceGeretTyp = ToAppGeretTyp(dr["sourceGeretTyp"], AppGeretTyp.Undefined),
                            SourceIPData = dr["sourceIP"].ToLongOrDefault(0),
                            Comment = dr["comment"] != DBNull.Value ? dr["comment"].ToString() : null,
                        };

                    AppLogManager.Error("No time stamp entry with this ID (timeTableActionID:" + timeTableActionID + ") exists!");
                    throw new TimeTrackingStateException("No time stamp entry with this ID (timeTableActionID:" + timeTableActionID + ") exists!");
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// submits a decision on a time table action
        /// </summary>
        /// <param name="timeTableActionID">the ID of the time table action</param>
        /// <param name="decisionUser">the user submitting the decision</param>
        /// <param name="decision">the decision reached</param>
        public void SubmitTimeTableActionDecision(long timeTableActionID, User decisionUser, TimeTableActionStates decision)
        {
            // Records who decided, when, and the new state. The time is taken on this machine
            // through DateTimeUtil.GetCurrentTime, not from the database server. An unknown action
            // ID changes no row and raises no error. Once actionDecidedDateTime is set,
            // GetAllPendingTimeTableActions no longer lists the action as undecided.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                string query = @"UPDATE [TimeTableActions] SET [actionDecidedUserID] = @decideUserID, [actionDecidedDateTime] = @decideTime, [actionState] = @state" + Environment.NewLine +
                                     @"WHERE [timeTableActionID] = @timeTableActionID";

                // workaround for .NET bug SQL zeit
                // https://connect.microsoft.com/VisualStudio/feedbackdetail/view/1604199/datetime-dtm-sql-bug-2014-03-21#tabs
                TimeZoneInfo.ClearCachedData();
                // This runs after ClearCachedData, so any local zone lookup it makes reads the
                // machine's current zone settings instead of data cached earlier in the process.
                DateTimeOffset nowTime = DateTimeUtil.GetCurrentTime();

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timeTableActionID", SqlDbType.BigInt) { Value = timeTableActionID });
                // The stored state number is the one that the literal actionState values in
                // GetAllPendingTimeTableActions are compared with, so renumbering
                // TimeTableActionStates would change what that query returns.
                command.Parameters.Add(new SqlParameter("state", SqlDbType.Int) { Value = decision });
                command.Parameters.Add(new SqlParameter("decideUserID", SqlDbType.BigInt) { Value = decisionUser.ID });
                command.Parameters.Add(new SqlParameter("decideTime", SqlDbType.DateTimeOffset, 7) { Value = nowTime });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        public void MehrArbeitGenehmigen(long timeStampId, bool? isMehrArtbeit)
        {
            // Sets isMehrArtbeit on one stamp to true, false or NULL; the stamp readers read it
            // back through ToBoolOrNull into IsMehrMaxArtbeitZeit. This method does not touch
            // DBCache, and an unknown ID changes nothing.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE [TimeTable] SET [isMehrArtbeit] = @MEHR_ARBEIT WHERE [timestampID] = @TIME_STAMP_ID";

                // workaround for .NET bug SQL zeit
                // https://connect.microsoft.com/VisualStudio/feedbackdetail/view/1604199/datetime-dtm-sql-bug-2014-03-21#tabs
                TimeZoneInfo.ClearCachedData();
                DateTimeOffset nowTime = DateTimeUtil.GetCurrentTime();

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                // A null must be sent as DBNull.Value, because a parameter whose Value is null
                // counts as not supplied and the command fails. This branch therefore chooses
                // between the bool and DBNull.
                if (isMehrArtbeit.HasValue)
                {
                    command.Parameters.Add(new SqlParameter("MEHR_ARBEIT", SqlDbType.Bit) { Value = isMehrArtbeit.Value });
                } else
                {
                    command.Parameters.Add(new SqlParameter("MEHR_ARBEIT", SqlDbType.Bit) { Value = DBNull.Value });
                }
                command.Parameters.Add(new SqlParameter("TIME_STAMP_ID", SqlDbType.BigInt) { Value = timeStampId });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// sets the time stamp pending state by a specific time stamp
        /// </summary>
        /// <param name="timeStampID">the ID of the time stamp, whose pending state should be updated</param>
        /// <param name="isPending">the new pending state</param>
        public void SetTimeStampPendingState(long timeStampID, bool isPending)
        {
            // Sets IsPending on one stamp. No query in this class filters on that flag; it is only
            // mapped into IsPending. Cache handling follows UpdatePanelTimeStampTime: only a
            // change to the cached last stamp resets both found flags.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE TimeTable SET IsPending = @isPending WHERE timestampID = @timestampID";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("timestampID", SqlDbType.BigInt) { Value = timeStampID });
                command.Parameters.Add(new SqlParameter("isPending", SqlDbType.Bit) { Value = isPending });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();

                    // invalidate cached user timestamps
                    if (DBCache.Instance != null && DBCache.Instance.LastStampOfUser != null && DBCache.Instance.LastStampOfUser.ID == timeStampID)
                    {
                        DBCache.Instance.IsLastStampOfUserFounded = false;
                        DBCache.Instance.IsLastCheckOfUserFounded = false;
                    }

                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates the sent date of a time table message
        /// </summary>
        /// <param name="messageID">the ID of the message</param>
        /// <param name="sentDate">the sent date</param>
        public void UpdateMessageSentDate(long messageID, DateTimeOffset? sentDate)
        {
            // Writes or clears the sent date, with null stored as NULL through ConvertToDbNull. A
            // date takes the message out of GetMessagesToSend and GetMessagesToSendShortTerm, and
            // null puts it back if actedOnDate and obsoletionDate are also NULL. The value also
            // feeds the MAX in GetLastSentByUrgency, and an unknown ID changes nothing.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

const string query = @"UPDATE [TimeTableMessage] SET [sentDate] = @date WHERE [messageID] = @id";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("id", SqlDbType.BigInt) { Value = messageID });
                command.Parameters.Add(new SqlParameter("date", SqlDbType.DateTimeOffset, 7) { Value = SqlUtil.ConvertToDbNull(sentDate) });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates the read date of a time table message
        /// </summary>
        /// <param name="messageID">the ID of the message</param>
        /// <param name="readDate">the read date</param>
        public void UpdateMessageReadDate(long messageID, DateTimeOffset? readDate)
        {
            // Sets or clears readDate only. This does not change which messages the send queries
            // select, since they ignore readDate.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE [TimeTableMessage] SET [readDate] = @date WHERE [messageID] = @id";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("id", SqlDbType.BigInt) { Value = messageID });
                command.Parameters.Add(new SqlParameter("date", SqlDbType.DateTimeOffset, 7) { Value = SqlUtil.ConvertToDbNull(readDate) });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates the "acted on" date of a time table message
        /// </summary>
        /// <param name="messageID">the ID of the message</param>
        /// <param name="actedOnDate">the "acted on" date</param>
        public void UpdateMessageActedOnDate(long messageID, DateTimeOffset? actedOnDate)
        {
            // A non-null actedOnDate removes the message from GetMessagesToSend and
            // GetMessagesToSendShortTerm even if it was never sent. Null restores it when sentDate
            // and obsoletionDate are NULL.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE [TimeTableMessage] SET [actedOnDate] = @date WHERE [messageID] = @id";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("id", SqlDbType.BigInt) { Value = messageID });
                command.Parameters.Add(new SqlParameter("date", SqlDbType.DateTimeOffset, 7) { Value = SqlUtil.ConvertToDbNull(actedOnDate) });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// updates the obsoletion date of a time table message
        /// </summary>
        /// <param name="messageID">the ID of the message</param>
        /// <param name="obsoletionDate">the obsoletion date</param>
        public void UpdateMessageObsoletionDate(long messageID, DateTimeOffset? obsoletionDate)
        {
            // Affects the send selection the same way as actedOnDate: any non-null obsoletionDate
            // keeps the message out of both send queries, and null lets it back in if the other
            // two dates are NULL.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"UPDATE [TimeTableMessage] SET [obsoletionDate] = @date WHERE [messageID] = @id";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;
                command.Parameters.Add(new SqlParameter("id", SqlDbType.BigInt) { Value = messageID });
                command.Parameters.Add(new SqlParameter("date", SqlDbType.DateTimeOffset, 7) { Value = SqlUtil.ConvertToDbNull(obsoletionDate) });
                command.Prepare();

                try
                {
                    command.ExecuteNonQuery();
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves all "to be sent" messages (where "sent date" is null and "action date" is null)
        /// </summary>
        /// <returns>collection of time table messages</returns>
        public IEnumerable<TimeTableMessage> GetMessagesToSend()
        {
            // Selects messages that were never sent, acted on or made obsolete, of any type and
            // urgency. There is no ORDER BY, so the order is whatever the server returns, and an
            // empty queue gives an empty list.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT 
 [messageID]
,[messageType]
,[creationDate]
,[urgencyLevel]
,[senderPartyType]
,[senderPartyID]
,[recipientPartyType]
,[recipientPartyID]
,[linkedObjectType]
,[linkedObjectID]
,[linkedObjectDate]
,[linkedObjectFlags]
,[sentDate]
,[readDate]
,[actedOnDate]
,[obsoletionDate]
,[subjectLine]
,[messageText]
FROM [TimeTableMessage] WHERE ([sentDate] IS NULL) AND ([actedOnDate] IS NULL) AND ([obsoletionDate] IS NULL)";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableMessage> messages = new List<TimeTableMessage>();
                    // ForDBData rebuilds sender, recipient and linked object from their type
                    // numbers and nullable parts. messageType and urgencyLevel are cast from the
                    // stored numbers.
                    while (dr.Read())
                        messages.Add(new TimeTableMessage
                        {
                            ID = (long)dr["messageID"],
                            Type = (MessageType)dr["messageType"],
                            CreationDate = (DateTimeOffset)dr["creationDate"],
                            UrgencyLevel = (MessageUrgencyLevel)dr["urgencyLevel"],
                            SenderParty = MessageParty.ForDBData((int)dr["senderPartyType"], dr["senderPartyID"] as long?),
                            RecipientParty = MessageParty.ForDBData((int)dr["recipientPartyType"], dr["recipientPartyID"] as long?),
                            LinkedObject = MessageLinkedObject.ForDBData((int)dr["linkedObjectType"], dr["linkedObjectID"] as long?, dr["linkedObjectDate"] as DateTimeOffset?, dr["linkedObjectFlags"] as int?),
                            SentDate = dr["sentDate"] as DateTimeOffset?,
                            ReadDate = dr["readDate"] as DateTimeOffset?,
                            ActedOnDate = dr["actedOnDate"] as DateTimeOffset?,
                            ObsoletionDate = dr["obsoletionDate"] as DateTimeOffset?,
                        });

                    return messages;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// retrieves all "to be sent" shortterm messages (where "sent date" is null and "action date" is null)
        /// </summary>
        /// <returns>collection of time table messages</returns>
        public IEnumerable<TimeTableMessage> GetMessagesToSendShortTerm()
        {
            // Applies the same filter as GetMessagesToSend, narrowed to
            // MessageType.MessageToUsersShortterm. The type number is formatted into the SQL text
            // from the enum, so the query follows that member's current numeric value. Type is set
            // to that member rather than read, since the column is not selected.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                string query = @"SELECT 
 [messageID]
,[creationDate]
,[urgencyLevel]
,[senderPartyType]
,[senderPartyID]
,[recipientPartyType]
,[recipientPartyID]
,[linkedObjectType]
,[linkedObjectID]
,[linkedObjectDate]
,[linkedObjectFlags]
,[sentDate]
,[readDate]
,[actedOnDate]
,[obsoletionDate]
,[subjectLine]
,[messageText]
FROM [TimeTableMessage] WHERE ([sentDate] IS NULL) AND ([actedOnDate] IS NULL) AND ([obsoletionDate] IS NULL) AND ([messageType] = " + ((int)MessageType.MessageToUsersShortterm).ToString() + ")";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableMessage> messages = new List<TimeTableMessage>();
                    while (dr.Read())
                        messages.Add(new TimeTableMessage
                        {
                            ID = (long)dr["messageID"],
                            Type = MessageType.MessageToUsersShortterm,
                            CreationDate = (DateTimeOffset)dr["creationDate"],
                            UrgencyLevel = (MessageUrgencyLevel)dr["urgencyLevel"],
                            SenderParty = MessageParty.ForDBData((int)dr["senderPartyType"], dr["senderPartyID"] as long?),
                            RecipientParty = MessageParty.ForDBData((int)dr["recipientPartyType"], dr["recipientPartyID"] as long?),
                            LinkedObject = MessageLinkedObject.ForDBData((int)dr["linkedObjectType"], dr["linkedObjectID"] as long?, dr["linkedObjectDate"] as DateTimeOffset?, dr["linkedObjectFlags"] as int?),
                            SentDate = dr["sentDate"] as DateTimeOffset?,
                            ReadDate = dr["readDate"] as DateTimeOffset?,
                            ActedOnDate = dr["actedOnDate"] as DateTimeOffset?,
                            ObsoletionDate = dr["obsoletionDate"] as DateTimeOffset?,
                        });

                    return messages;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }


        /// <summary>
        /// retrieves a mapping between the last time set sent enries to the corresponding urgency level
        /// </summary>
        public Dictionary<MessageUrgencyLevel, DateTimeOffset?> GetLastSentByUrgency()
        {
            // Groups all messages by urgency and takes the latest sentDate per level. MAX ignores
            // NULLs, so a level whose messages were never sent maps to null, and a level with no
            // messages at all is absent from the dictionary. Example: a level with messages sent
            // at 09:00 and 11:00 and one unsent message maps to 11:00.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                const string query = @"SELECT urgencyLevel, MAX(sentDate) as lastSent FROM TimeTableMessage GROUP BY urgencyLevel";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;

                Dictionary<MessageUrgencyLevel, DateTimeOffset?> result = new Dictionary<MessageUrgencyLevel, DateTimeOffset?>();
                try
                {

                    SqlDataReader dr = command.ExecuteReader();
                    while (dr.Read())
                    {
                        MessageUrgencyLevel level = (MessageUrgencyLevel)dr["urgencyLevel"];
                        DateTimeOffset? lastSent = (dr["lastSent"] as DateTimeOffset?);
                        // GROUP BY yields each urgencyLevel once, so Add never meets a duplicate
                        // key.
                        result.Add(level, lastSent);
                    }
                }
                catch (SqlException oEx)
                {
                    AppLogManager.Error(oEx);
                    throw oEx;
                }
                finally
                {
                    conn.Close();
                }

                return result;
            }
        }

        /// <summary>
        /// retrieves all messages that are related to a time table action based on the linked object
        /// </summary>
        /// <param name="timeTableActionID">the ID of the related time table action</param>
        /// <returns>collection of related time table messages</returns>
        public IEnumerable<TimeTableMessage> GetMessagesRelatedToAction(long timeTableActionID)
        {
            // Wraps the single linked-object type in a list for the shared helper, which matches
            // the action ID against linkedObjectID.
            List<MessageLinkedObjectType> mloTypes = new List<MessageLinkedObjectType> { MessageLinkedObjectType.TimeTableAction };
            return GetMessagesRelatedToLinkedObjectCriteria(mloTypes, timeTableActionID);
        }

        /// <summary>
        /// retrieves all messages that are related to a time stamp based on the linked object
        /// </summary>
        /// <param name="timeStampID">the ID of the related time stamp</param>
        /// <returns>collection of related time table messages</returns>
        public IEnumerable<TimeTableMessage> GetMessagesRelatedToTimeStamp(long timeStampID)
        {
            // The stamp ID is matched against linkedObjectID, and only messages whose linked
            // object type is TimeStamp count.
            List<MessageLinkedObjectType> mloTypes = new List<MessageLinkedObjectType> { MessageLinkedObjectType.TimeStamp };
            return GetMessagesRelatedToLinkedObjectCriteria(mloTypes, timeStampID);
        }

        /// <summary>
        /// retrieves all messages of the day checks of a user (day issues), each with the day in its linked object
        /// </summary>
        /// <param name="userID">the ID of the user whose days were checked</param>
        /// <returns>collection of related time table messages</returns>
        public IEnumerable<TimeTableMessage> GetMessagesRelatedToDayIssues(long userID)
        {
            // For day issues, the user ID is the value matched against linkedObjectID, so every
            // day-issue message of that user comes back. The checked day is carried in
            // linkedObjectDate, which ends up in LinkedObject.
            List<MessageLinkedObjectType> mloTypes = new List<MessageLinkedObjectType> { MessageLinkedObjectType.DayIssue };
            return GetMessagesRelatedToLinkedObjectCriteria(mloTypes, userID);
        }

        private IEnumerable<TimeTableMessage> GetMessagesRelatedToLinkedObjectCriteria(List<MessageLinkedObjectType> mloTypes, long mloID)
        {
            // Finds messages whose linkedObjectID equals mloID and whose linkedObjectType is one
            // of mloTypes, oldest first by creationDate. The type list is written into the SQL as
            // an OR of numeric comparisons, and only the ID is a parameter. An empty list would
            // produce "()", which is not valid SQL, so the list must hold at least one type, as it
            // does in all three callers.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                string query = @"SELECT 
 [messageID]
,[messageType]
,[creationDate]
,[urgencyLevel]
,[senderPartyType]
,[senderPartyID]
,[recipientPartyType]
,[recipientPartyID]
,[linkedObjectType]
,[linkedObjectID]
,[linkedObjectDate]
,[linkedObjectFlags]
,[sentDate]
,[readDate]
,[actedOnDate]
,[obsoletionDate]
,[subjectLine]
,[messageText]
FROM [TimeTableMessage] WHERE [linkedObjectID] = @mloID AND " + " (" + string.Join(" OR ", mloTypes.Select(t => string.Format("[linkedObjectType] = {0}", (int)t))) + ") " + " ORDER BY [creationDate] ASC";

                SqlCommand command = new SqlCommand(query, conn);
                command.Parameters.Add(new SqlParameter("mloID", SqlDbType.BigInt) { Value = mloID });
                command.CommandTimeout = MyCommandTimeout;

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableMessage> messages = new List<TimeTableMessage>();
                    while (dr.Read())
                        messages.Add(new TimeTableMessage
                        {
                            ID = (long)dr["messageID"],
                            Type = (MessageType)dr["messageType"],
                            CreationDate = (DateTimeOffset)dr["creationDate"],
                            UrgencyLevel = (MessageUrgencyLevel)dr["urgencyLevel"],
                            SenderParty = MessageParty.ForDBData((int)dr["senderPartyType"], dr["senderPartyID"] as long?),
                            RecipientParty = MessageParty.ForDBData((int)dr["recipientPartyType"], dr["recipientPartyID"] as long?),
                            LinkedObject = MessageLinkedObject.ForDBData((int)dr["linkedObjectType"], dr["linkedObjectID"] as long?, dr["linkedObjectDate"] as DateTimeOffset?, dr["linkedObjectFlags"] as int?),
                            SentDate = dr["sentDate"] as DateTimeOffset?,
                            ReadDate = dr["readDate"] as DateTimeOffset?,
                            ActedOnDate = dr["actedOnDate"] as DateTimeOffset?,
                            ObsoletionDate = dr["obsoletionDate"] as DateTimeOffset?,
                        });

                    return messages;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }


        /// <summary>
        /// Update an "auto generated" time type name value to the user given language.
        /// 
        /// In addition to LocalizeName this function takes a flag to determine wether this time type is a item that can be localized.
        /// Only items generated by the system have localized name string values. All custom input should not be replaced but shown as DE/EN version.
        /// </summary>
        /// <param name="dr">the data reader from ADO.NET</param>
        /// <param name="ttt">time type entry</param>
        private static void LocalizeTypeName(SqlDataReader dr, TimeTableType ttt, string localizedColumn)
        {
            // The name is replaced only when the UI culture's LCID is 1031, German (Germany), and
            // the type is not custom. The _DE column then wins, unless it is NULL, in which case
            // the base name stays. Example: a system type with a German name shows that name under
            // de-DE and its base name under en-US, while a custom type always keeps its own name.
            // Other German cultures have different LCIDs and keep the base name.
            int nSelectedCultureLCID = CultureInfo.CurrentUICulture.LCID;
            if(nSelectedCultureLCID == 1031 && !ttt.IsCustom)
            {
                ttt.Name = (dr[localizedColumn] as string) ?? ttt.Name;
            }
        }


        /// <summary>
        /// retrieves all pending time table actions (where t.ActionDecidedDateTime IS NULL) in the correct order. 
        /// </summary>
        /// <returns>collection of time table actions</returns>
        public IEnumerable<TimeTableAction> GetAllPendingTimeTableActions()
        {
            DateTime start = DateTime.Now;
            // Returns undecided actions, highest ID first, leaving out those overtaken on the same
            // stamp. An undecided action is dropped when its stamp has a higher-ID action that is
            // decided, has an actionType of 11, 2, 3 or 21, and has an actionState other than 11,
            // 21 and 22.
            using (SqlConnection conn = new SqlConnection(ConnString))
            {
                conn.Open();

                // Example: undecided action 5 on stamp X and action 8 on stamp X, decided with
                // type 2 and state 1, means action 5 is not returned. If action 8 had state 21, or
                // were still undecided, action 5 would be listed. An action with an ID lower than
                // 5 never hides it.
                const string query = @"SELECT	[TimeTable].[UserID] AS targetUserID, table1.* FROM TimeTableActions AS table1 INNER JOIN[TimeTable] ON[TimeTable].[timestampID] = table1.[timestampID] WHERE[TimeTable].timestampID = table1.timestampID AND table1.[ActionDecidedDateTime] IS NULL AND NOT EXISTS (SELECT 1 FROM TimeTableActions AS table2 WHERE  table1.[timestampID] = table2.timestampID  AND table2.[ActionDecidedDateTime] IS NOT NULL AND(table2.actionType = 11 OR table2.actionType = 2 OR table2.actionType = 3 OR table2.actionType = 21) AND(table2.actionState <> 11 AND table2.actionState <> 21 AND table2.actionState <> 22) AND table2.timeTableActionID > table1.timeTableActionID) ORDER BY timeTableActionID DESC ";

                SqlCommand command = new SqlCommand(query, conn);
                command.CommandTimeout = MyCommandTimeout;

                try
                {
                    SqlDataReader dr = command.ExecuteReader();
                    List<TimeTableAction> Items = new List<TimeTableAction>();
                    // The mapping is identical to GetActionHistoryOfTimeStamp, and no pending
                    // actions give an empty list.
                    while (dr.Read())
                    {
                        var item = new TimeTableAction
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
                            SourceApplicationInfo = dr["sourceApplication"] != DBNull.Value ? (string)dr["sourceApplication"] : null,
                            SourceIpaddress = dr["sourceIpAddress"] != DBNull.Value ? (string)dr["sourceIpAddress"] : null,
                            SourceDeviceName = dr["sourceDeviceName"] != DBNull.Value ? (string)dr["sourceDeviceName"] : null,
                            SourceGeretTyp = ToAppGeretTyp(dr["sourceGeretTyp"], AppGeretTyp.Undefined),
                            SourceIPData = dr["sourceIP"].ToLongOrDefault(0),
                            Comment = dr["comment"] != DBNull.Value ? dr["comment"].ToString() : null,
                        };

                        Items.Add(item);
                    }

                    double diff = (DateTime.Now - start).TotalMilliseconds;

                    return Items;
                }
                catch (SqlException oEX)
                {
                    AppLogManager.Error(oEX);
                    Trace.WriteLine(oEX.Message);
                    throw oEX;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

    }
}
