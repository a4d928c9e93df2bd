/*
 * Holds SQL text fragments for SQL Server that callers join into full queries over time entries
 * and user status. A query is built as SELECT, then the matching COLUMNS and FROM pieces, then
 * WHERE with any COND pieces, which end in " AND " and so must be followed by another condition.
 * Joined type and project columns are aliased with type_ and project_ prefixes, because both
 * tables have columns of the same names.
 */
namespace Evrolor.Zeiterfassung.Database
{
    internal static class SQLSnippets
    {
        /// <summary>
        /// Starts with a space and line break so it can be appended straight after "SELECT" without
        /// gluing words together; it pairs with FROM_TimeTableWithTypeAndProject, which defines the
        /// ttt and ttp aliases used here.
        /// </summary>
        public const string COLUMNS_TimeTableWithTypeAndProject =
            " \r\n" +
            "[TimeTable].timestampID, [TimeTable].userID, [TimeTable].timeTableTypeID, [TimeTable].timeStamp, [TimeTable].isStart, [TimeTable].isValid, [TimeTable].isDeleted, [TimeTable].isPending, [TimeTable].comment, [TimeTable].[kundeId], [TimeTable].[autoWorktime], [TimeTable].[isMehrArtbeit],\r\n" +
            "ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,\r\n" +
            "ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor\r\n";

        /// <summary>
        /// Both joins are inner joins, so a time entry whose type or project ID has no matching row
        /// is left out of the result.
        /// </summary>
        public const string FROM_TimeTableWithTypeAndProject =
            " FROM [TimeTable] \r\n" +
            "INNER JOIN [TimeTableType] AS ttt ON [TimeTable].[timeTableTypeID] = ttt.[timeTableTypeID] \r\n" +
            "INNER JOIN [TimeTableProject] AS ttp ON [TimeTable].[projectID] = ttp.[timeTableProjectID]\r\n";

        /// <summary>
        /// Selects every column of TimeTable with no joins, so the result has no type_ or project_
        /// columns.
        /// </summary>
        public const string COLUMNS_TimeTableWithTypeAndProjectTest =
            " \r\n" +
            "* ";

        public const string FROM_TimeTableWithTypeAndProjectTest =
            " FROM [TimeTable] ";

        /// <summary>
        /// Ends in " AND ", so it must be followed by a further condition.
        /// </summary>
        public const string COND_EntryNotDeleted =
            " ([TimeTable].[isDeleted] = 0) AND ";

        public const string COND_FromToWithDayLogic =
            "\r\n" +
            "([TimeTable].[timeStamp] BETWEEN ((\r\n" +
            "    SELECT TOP (1) [fse].[timeStamp]\r\n" +
            "    FROM [TimeTable] AS [fse]\r\n" +
            "    WHERE ([fse].[timeStamp] >= @startTime) AND ([fse].[isStart] = 1) AND ([fse].[timeTableTypeID] = 0) AND ([fse].[isDeleted] = 0)\r\n" +
            "    ORDER BY [fse].[timeStamp]\r\n" +
            "    )) AND ((\r\n" +
            "    SELECT TOP (1) [lee].[timeStamp]\r\n" +
            "    FROM [TimeTable] AS [lee]\r\n" +
            "    WHERE (((\r\n" +
            "        SELECT TOP (1) [cse].[timeStamp]\r\n" +
            "        FROM [TimeTable] AS [cse]\r\n" +
            "        WHERE ([cse].[timeStamp] <= [lee].[timeStamp]) AND ([cse].[isStart] = 1) AND ([cse].[timeTableTypeID] = 0) AND ([cse].[isDeleted] = 0)\r\n" +
            "        ORDER BY [cse].[timeStamp] DESC\r\n" +
            "        )) <= @endTime) AND ([lee].[isStart] = 0) AND ([lee].[timeTableTypeID] = 0) AND ([lee].[isDeleted] = 0)\r\n" +
            "    ORDER BY [lee].[timeStamp] DESC\r\n" +
            "    ))) AND ";

        /// <summary>
        /// The inner join on runningProject drops users with no matching project, while the left
        /// join keeps users whose pausedType has no match, with their type_ columns NULL.
        /// </summary>
        public const string SELECTFROM_StatusWithJoins =
"SELECT  [TimeTableUserState].[userID], [TimeTableUserState].[isPaused],\r\n" +
"[TimeTableUserState].[currentKundeID],\r\n" +
"ttt.[timeTableTypeID] AS type_timeTableTypeID, ttt.[isAbsence] AS type_isAbsence, ttt.[isOutOfOffice] AS type_isOutOfOffice, ttt.[isEnabled] AS type_isEnabled, ttt.[isVisible] AS type_isVisible, ttt.[isCustom] AS type_isCustom, ttt.[timeTableType] AS type_timeTableType, ttt.[timeTableType_DE] AS type_timeTableType_DE, ttt.[syncExchange] AS type_syncExchange, ttt.[sendMail] AS type_sendMail, ttt.[foreColor] AS type_foreColor, ttt.[backColor] AS type_backColor,\r\n" +
"ttp.[timeTableProjectID] AS project_timeTableProjectID, ttp.[isAbsence] AS project_isAbsence, ttp.[isOutOfOffice] AS project_isOutOfOffice, ttp.[isEnabled] AS project_isEnabled, ttp.[isVisible] AS project_isVisible, ttp.[isCustom] AS project_isCustom, ttp.[timeTableProject] AS project_timeTableProject, ttp.[timeTableProject_DE] AS project_timeTableProject_DE, ttp.[syncExchange] AS project_syncExchange, ttp.[sendMail] AS project_sendMail, ttp.[foreColor] AS project_foreColor, ttp.[backColor] AS project_backColor\r\n" +
"FROM [TimeTableUserState]\r\n" +
"\tINNER JOIN [TimeTableProject] AS ttp ON [TimeTableUserState].runningProject = ttp.timeTableProjectID\r\n" +
"\tLEFT OUTER JOIN [TimeTableType] AS ttt ON [TimeTableUserState].pausedType = ttt.timeTableTypeID";
    }
}
