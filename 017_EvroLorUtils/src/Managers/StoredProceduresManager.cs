using System;
using System.Data;
using EvroLor.UserManagement;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// Runs the stored procedures of the base schema by name, with typed parameters named as the
    /// procedures declare them, on the database of Contect.ConnectionString. Readers return the
    /// procedure's rows; writers return the ID the procedure selects.
    /// </summary>
    public static class StoredProceduresManager
    {
        #region calendar entry types and entries

        public static DataTable GetCalendarEntryTypes(string lang)
        {
            return Db.Procedure("GetCalendarEntryTypes", Lang(lang));
        }

        public static DataTable GetCalendarEntryByID(string lang, ulong calendarEntryId)
        {
            return Db.Procedure("GetCalendarEntryByID", Lang(lang),
                Db.Param("@calendarEntryID", SqlDbType.BigInt, (long)calendarEntryId));
        }

        /// <summary>The entries of the users (IDs separated by ";") that touch the period.</summary>
        public static DataTable GetCalendarEntriesOfUsers(string lang, string userIds, DateTime startDate, DateTime endDate, bool getInvisible)
        {
            return Db.Procedure("GetCalendarEntriesOfUsers", Lang(lang),
                Db.Param("@userIDs", SqlDbType.NVarChar, userIds ?? string.Empty),
                Db.Param("@startDate", SqlDbType.DateTime, startDate),
                Db.Param("@endDate", SqlDbType.DateTime, endDate),
                Db.Param("@getInvisible", SqlDbType.Bit, getInvisible));
        }

        /// <summary>The entries in which the users (IDs separated by ";") are deputies.</summary>
        public static DataTable GetCalendarEntriesOfDeputies(string lang, string deputyIds, DateTime startDate, DateTime endDate, bool getInvisible)
        {
            return Db.Procedure("GetCalendarEntriesOfDeputies", Lang(lang),
                Db.Param("@deputyIDs", SqlDbType.NVarChar, deputyIds ?? string.Empty),
                Db.Param("@startDate", SqlDbType.DateTime, startDate),
                Db.Param("@endDate", SqlDbType.DateTime, endDate),
                Db.Param("@getInvisible", SqlDbType.Bit, getInvisible));
        }

        public static DataTable GetEntriesForCurrentView(string lang, string userIds, DateTime startDate, DateTime endDate, ulong loggedUserId, bool getInvisible)
        {
            return Db.Procedure("GetEntriesForCurrentView", Lang(lang),
                Db.Param("@userIDs", SqlDbType.NVarChar, userIds ?? string.Empty),
                Db.Param("@startDate", SqlDbType.DateTime, startDate),
                Db.Param("@endDate", SqlDbType.DateTime, endDate),
                Db.Param("@loggedUserID", SqlDbType.BigInt, (long)loggedUserId),
                Db.Param("@getInvisible", SqlDbType.Bit, getInvisible));
        }

        public static DataTable GetEntriesForCurrentViewForAllUsers(string lang, DateTime startDate, DateTime endDate, bool getInvisible)
        {
            return Db.Procedure("GetEntriesForCurrentViewForAllUsers", Lang(lang),
                Db.Param("@startDate", SqlDbType.DateTime, startDate),
                Db.Param("@endDate", SqlDbType.DateTime, endDate),
                Db.Param("@getInvisible", SqlDbType.Bit, getInvisible));
        }

        public static DataTable GetOvertimeEntriesOfUser(string lang, ulong userId, DateTime startDate, DateTime endDate)
        {
            return Db.Procedure("GetOvertimeEntriesOfUser", Lang(lang),
                Db.Param("@userID", SqlDbType.BigInt, (long)userId),
                Db.Param("@startDate", SqlDbType.DateTime, startDate),
                Db.Param("@endDate", SqlDbType.DateTime, endDate));
        }

        public static DataTable GetOvertimeEntriesOfUsers(string lang, string userIds, DateTime startDate, DateTime endDate)
        {
            return Db.Procedure("GetOvertimeEntriesOfUsers", Lang(lang),
                Db.Param("@userIDs", SqlDbType.NVarChar, userIds ?? string.Empty),
                Db.Param("@startDate", SqlDbType.DateTime, startDate),
                Db.Param("@endDate", SqlDbType.DateTime, endDate));
        }

        /// <summary>
        /// Stores the entry (a new one when its ID is 0) with a change record of the given change
        /// type, made by changerUserId, and returns the entry's ID. The comment arrives escaped for
        /// a SQL literal (quotes doubled) and is stored unescaped.
        /// </summary>
        public static ulong SetCalendarEntry(ulong changerUserId, CalendarEntry calEntry, string calEntryChange, string escapedComment)
        {
            DataTable table = Db.Procedure("SetCalendarEntry",
                Db.Param("@calendarEntryID", SqlDbType.BigInt, (long)calEntry.ID),
                Db.Param("@userID", SqlDbType.BigInt, (long)OwnerId(calEntry)),
                Db.Param("@entryStart", SqlDbType.DateTime, calEntry.EntryStart),
                Db.Param("@entryEnd", SqlDbType.DateTime, calEntry.EntryEnd),
                Db.Param("@caption", SqlDbType.NVarChar, calEntry.Caption ?? string.Empty),
                Db.Param("@calendarEntryTypeID", SqlDbType.Int, calEntry.Type.ID),
                Db.Param("@changerUserID", SqlDbType.BigInt, (long)changerUserId),
                Db.Param("@calendarEntryChangeTypeID", SqlDbType.VarChar, calEntryChange),
                Db.Param("@deputyID", SqlDbType.BigInt, UserId(calEntry.Deputy)),
                Db.Param("@calendarEntryDayTimeID", SqlDbType.VarChar, calEntry.EntryDayTime != null ? calEntry.EntryDayTime.ID : null),
                Db.Param("@overTimeMinutes", SqlDbType.Int, calEntry.OverTimeMinutes),
                Db.Param("@comment", SqlDbType.NVarChar, Unescape(escapedComment)),
                Db.Param("@approveCount", SqlDbType.Int, calEntry.ApproveCount),
                Db.Param("@StartNachmittag", SqlDbType.Int, calEntry.StartNachmittag ? 1 : 0),
                Db.Param("@EndVormittag", SqlDbType.Int, calEntry.EndVormittag ? 1 : 0),
                Db.Param("@deputy2Id", SqlDbType.BigInt, UserId(calEntry.Deputy2)),
                Db.Param("@deputy3Id", SqlDbType.BigInt, UserId(calEntry.Deputy3)),
                Db.Param("@deputy4Id", SqlDbType.BigInt, UserId(calEntry.Deputy4)),
                Db.Param("@deputy5Id", SqlDbType.BigInt, UserId(calEntry.Deputy5)),
                Db.Param("@isOverTimeCustom", SqlDbType.Bit, calEntry.IstOverTimeCustom),
                // 0: no group; the procedure keeps a stored group then.
                Db.Param("@groupId", SqlDbType.BigInt, calEntry.GroupId > 0 ? (object)(long)calEntry.GroupId : null),
                Db.Param("@subtractedFromZE", SqlDbType.Bit, calEntry.SubtractedFromZE));

            return FirstId(table);
        }

        /// <summary>
        /// Stores an overtime entry set by hand (a new one when its ID is 0) with a change record
        /// and returns its ID. overTimeMade tells whether the minutes were worked or corrected; the
        /// procedure stores the entry's minutes either way.
        /// </summary>
        public static ulong SetManualOverTimeEntry(ulong changerUserId, CalendarEntry calEntry, bool overTimeMade, string calEntryChange)
        {
            DataTable table = Db.Procedure("SetManualOverTimeEntry",
                Db.Param("@calendarEntryID", SqlDbType.BigInt, (long)calEntry.ID),
                Db.Param("@userID", SqlDbType.BigInt, (long)OwnerId(calEntry)),
                Db.Param("@entryStart", SqlDbType.DateTime, calEntry.EntryStart),
                Db.Param("@entryEnd", SqlDbType.DateTime, calEntry.EntryEnd),
                Db.Param("@caption", SqlDbType.NVarChar, calEntry.Caption ?? string.Empty),
                Db.Param("@calendarEntryTypeID", SqlDbType.Int, calEntry.Type.ID),
                Db.Param("@changerUserID", SqlDbType.BigInt, (long)changerUserId),
                Db.Param("@calendarEntryChangeTypeID", SqlDbType.VarChar, calEntryChange),
                Db.Param("@overTimeMinutes", SqlDbType.Int, calEntry.OverTimeMinutes),
                Db.Param("@comment", SqlDbType.NVarChar, calEntry.Comment),
                Db.Param("@entryTimeStamp", SqlDbType.DateTime, calEntry.EntryTimeStamp > new DateTime(1900, 1, 1) ? (object)calEntry.EntryTimeStamp : null));

            return FirstId(table);
        }

        #endregion

        #region users

        public static DataTable GetUser(ulong userId, string lang, string unitUserTypeId)
        {
            return Db.Procedure("GetUser",
                Db.Param("@userID", SqlDbType.BigInt, (long)userId),
                Lang(lang),
                Db.Param("@unitUserTypeID", SqlDbType.VarChar, unitUserTypeId));
        }

        /// <summary>
        /// The visible users of the unit (a negative unit ID: of all units) at the level (0: any)
        /// with the unit user type (null: NORMAL and ALIAS). appVisible 0 asks for the users not
        /// visible in the app, any other value for the visible ones.
        /// </summary>
        public static DataTable GetUserList(string lang, int organisationalUnitId, int unitUserLevelId, string unitUserTypeId, int appVisible)
        {
            return Db.Procedure("GetUserList", Lang(lang),
                Db.Param("@organisationalUnitID", SqlDbType.Int, organisationalUnitId),
                Db.Param("@unitUserLevelID", SqlDbType.Int, unitUserLevelId),
                Db.Param("@unitUserTypeID", SqlDbType.VarChar, unitUserTypeId),
                Db.Param("@appVisible", SqlDbType.Bit, appVisible != 0));
        }

        /// <summary>As GetUserList, only users whose surname, first name or personnel number contains the search term.</summary>
        public static DataTable GetUserListByName(string lang, int organisationalUnitId, int unitUserLevelId, string searchTerm, string unitUserTypeId, int appVisible)
        {
            return Db.Procedure("GetUserListByName", Lang(lang),
                Db.Param("@organisationalUnitID", SqlDbType.Int, organisationalUnitId),
                Db.Param("@unitUserLevelID", SqlDbType.Int, unitUserLevelId),
                Db.Param("@searchTerm", SqlDbType.NVarChar, searchTerm),
                Db.Param("@unitUserTypeID", SqlDbType.VarChar, unitUserTypeId),
                Db.Param("@appVisible", SqlDbType.Bit, appVisible != 0));
        }

        public static DataTable GetOrganisationalUnitListOfUser(string lang, ulong userId)
        {
            return Db.Procedure("GetOrganisationalUnitListOfUser", Lang(lang),
                Db.Param("@userID", SqlDbType.BigInt, (long)userId));
        }

        /// <summary>
        /// Stores the user (a new one when its ID is 0) and returns the ID. An empty password keeps
        /// the stored one; the password arrives encrypted. The user's unit is stored when it has one.
        /// </summary>
        public static ulong SetUser(AbsenceUser user, string password, bool appVisible, ulong defaultDeputyId,
            bool userDefinedApproval, bool substitutionRequired, bool teilAbzug)
        {
            DataTable table = Db.Procedure("SetUser",
                Db.Param("@userID", SqlDbType.BigInt, (long)user.ID),
                Db.Param("@surname", SqlDbType.NVarChar, user.SurName),
                Db.Param("@firstname", SqlDbType.NVarChar, user.FirstName),
                Db.Param("@middlename", SqlDbType.NVarChar, user.MiddleName),
                Db.Param("@email", SqlDbType.NVarChar, user.GetEmailForSave),
                Db.Param("@position", SqlDbType.NVarChar, user.Position),
                Db.Param("@loginName", SqlDbType.NVarChar, user.LoginName),
                Db.Param("@loginPassword", SqlDbType.NVarChar, string.IsNullOrEmpty(password) ? null : password),
                Db.Param("@genderValue", SqlDbType.VarChar, GenderValue(user.Gender)),
                Db.Param("@personalNumber", SqlDbType.NVarChar, user.PersonalNumber),
                Db.Param("@birthday", SqlDbType.DateTime, SqlDate(user.Birthday)),
                Db.Param("@entryDate", SqlDbType.DateTime, SqlDate(user.EntryDate)),
                Db.Param("@retirementDate", SqlDbType.DateTime, SqlDate(user.RetirementDate)),
                Db.Param("@defaultDeputyID", SqlDbType.BigInt, (long)defaultDeputyId),
                Db.Param("@defaultDeputy2ID", SqlDbType.BigInt, (long)UserIdOrZero(user.DefaultDeputy2)),
                Db.Param("@defaultDeputy3ID", SqlDbType.BigInt, (long)UserIdOrZero(user.DefaultDeputy3)),
                Db.Param("@defaultDeputy4ID", SqlDbType.BigInt, (long)UserIdOrZero(user.DefaultDeputy4)),
                Db.Param("@defaultDeputy5ID", SqlDbType.BigInt, (long)UserIdOrZero(user.DefaultDeputy5)),
                Db.Param("@organisationalUnitID", SqlDbType.Int, user.OrgUnit != null ? (object)Convert.ToInt32(user.OrgUnit.ID) : null),
                Db.Param("@appVisible", SqlDbType.Bit, appVisible),
                Db.Param("@userDefinedApproval", SqlDbType.Bit, userDefinedApproval),
                Db.Param("@SubstitutionRequired", SqlDbType.Bit, substitutionRequired),
                Db.Param("@teilAbzug", SqlDbType.Bit, teilAbzug),
                Db.Param("@memo", SqlDbType.NVarChar, user.Memo),
                Db.Param("@entryApprovalCount", SqlDbType.Int, user.EntryApprovalCount),
                Db.Param("@obligatorySubstitutes", SqlDbType.Int, user.ObligatorySubstitutionNumber));

            return FirstId(table);
        }

        #endregion

        #region work days

        public static DataTable GetUserWorkDays(ulong userId)
        {
            return Db.Procedure("GetUserWorkDays", Db.Param("@userID", SqlDbType.BigInt, (long)userId));
        }

        /// <summary>Marks the user's current work days as deleted (they stay as history).</summary>
        public static void DeleteUserWorkDays(ulong userId)
        {
            Db.Procedure("DeleteUserWorkDays", Db.Param("@userID", SqlDbType.BigInt, (long)userId));
        }

        public static void SetUserWorkDay(ulong userId, WorkDay workDay)
        {
            Db.Procedure("SetUserWorkDay",
                Db.Param("@userID", SqlDbType.BigInt, (long)userId),
                Db.Param("@weekDay", SqlDbType.Int, (int)workDay.WeekDay),
                Db.Param("@workTime", SqlDbType.Int, workDay.WorkTime),
                Db.Param("@abzugProzent", SqlDbType.Float, (double)workDay.AbzugProzent));
        }

        #endregion

        #region messages and vacation

        /// <summary>Stores the message (a new one when its ID is 0); a new message gets its ID and date.</summary>
        public static void SetUserMailMessage(UserMessage message)
        {
            DataTable table = Db.Procedure("SetUserMailMessage",
                Db.Param("@messageID", SqlDbType.BigInt, (long)message.ID),
                Db.Param("@fromUserID", SqlDbType.BigInt, (long)UserIdOrZero(message.FromUser)),
                Db.Param("@toUserID", SqlDbType.BigInt, (long)UserIdOrZero(message.ToUser)),
                Db.Param("@calendarEntryID", SqlDbType.BigInt, message.CalEntry != null && message.CalEntry.ID > 0 ? (object)(long)message.CalEntry.ID : null),
                Db.Param("@msgSubject", SqlDbType.NVarChar, message.Subject ?? string.Empty),
                Db.Param("@msgBody", SqlDbType.NVarChar, message.Body ?? string.Empty),
                Db.Param("@showActionLinks", SqlDbType.Bit, message.ShowActionLinks),
                Db.Param("@firstEntryId", SqlDbType.BigInt, message.firstEntryId > 0 ? (object)(long)message.firstEntryId : null));

            if (table.Rows.Count == 0)
                return;
            DataRow row = table.Rows[0];
            bool isNew = message.ID == 0;
            message.ID = Convert.ToUInt64(row["messageID"]);
            if (isNew && !row.IsNull("stamp"))
                message.MsgDate = Convert.ToDateTime(row["stamp"]);
        }

        /// <summary>
        /// Sets the vacation expiry date of the user's year (null: no date), creating the year's
        /// row when missing. The procedure's result: true when stored, null when it returned none.
        /// </summary>
        public static bool? SetVacationExpiryDate(ulong userId, int year, DateTime? vacationExpiryDate)
        {
            DataTable table = Db.Procedure("SetVacationExpiryDate",
                Db.Param("@userID", SqlDbType.BigInt, (long)userId),
                Db.Param("@vacationYear", SqlDbType.Int, year),
                Db.Param("@vacationExpiryDate", SqlDbType.DateTime, vacationExpiryDate));

            if (table.Rows.Count == 0 || table.Rows[0].IsNull(0))
                return null;
            return Convert.ToInt32(table.Rows[0][0]) != 0;
        }

        #endregion

        private static System.Data.SqlClient.SqlParameter Lang(string lang)
        {
            return Db.Param("@lang", SqlDbType.NVarChar, string.IsNullOrEmpty(lang) ? "de" : lang);
        }

        private static object UserId(User user)
        {
            return (long)UserIdOrZero(user);
        }

        private static ulong UserIdOrZero(User user)
        {
            return user == null ? 0 : user.ID;
        }

        /// <summary>The entry's user: its User when set with an ID, else its UserID.</summary>
        private static ulong OwnerId(CalendarEntry calEntry)
        {
            ulong userId = UserIdOrZero(calEntry.User);
            return userId != 0 ? userId : calEntry.UserID;
        }

        /// <summary>A value escaped for a SQL literal (quotes doubled) as stored.</summary>
        private static string Unescape(string escaped)
        {
            return escaped == null ? null : escaped.Replace("''", "'");
        }

        /// <summary>Dates SQL's datetime cannot hold (DateTime.MinValue) are sent as NULL.</summary>
        private static object SqlDate(DateTime value)
        {
            return value < new DateTime(1753, 1, 1) ? null : (object)value;
        }

        private static string GenderValue(Gender gender)
        {
            switch (gender)
            {
                case Gender.male: return "male";
                case Gender.female: return "female";
                default: return null;
            }
        }

        private static ulong FirstId(DataTable table)
        {
            if (table.Rows.Count == 0 || table.Rows[0].IsNull(0))
                return 0;
            return Convert.ToUInt64(table.Rows[0][0]);
        }
    }
}
