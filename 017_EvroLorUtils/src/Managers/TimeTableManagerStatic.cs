using System;
using System.Data;

namespace EvroLor.Utils.Data.BO
{
    /// <summary>A time stamp of the TimeTable table.</summary>
    public class TimeTable
    {
        public DateTimeOffset timeStamp { get; set; }
    }
}

namespace EvroLor.Utils.Data.BL
{
    using EvroLor.Utils.Data.BO;

    public static class TimeTableManagerStatic
    {
        /// <summary>
        /// The user's last stamp (not deleted) at or before the given time; null when there is
        /// none. The stamps are read from the database on every call (refresh has nothing to renew).
        /// </summary>
        public static TimeTable GetItemByTimeStamp(DateTimeOffset time, long userId, bool refresh)
        {
            DataTable table = Db.Query(
                "SELECT TOP 1 timeStamp FROM TimeTable WHERE userID = @userID AND isDeleted = 0 AND timeStamp <= @time ORDER BY timeStamp DESC",
                Db.Param("@userID", SqlDbType.BigInt, userId),
                Db.Param("@time", SqlDbType.DateTimeOffset, time));

            if (table.Rows.Count == 0)
                return null;
            return new TimeTable { timeStamp = (DateTimeOffset)table.Rows[0]["timeStamp"] };
        }
    }
}
