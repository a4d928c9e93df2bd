using System;
using System.Collections.Generic;
using System.Data;
using EvroLor.UserManagement;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// The dates (table CalendarDate) and the users (table User_has_DateList) of date lists
    /// (holiday lists, regions, projects), cached per date list. The AbsenceManager reports every
    /// write; a written list is dropped from the cache and read again on its next use.
    /// </summary>
    public static class DateListManager
    {
        private const string DateColumns =
            "SELECT calendarDateID, dateListID, calendarDate, calendarDateName, calendarDateTypeID, offsetDays, " +
            "ISNULL(switchWeekDay1, 0) AS switchWeekDay1, offsetDaysSWD1, ISNULL(switchWeekDay2, 0) AS switchWeekDay2, " +
            "offsetDaysSWD2, calendarWeekOffset, complexMonth, relatedCalendarDateID, vacationSubtractionValue FROM CalendarDate ";

        private static readonly object _lock = new object();
        private static readonly Dictionary<int, CalendarDateList> _dates = new Dictionary<int, CalendarDateList>();
        private static readonly Dictionary<int, List<User>> _users = new Dictionary<int, List<User>>();

        /// <summary>
        /// The dates of the date list, ordered by date. A date that refers to another date
        /// (relatedCalendarDateID) gets that date, from the list or read by its ID; a reference to
        /// a date that no longer exists is dropped.
        /// </summary>
        public static CalendarDateList GetDateList(int dateListId)
        {
            lock (_lock)
            {
                CalendarDateList list;
                if (!_dates.TryGetValue(dateListId, out list))
                {
                    list = LoadDates(dateListId);
                    _dates[dateListId] = list;
                }
                return list;
            }
        }

        /// <summary>
        /// The users of the date list, ordered by name; the one marked as leader also becomes
        /// dl.Leader (when the list is read from the database).
        /// </summary>
        public static List<User> GetDateListUsers(Datelist dl)
        {
            lock (_lock)
            {
                List<User> users;
                if (!_users.TryGetValue(dl.DateListID, out users))
                {
                    users = LoadUsers(dl);
                    _users[dl.DateListID] = users;
                }
                return users;
            }
        }

        /// <summary>The date list was stored.</summary>
        public static void SetDateList(Datelist dl)
        {
            if (dl != null)
                DeleteDatelistFromCache(dl.DateListID);
        }

        /// <summary>The region date list was stored.</summary>
        public static void SetRegionDateList(Datelist dl)
        {
            if (dl != null)
                DeleteDatelistFromCache(dl.DateListID);
        }

        /// <summary>A date of the region's list was stored.</summary>
        public static void CacheUpdate(CalendarDate cd, int regionId)
        {
            lock (_lock)
            {
                _dates.Remove(regionId);
            }
        }

        /// <summary>The user got another holiday list: the cached user lists are read again.</summary>
        public static void SetUserHolidayList(ulong userId, Datelist dl)
        {
            lock (_lock)
            {
                _users.Clear();
            }
        }

        /// <summary>The date was deleted: it leaves every cached list.</summary>
        public static void DeleteCalendarDateyFromCache(ulong calendarDateId)
        {
            lock (_lock)
            {
                foreach (CalendarDateList list in _dates.Values)
                    list.RemoveAll(d => d.ID == calendarDateId);
            }
        }

        /// <summary>The date list was deleted or changed: its cached dates and users are dropped.</summary>
        public static void DeleteDatelistFromCache(int dateListId)
        {
            lock (_lock)
            {
                _dates.Remove(dateListId);
                _users.Remove(dateListId);
            }
        }

        /// <summary>Empties the cache.</summary>
        public static void CacheClear()
        {
            lock (_lock)
            {
                _dates.Clear();
                _users.Clear();
            }
        }

        private static CalendarDateList LoadDates(int dateListId)
        {
            DataTable table = Db.Query(DateColumns + "WHERE dateListID = @dateListID ORDER BY calendarDate",
                Db.Param("@dateListID", SqlDbType.Int, dateListId));

            var list = new CalendarDateList();
            foreach (DataRow row in table.Rows)
                list.Add(ToCalendarDate(row));

            foreach (CalendarDate cd in list)
            {
                if (cd.RelatedCalendarDate.ID == 0)
                {
                    cd.RelatedCalendarDate = null;
                    continue;
                }
                ulong relatedId = cd.RelatedCalendarDate.ID;
                CalendarDate related = list.Find(c => c.ID == relatedId) ?? LoadDate(relatedId);
                if (related == null)
                    AppLogManager.Important(string.Format("CalendarDate {0} ({1}): related date {2} not found", cd.Name, cd.ID, relatedId), LogAppModul.AbsenceManagement);
                cd.RelatedCalendarDate = related;
            }
            return list;
        }

        private static CalendarDate LoadDate(ulong calendarDateId)
        {
            DataTable table = Db.Query(DateColumns + "WHERE calendarDateID = @id", Db.Param("@id", SqlDbType.BigInt, (long)calendarDateId));
            if (table.Rows.Count == 0)
                return null;
            CalendarDate cd = ToCalendarDate(table.Rows[0]);
            // One level is enough here: the related date of a related date is not followed.
            cd.RelatedCalendarDate = null;
            return cd;
        }

        private static CalendarDate ToCalendarDate(DataRow row)
        {
            return new CalendarDate
            {
                ID = Convert.ToUInt64(row["calendarDateID"]),
                Name = row.IsNull("calendarDateName") ? string.Empty : Convert.ToString(row["calendarDateName"]),
                DateValue = Convert.ToDateTime(row["calendarDate"]),
                CalendarDateType = Convert.ToString(row["calendarDateTypeID"]),
                OffsetDays = Convert.ToInt32(row["offsetDays"]),
                SwitchWeekDay1 = Convert.ToInt32(row["switchWeekDay1"]),
                OffsetDaysSWD1 = Convert.ToInt32(row["offsetDaysSWD1"]),
                SwitchWeekDay2 = Convert.ToInt32(row["switchWeekDay2"]),
                OffsetDaysSWD2 = Convert.ToInt32(row["offsetDaysSWD2"]),
                CalendarWeekOffset = Convert.ToInt32(row["calendarWeekOffset"]),
                ComplexMonth = Convert.ToInt32(row["complexMonth"]),
                RelatedCalendarDate = new CalendarDate { ID = Convert.ToUInt64(row["relatedCalendarDateID"]) },
                VacationSubtractionValue = Convert.ToDecimal(row["vacationSubtractionValue"])
            };
        }

        private static List<User> LoadUsers(Datelist dl)
        {
            DataTable table = Db.Query(
                "SELECT u.userID, u.firstname, u.surname, udl.isLeader FROM User_has_DateList AS udl " +
                "JOIN [User] AS u ON u.userID = udl.userID WHERE udl.dateListID = @dateListID ORDER BY u.surname, u.firstname",
                Db.Param("@dateListID", SqlDbType.Int, dl.DateListID));

            var users = new List<User>();
            foreach (DataRow row in table.Rows)
            {
                ulong id = row.IsNull("userID") ? 0 : Convert.ToUInt64(row["userID"]);
                if (id == 0)
                    continue;
                var user = new User
                {
                    ID = id,
                    FirstName = row.IsNull("firstname") ? string.Empty : Convert.ToString(row["firstname"]),
                    SurName = row.IsNull("surname") ? string.Empty : Convert.ToString(row["surname"])
                };
                if (!row.IsNull("isLeader") && Convert.ToBoolean(row["isLeader"]))
                    dl.Leader = user;
                users.Add(user);
            }
            return users;
        }
    }
}
