using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using EvroLor.Utils.Data.DAL;
using EvroLor.Utils.SyncService;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// Change announcements and the database clock.
    /// The base schema holds no table for change announcements or sync service jobs, so
    /// UpdateSyncObject, UpdateZEProjektZuweisung and AddUpdateJob record them in the
    /// application log (level EXTENDED) and nothing else reads them.
    /// </summary>
    public static class SyncManager
    {
        private static readonly object _timeLock = new object();
        private static TimeSpan? _sqlTimeOffset;
        private static DateTime _sqlTimeRead;

        /// <summary>
        /// How long a read of the database clock is reused (the setting SQLTimeSynchronization,
        /// standard 30 seconds).
        /// </summary>
        public static TimeSpan sqlSyncPeriod = new TimeSpan(0, 0, 30);

        public static void UpdateSyncObject(SyncObject syncObject)
        {
            UpdateSyncObject(syncObject, 0);
        }

        /// <summary>Announces a change of syncObject.SyncTyp for syncObject.UserId, made by changerUserId.</summary>
        public static void UpdateSyncObject(SyncObject syncObject, ulong changerUserId)
        {
            if (syncObject == null)
                return;
            AppLogManager.Extended(string.Format("Sync: {0} (sub {1}) user {2}, changed by {3}",
                syncObject.SyncTyp, syncObject.SubTyp, syncObject.UserId, changerUserId), LogAppModul.None);
        }

        /// <summary>Announces that the project/customer/type assignments of a user changed (0: of all users).</summary>
        public static void UpdateZEProjektZuweisung(ulong userId, ulong changerUserId)
        {
            AppLogManager.Extended(string.Format("Sync: ZE assignment of user {0}, changed by {1}", userId, changerUserId), LogAppModul.None);
        }

        /// <summary>Hands a job to the sync service.</summary>
        public static void AddUpdateJob(SyncServiceJob job, ulong changerUserId)
        {
            if (job == null)
                return;
            AppLogManager.Extended(string.Format("Sync job: {0} {1} user {2}, next {3:s}, status {4}, changed by {5}",
                job.JobTyp, job.Name, job.UserId, job.NextTermin, job.Status, changerUserId), LogAppModul.None);
        }

        public static DateTimeOffset GetSQLTime()
        {
            return GetSQLTime(false);
        }

        /// <summary>
        /// The database server's clock. The server is asked at most once per sqlSyncPeriod (or when
        /// refresh is true); in between the local clock plus the measured difference is returned.
        /// </summary>
        public static DateTimeOffset GetSQLTime(bool refresh)
        {
            lock (_timeLock)
            {
                DateTime now = DateTime.UtcNow;
                if (refresh || !_sqlTimeOffset.HasValue || now - _sqlTimeRead >= sqlSyncPeriod)
                {
                    DateTimeOffset serverTime;
                    using (var connection = new SqlConnection(Contect.ConnectionString))
                    using (var command = new SqlCommand("SELECT SYSDATETIMEOFFSET()", connection))
                    {
                        connection.Open();
                        serverTime = (DateTimeOffset)command.ExecuteScalar();
                    }
                    now = DateTime.UtcNow;
                    _sqlTimeOffset = serverTime.UtcDateTime - now;
                    _sqlTimeRead = now;
                    return serverTime;
                }

                return new DateTimeOffset(now + _sqlTimeOffset.Value).ToLocalTime();
            }
        }

        /// <summary>
        /// The IDs of the user's calendar entries with a change recorded after the given time
        /// (table CalendarEntryChange); none without a time.
        /// </summary>
        public static List<ulong> GetCalendarEntryId_AfterTime(ulong userId, DateTime? afterTime)
        {
            var result = new List<ulong>();
            if (!afterTime.HasValue)
                return result;

            const string sql =
                "SELECT DISTINCT c.calendarEntryID FROM CalendarEntryChange AS ch " +
                "JOIN CalendarEntry AS c ON c.calendarEntryID = ch.calendarEntryID " +
                "WHERE c.userID = @userID AND ch.changeDateTime > @afterTime";

            using (var connection = new SqlConnection(Contect.ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                command.Parameters.Add("@userID", SqlDbType.BigInt).Value = (long)userId;
                command.Parameters.Add("@afterTime", SqlDbType.DateTime).Value = afterTime.Value;
                connection.Open();
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                        result.Add(Convert.ToUInt64(reader.GetValue(0)));
                }
            }

            return result;
        }
    }
}
