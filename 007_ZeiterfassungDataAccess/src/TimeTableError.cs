/*
 * Keeps per-user error settings and booking-error rows in two SQL tables, each behind a static
 * manager that holds a static list cache. Reads go through DAL.Contect.OpenCommand with inline
 * query text. Writes open their own SqlConnection with a 120-second timeout and close it in
 * finally. For settings, GetList fills the cache, and GetItemFirst looks a user up and creates a
 * default row on a miss. Save picks insert or update from a freshly reloaded cache and then swaps
 * the cached object, while the calendar-entry Save narrows or resets the stored date range
 * straight in the table. Error rows are loaded ordered by Timestamp, inserted one at a time, and
 * deleted per user range or all at once.
 */
using System;
using System.Windows.Media;
using EvroLor.Utils.Data;
using DAL = EvroLor.Utils.Data.DAL;
using EvroLor.Utils.Data.BL;
using System.Data.SqlClient;
using System.Collections.Generic;
using EvroLor.Utils;

namespace Zeiterfassung.DataAccess
{

    /// <summary>
    /// One settings row per user, holding a StartDate to EndDate range and a LastDate. GetItemFirst
    /// and the calendar-entry Save write 1900-01-01 as the reset value for these dates.
    /// </summary>
    public class TimeTableErrorSettings
    {
        /// <summary>
        /// Key of the row: the UPDATE statements match on it, and the cache lookups compare against
        /// it.
        /// </summary>
        public long UserID { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public DateTime LastDate { get; set; }

        public bool NewEntry { get; set; }

        /// <summary>
        /// Shows only UserID and LastDate, leaving out the StartDate to EndDate range.
        /// </summary>
        public override string ToString()
        {
            return string.Format("UserID:{0} LastDate:{1} ", UserID, LastDate);
        }
    }

    /// <summary>
    /// Read and write paths for the settings table around one static cache. The calendar-entry Save
    /// writes to the table without touching that cache, so callers reload with GetList(true) or
    /// GetItem(..., true) to see its changes.
    /// </summary>
    public static class TimeTableErrorSettingsManager
    {

        /// <summary>
        /// Null means not loaded yet, cleared by Refresh, or the last load threw. GetItem returns
        /// null in that state, and AddItem and RemoveItem dereference it.
        /// </summary>
        private static List<TimeTableErrorSettings> _cacheList;
        /// <summary>
        /// Seconds, as SqlCommand.CommandTimeout counts them; set on every write command this
        /// manager builds.
        /// </summary>
        public const int MyCommandTimeout = 120;

        public static List<TimeTableErrorSettings> GetList(bool refresh = false)
        {

            // The single | on two bools evaluates both sides and gives the same result as ||. The
            // list is reloaded when nothing is cached or when a refresh is asked for.
            if (_cacheList == null | refresh)
            {
                try
                {
                    string queryString = string.Format("select * from TimeTableErrorSettingsEx");
                    // The list is assigned before reading, so an empty table leaves an empty list
                    // rather than null. Rows are added in whatever order the server returns, since
                    // the query has no ORDER BY.
                    _cacheList = new List<TimeTableErrorSettings>();
                    var reader = DAL.Contect.OpenCommand(queryString).CreateDataReader();
                    if (reader.HasRows)
                    {
                        while (reader.Read())
                        {
                            var newEntry = new TimeTableErrorSettings();
                            newEntry.UserID = reader["UserID"].ToLongOrDefault();
                            newEntry.StartDate = reader["StartDate"].ToDateTimeOrDefault();
                            newEntry.EndDate = reader["EndDate"].ToDateTimeOrDefault();
                            newEntry.LastDate = reader["LastDate"].ToDateTimeOrDefault();
                            _cacheList.Add(newEntry);
                        }
                    }
                }
                catch
                {
                    // Every exception type lands here, not only SqlException. The partly filled
                    // list is dropped, so the next call tries the load again.
                    AppLogManager.Important("TimeTableErrorSettingsManager.GetList; cacheList is null");
                    _cacheList = null;
                }
            }

            return _cacheList;
        }

        /// <summary>
        /// Reads the user's row straight from the table, bypassing the cache and not updating it.
        /// Returns null when no row matches or when the query throws. If several rows match, each
        /// loop pass replaces result, so the last row read wins. UserID is taken from the argument,
        /// not from the row.
        /// </summary>
        public static TimeTableErrorSettings GetListFromSQL(ulong userId)
        {
            TimeTableErrorSettings result = null;

            try
            {
                // userId is a ulong, so the formatted text can only hold digits.
                string queryString = string.Format("select * from TimeTableErrorSettingsEx WHERE UserID = {0}", userId);
                var reader = DAL.Contect.OpenCommand(queryString).CreateDataReader();
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        result = new TimeTableErrorSettings();
                        result.UserID = (long)userId;
                        result.StartDate = reader["StartDate"].ToDateTimeOrDefault();
                        result.EndDate = reader["EndDate"].ToDateTimeOrDefault();
                        result.LastDate = reader["LastDate"].ToDateTimeOrDefault();
                    }
                }
            }
            catch
            {
                AppLogManager.Important("GetListFromSQL; result is null");
            }

            return result;
        }


        /// <summary>
        /// Writes one settings row and keeps the cache in step with it. A null argument returns
        /// true without writing anything. Only SqlException is caught and turned into false; any
        /// other exception propagates after finally closes the connection.
        /// </summary>
        public static bool Save(TimeTableErrorSettings timeTableErrorSetting)
        {
            SqlConnection connection = new SqlConnection(DAL.Contect.ConnectionString);
            SqlCommand myCommand = new SqlCommand();
            myCommand.CommandTimeout = MyCommandTimeout;
            try
            {

                if (timeTableErrorSetting == null)
                {
                    return true;
                }

                string sqlQuery = string.Empty;
                // Reloads the cache and decides INSERT when the user has no cached row, UPDATE
                // otherwise. The reload builds fresh objects, so tableSetting is never the
                // argument instance. If the load fails the cache is null, GetItem returns null,
                // and the INSERT branch is chosen.
                var tableSetting = GetItem(timeTableErrorSetting.UserID, true);
                myCommand.Connection = connection;

                if (tableSetting == null)
                {
                    sqlQuery = "Insert Into TimeTableErrorSettingsEx (UserID, StartDate, EndDate, LastDate) Values (@USER_ID, @START_DATE, @END_DATE, @LAST_DATE " +
                                                                                                                                                                   ")";
                }
                else
                {
                    sqlQuery = "Update TimeTableErrorSettingsEx Set StartDate = @START_DATE, EndDate = @END_DATE, LastDate = @LAST_DATE Where UserID = @USER_ID";
                    // The old cached object is removed before the command runs. If the UPDATE then
                    // throws a SqlException, the cache holds no entry for this user until the next
                    // reload.
                    RemoveItem(tableSetting);
                }

                myCommand.CommandText = sqlQuery;
                myCommand.Parameters.Add("@USER_ID", System.Data.SqlDbType.BigInt).Value = timeTableErrorSetting.UserID;
                myCommand.Parameters.Add("@START_DATE", System.Data.SqlDbType.DateTime).Value = timeTableErrorSetting.StartDate;
                myCommand.Parameters.Add("@END_DATE", System.Data.SqlDbType.DateTime).Value = timeTableErrorSetting.EndDate;
                myCommand.Parameters.Add("@LAST_DATE", System.Data.SqlDbType.DateTime).Value = timeTableErrorSetting.LastDate;

                connection.Open();
                myCommand.ExecuteNonQuery();
                // Runs only after ExecuteNonQuery succeeds, and it adds the caller's own object.
                // Later GetItem calls therefore return that same instance, so changes to it show
                // up in the cache.
                AddItem(timeTableErrorSetting);
            }
            catch (SqlException sqlEx)
            {
                AppLogManager.Error(sqlEx);

                return false;
            }
            finally
            {
                // Close on a connection that was never opened, as on the null path, does nothing.
                connection.Close();
            }

            return true;
        }


        /// <summary>
        /// Shrinks the user's stored error range when a calendar entry starts on or before its
        /// EndDate, and resets the range once it becomes empty. Returns true without writing when
        /// the entry is null, no row is stored, or the read fails. A SqlException during the update
        /// gives false.
        /// </summary>
        public static bool Save(CalendarEntry entry)
        {
            SqlConnection connection = new SqlConnection(DAL.Contect.ConnectionString);
            SqlCommand myCommand = new SqlCommand();
            myCommand.CommandTimeout = MyCommandTimeout;
            DateTime startDate = new DateTime(1900, 01, 01);
            DateTime endDate = new DateTime(1900, 01, 01);
            try
            {
                if (entry == null)
                {
                    return true;
                }
                string sqlQuery = string.Empty;

                // Reads the row from the table rather than the cache, so the decision uses the
                // stored dates even when the cache is stale.
                var errorSetting = GetListFromSQL(entry.User.AbsId);
                bool isUpdate = false;
                if (errorSetting != null)
                {
                    startDate = errorSetting.StartDate;
                    endDate = errorSetting.EndDate;

                    // DateTime.Compare includes the time of day. Example: with a stored range from
                    // the 1st to the 20th at midnight, an entry on the 10th sets EndDate to the
                    // 9th, giving a range from the 1st to the 9th. An entry at 08:00 on the 20th
                    // is after midnight on the 20th, so the range stays as it is.
                    if (DateTime.Compare(entry.EntryStart, endDate) <= 0)
                    {
                        endDate = entry.EntryStart.AddDays(-1);
                        isUpdate = true;
                    }
                    // This check also runs when the first branch did not fire, so a row that
                    // already holds equal dates, such as the 1900-01-01 defaults, is rewritten on
                    // every call. Example: a range from the 5th to the 20th and an entry at
                    // midnight on the 6th give EndDate the 5th, which equals StartDate, so both
                    // dates reset.
                    if (DateTime.Compare(startDate, endDate) >= 0)
                    {
                        startDate = new DateTime(1900, 01, 01);
                        endDate = new DateTime(1900, 01, 01);
                        isUpdate = true;
                    }
                    if (isUpdate)
                    {
                        sqlQuery = "Update TimeTableErrorSettingsEx Set StartDate = @START_DATE, EndDate = @END_DATE, LastDate = @LAST_DATE Where UserID = @USER_ID";
                        myCommand.Connection = connection;
                        myCommand.CommandText = sqlQuery;
                        myCommand.Parameters.Add("@USER_ID", System.Data.SqlDbType.BigInt).Value = entry.User.AbsId;
                        myCommand.Parameters.Add("@START_DATE", System.Data.SqlDbType.DateTime).Value = startDate;
                        myCommand.Parameters.Add("@END_DATE", System.Data.SqlDbType.DateTime).Value = endDate;
                        // LastDate is set to 1900-01-01 whenever this update runs, whichever
                        // branch triggered it.
                        myCommand.Parameters.Add("@LAST_DATE", System.Data.SqlDbType.DateTime).Value = new DateTime(1900, 01, 01);
                        connection.Open();
                        myCommand.ExecuteNonQuery();
                    }

                }

            }
            catch (SqlException sqlEx)
            {
                AppLogManager.Error(sqlEx);

                return false;
            }
            finally
            {
                connection.Close();
            }

            return true;
        }

        public static TimeTableErrorSettings GetItemFirst(ulong userId, bool refresh = false)
        {
            // Casts to long and hands over to the long overload, which does the loading, lookup
            // and default creation.
            return GetItemFirst((long)userId, refresh);
        }

        /// <summary>
        /// Returns the cached settings for the user, or a new default object with all dates at
        /// 1900-01-01 when none is cached. The cache is loaded when empty or on refresh, and Save
        /// then reloads it once more before it writes.
        /// </summary>
        public static TimeTableErrorSettings GetItemFirst(long userId, bool refresh = false)
        {
            if (_cacheList == null | refresh)
            {
                GetList(true); // aktualisiert die CachedList
            }

            TimeTableErrorSettings result = GetItem(userId);

            if (result == null)
            { 
                result = new TimeTableErrorSettings();
                result.UserID = userId;
                result.StartDate = new DateTime(1900, 01, 01);
                result.EndDate = new DateTime(1900, 01, 01);
                result.LastDate = new DateTime(1900, 01, 01);
                // Save reloads the cache and adds this object, so the next lookup finds this same
                // instance. Skipped when the cache could not be loaded, so a stored row is not
                // overwritten.
                if (_cacheList != null)
                {
                    Save(result);
                }
            }

            return result;
        }

        /// <summary>
        /// Searches the cache only, reloading it first when refresh is set. List.Find returns the
        /// first match, and callers receive the cached instance itself, not a copy. Returns null
        /// when nothing matches or when no cache is loaded, including the case where refresh is
        /// false and nothing has been loaded yet.
        /// </summary>
        public static TimeTableErrorSettings GetItem(long userId, bool refresh = false)
        {
            if (refresh)
            {
                GetList(true); // aktualisiert die CachedList
            }

            return _cacheList == null ? null : _cacheList.Find(x => x.UserID == userId);
        }

        /// <summary>
        /// Only clears the cache. Callers such as RemoveItem need a GetList call first, or they
        /// dereference a null list; GetItem then returns null.
        /// </summary>
        public static void Refresh()
        {
            _cacheList = null;
        }

        public static void RemoveItem(TimeTableErrorSettings item)
        {
            // List.Remove uses the default reference equality of this class, so only that exact
            // object is removed. A different object with the same values leaves the list
            // unchanged.
            _cacheList.Remove(item);
        }
        public static void AddItem(TimeTableErrorSettings item)
        {
            // Appends without checking for another entry with the same UserID. Save keeps one
            // entry per user by removing the old object on its update path and adding only after a
            // fresh reload on its insert path.
            _cacheList.Add(item);
        }
    }

    #region TimeTableError

    /// <summary>
    /// Beinhaltet die TimeTableError von der SQL-Datenbank
    /// </summary>
    public class TimeTableError
    {
        public long ID { get; set; }
        public long TimestampID { get; set; }
        public string GroupHeader { get; set; }
        public DateTimeOffset TimeStamp { get; set; }
        public string TypeName { get; set; }
        public string CorrectionComment { get; set; }
        public string CorrectionInfo { get; set; }
        /// <summary>
        /// Null when the column is NULL; Save then writes DBNull for it.
        /// </summary>
        public DateTimeOffset? CorrectionDate { get; set; }
        public string CorrectionBy { get; set; }
        /// <summary>
        /// Always red for every error. This value is neither read from the table nor written to it.
        /// </summary>
        public Color ActionColor { get { return Colors.Red; } }
        public string ActionToolTip { get; set; }
        public string ActionInfo { get; set; }
        public string CustomerName { get; set; }
        public long UserID { get; set; }
        public string OrgUnitName { get; set; }
        public long OrgUnitID { get; set; }
        public long Monat { get; set; }
        public bool IsStart { get; set; }
        public bool IsStop { get; set; }
        public bool HasErrors { get; set; }
        public int Errors { get; set; }
        public string EmployeeName { get; set; }
        public long EntryID { get; set; }
        public long ActionId { get; set; }
        public int ActionState { get; set; }
        public object Entry { get; set; }

        public override string ToString()
        {
            return string.Format("UserID:{0} TimestampID:{1} TimeStamp:{2}", UserID, TimestampID, TimeStamp);
        }
    }
    /// <summary>
    /// Static read, insert and delete access to the error table. None of its writes update the
    /// cached list.
    /// </summary>
    public static class TimeTableErrorManager
    {

        /// <summary>
        /// Filled only by GetList. Save, Delete and DeleteAll change the table without touching
        /// this list, so callers need GetList(true) or Refresh to see their writes.
        /// </summary>
        private static List<TimeTableError> _cacheList;
        public const int MyCommandTimeout = 120;

        /// <summary>
        /// Loads all booking errors ordered by Timestamp and caches them until refresh or Refresh.
        /// On a SqlException it logs, clears the cache and returns null; other reader failures
        /// propagate to the caller.
        /// </summary>
        public static List<TimeTableError> GetList(bool refresh = false)
        {

            if (_cacheList == null | refresh)
            {
                try
                {
                    string queryString = string.Format("select * from TimeTableErrorEx order by Timestamp");
                    // Assigned before reading, so an empty table yields an empty list, not null.
                    _cacheList = new List<TimeTableError>();
                    var reader = DAL.Contect.OpenCommand(queryString).CreateDataReader();
                    if (reader.HasRows)
                    {
                        while (reader.Read())
                        {

                            var newEntry = new TimeTableError();
                            newEntry.ID = reader["ID"].ToLongOrDefault();
                            newEntry.ActionInfo = reader["ActionInfo"].ToStringOrDefault();
                            newEntry.ActionToolTip = reader["ActionToolTip"].ToStringOrDefault();
                            newEntry.CorrectionBy = reader["CorrectionBy"].ToStringOrDefault();
                            newEntry.CorrectionComment = reader["CorrectionComment"].ToStringOrDefault();
                            newEntry.CorrectionDate = reader["CorrectionDate"].ToDateTimeOffsetOrNullt();
                            newEntry.CorrectionInfo = reader["CorrectionInfo"].ToStringOrDefault();
                            newEntry.CustomerName = reader["CustomerName"].ToStringOrDefault();
                            newEntry.GroupHeader = reader["GroupHeader"].ToStringOrDefault();
                            newEntry.OrgUnitID = reader["OrgUnitID"].ToIntOrDefault();
                            newEntry.OrgUnitName = reader["OrgUnitName"].ToStringOrDefault();
                            newEntry.TimeStamp = reader["TimeStamp"].ToDateTimeOrDefault();
                            newEntry.TimestampID = reader["TimestampID"].ToLongOrDefault();
                            newEntry.TypeName = reader["TypeName"].ToStringOrDefault();
                            newEntry.UserID = reader["UserID"].ToLongOrDefault();
                            newEntry.Monat = reader["Monat"].ToLongOrDefault();
                            newEntry.IsStart = reader["IsStart"].ToBoolOrDefault();
                            newEntry.HasErrors = reader["HasErrors"].ToBoolOrDefault();
                            newEntry.Errors = reader["Errors"].ToIntOrDefault();
                            newEntry.EmployeeName= reader["EmployeeName"].ToStringOrDefault();
                            newEntry.EntryID= reader["EntryID"].ToLongOrDefault();
                            newEntry.ActionId= reader["ActionId"].ToLongOrDefault();
                            newEntry.ActionState= reader["ActionState"].ToIntOrDefault();
                            _cacheList.Add(newEntry);
                        }
                    }
                }
                catch (SqlException sqlEx)
                {
                    AppLogManager.Error(sqlEx);
                    _cacheList = null;
                }
            }

            return _cacheList;
        }

        /// <summary>
        /// Empties the error table first and then the settings table, on one connection. No
        /// transaction is shown, so if the second statement fails the error rows are already gone
        /// and false is returned. Neither manager's cache is cleared. Any exception is logged and
        /// gives false.
        /// </summary>
        public static bool DeleteAll()
        {
            SqlConnection connection = new SqlConnection(DAL.Contect.ConnectionString);
            SqlCommand myCommand = new SqlCommand();
            myCommand.CommandTimeout = MyCommandTimeout;
            string sqlQueryTTR = "Delete TimeTableErrorEx";
            string sqlQueryTTRS = "Delete TimeTableErrorSettingsEx";
            try
            {
                myCommand.Connection = connection;
                myCommand.CommandText = sqlQueryTTR;
                connection.Open();

                myCommand.ExecuteNonQuery();

                myCommand.CommandText = sqlQueryTTRS;
                myCommand.ExecuteNonQuery();
            }
            catch (SqlException sqlEx)
            {
                AppLogManager.Error(sqlEx);
                return false;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                return false;
            }
            finally
            {
                connection.Close();
            }


            return true;
        }

        /// <summary>
        /// Deletes one user's error rows whose Timestamp lies between startDate and endDate, with
        /// both bounds inclusive. Example: a startDate of midnight on the 1st and an endDate of
        /// midnight on the 31st keep rows later on the 31st. Any exception is logged and gives
        /// false.
        /// </summary>
        public static bool Delete(long userId, DateTimeOffset startDate, DateTimeOffset endDate)
        {
            SqlConnection connection = new SqlConnection(DAL.Contect.ConnectionString);
            SqlCommand myCommand = new SqlCommand();
            myCommand.CommandTimeout = MyCommandTimeout;
            string sqlQueryTTR = "Delete TimeTableErrorEx where UserID = @USER_ID and Timestamp >= @START_DATE and Timestamp <= @END_DATE";

            try
            {
                myCommand.Connection = connection;
                myCommand.CommandText = sqlQueryTTR;
                myCommand.Parameters.Add("@USER_ID", System.Data.SqlDbType.BigInt).Value = userId;
                myCommand.Parameters.Add("@START_DATE", System.Data.SqlDbType.DateTimeOffset).Value = startDate;
                myCommand.Parameters.Add("@END_DATE", System.Data.SqlDbType.DateTimeOffset).Value = endDate;
                connection.Open();

                myCommand.ExecuteNonQuery();
            }
            catch (SqlException sqlEx)
            {
                AppLogManager.Error(sqlEx);
                return false;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                return false;
            }
            finally
            {
                connection.Close();
            }

            return true;
        }

        /// <summary>
        /// Each call inserts a new row. Nothing here checks for an existing row with the same
        /// TimestampID or UserID, and ID is not in the column list. A SqlException is logged and
        /// gives false. Any other exception is logged and rethrown after finally closes the
        /// connection, including the NullReferenceException a null argument raises at its first
        /// property read.
        /// </summary>
        public static bool Save(TimeTableError timeTableError)
        {
            SqlConnection connection = new SqlConnection(DAL.Contect.ConnectionString);
            SqlCommand myCommand = new SqlCommand();
            myCommand.CommandTimeout = MyCommandTimeout;
            myCommand.Connection = connection;
            try
            {
                string sqlQuery = "Insert Into TimeTableErrorEx (" +
                                              "ActionInfo, " +
                                              "ActionToolTip, " +
                                              "CorrectionBy, " +
                                              "CorrectionComment, " +
                                              "CorrectionDate, " +
                                              "CorrectionInfo, " +
                                              "CustomerName, " +
                                              "GroupHeader, " +
                                              "OrgUnitID, " +
                                              "OrgUnitName, " +
                                              "TimeStamp, " +
                                              "TimestampID, " +
                                              "TypeName, " +
                                              "UserID, " +
                                              "Monat, " +
                                              "IsStart, " +
                                              "HasErrors, " +
                                              "Errors, " +
                                              "EmployeeName, " +
                                              "EntryID, " +
                                              "ActionId, " +
                                              "ActionState" +
                                              ") " +
                                              "Values " +
                                              "(" +
                                              "@ActionInfo, @ActionToolTip, @CorrectionBy, @CorrectionComment, @CorrectionDate, " +
                                              " @CorrectionInfo, @CustomerName, @GroupHeader, @OrgUnitID, @OrgUnitName, @TimeStamp, @TimestampID, " +
                                              " @TypeName, @UserID, @Monat, @isStart, @hasErrors, @Errors, @EmployeeName, @EntryID, " +
                                              "@ActionId, @ActionState" +
                                              ")";
                myCommand.CommandText = sqlQuery;
                myCommand.Parameters.Add("@ActionInfo", System.Data.SqlDbType.VarChar).Value = timeTableError.ActionInfo.ToObjectOrDBNull();
                myCommand.Parameters.Add("@ActionToolTip", System.Data.SqlDbType.VarChar).Value = timeTableError.ActionToolTip.ToObjectOrDBNull();
                myCommand.Parameters.Add("@CorrectionBy", System.Data.SqlDbType.VarChar).Value = timeTableError.CorrectionBy.ToObjectOrDBNull();
                myCommand.Parameters.Add("@CorrectionComment", System.Data.SqlDbType.NVarChar).Value = timeTableError.CorrectionComment.ToObjectOrDBNull();
                // The nullable CorrectionDate is mapped by hand so that a missing value reaches
                // the server as DBNull.
                if (timeTableError.CorrectionDate.HasValue)
                {
                    myCommand.Parameters.Add("@CorrectionDate", System.Data.SqlDbType.DateTimeOffset).Value = timeTableError.CorrectionDate.Value;
                }
                else
                {
                    myCommand.Parameters.Add("@CorrectionDate", System.Data.SqlDbType.DateTimeOffset).Value = DBNull.Value;
                }

                myCommand.Parameters.Add("@CorrectionInfo", System.Data.SqlDbType.VarChar).Value = timeTableError.CorrectionInfo.ToObjectOrDBNull();
                myCommand.Parameters.Add("@CustomerName", System.Data.SqlDbType.VarChar).Value = timeTableError.CustomerName.ToObjectOrDBNull();
                myCommand.Parameters.Add("@GroupHeader", System.Data.SqlDbType.VarChar).Value = timeTableError.GroupHeader.ToObjectOrDBNull();
                myCommand.Parameters.Add("@OrgUnitID", System.Data.SqlDbType.BigInt).Value = timeTableError.OrgUnitID.ToObjectOrDBNull();
                myCommand.Parameters.Add("@OrgUnitName", System.Data.SqlDbType.VarChar).Value = timeTableError.OrgUnitName.ToObjectOrDBNull();
                myCommand.Parameters.Add("@TimeStamp", System.Data.SqlDbType.DateTimeOffset).Value = timeTableError.TimeStamp;
                myCommand.Parameters.Add("@TimestampID", System.Data.SqlDbType.BigInt).Value = timeTableError.TimestampID;
                myCommand.Parameters.Add("@TypeName", System.Data.SqlDbType.VarChar).Value = timeTableError.TypeName.ToObjectOrDBNull();
                myCommand.Parameters.Add("@UserID", System.Data.SqlDbType.BigInt).Value = timeTableError.UserID;
                myCommand.Parameters.Add("@Monat", System.Data.SqlDbType.BigInt).Value = timeTableError.Monat;
                myCommand.Parameters.Add("@isStart", System.Data.SqlDbType.Bit).Value = timeTableError.IsStart;
                myCommand.Parameters.Add("@hasErrors", System.Data.SqlDbType.Bit).Value = timeTableError.HasErrors;
                myCommand.Parameters.Add("@Errors", System.Data.SqlDbType.Int).Value = timeTableError.Errors;
                myCommand.Parameters.Add("@EmployeeName", System.Data.SqlDbType.VarChar).Value = timeTableError.EmployeeName.ToStringOrDefault();
                myCommand.Parameters.Add("@EntryID", System.Data.SqlDbType.BigInt).Value = timeTableError.EntryID;
                myCommand.Parameters.Add("@ActionId", System.Data.SqlDbType.BigInt).Value = timeTableError.ActionId;
                myCommand.Parameters.Add("@ActionState", System.Data.SqlDbType.Int).Value = timeTableError.ActionState;
                connection.Open();
                myCommand.ExecuteNonQuery();
            }
            catch (SqlException sqlEx)
            {
                AppLogManager.Error(sqlEx);
                return false;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                throw ex;
            }
            finally
            {
                connection.Close();
            }

            return true;
        }

        /// <summary>
        /// Clears only the error cache, so the next GetList reloads from the table. The settings
        /// manager has its own Refresh.
        /// </summary>
        public static void Refresh()
        {
            _cacheList = null;
        }
    }

    #endregion
}
