' Brings the time-recording database schema up to date on SQL Server and holds one-off data
' repairs for vacation years, calendar-entry day counts and New Year's Day.
' UpdateZeitErfassungDatabase runs a fixed sequence of schema steps. Each step is guarded by an
' existence check through DatabaseTableExists/DatabaseColumnExists or
' Contect.ExistTable/ExistColumn, and each sits in its own Try, so a failing step is logged and
' the following steps still run. RecalculateYearsData drives RecalculateYearDataOfUser, which
' rewrites vacation limits year by year and takes the carried-over leave from LoadLeaveOfPrevYear.
' CalendarEntryDaysUpdate and FixNewYearsDay apply data corrections through the same _connection,
' the first one inside a transaction.
Option Explicit On
Option Strict On

Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils.Data.BL.Extensions
Imports EvroLor.Utils.Data.DAL


Partial Public Class AbsenceManager
#Region "Declares"

#End Region

#Region "Methode"

#Region "Update-Methods"
    ''' <summary>
    ''' The order of the steps matters: a table must be created before a later step adds columns to
    ''' it or updates it. For example, TimeUeberstundenEintraege is created before zeitTyp,
    ''' calendarEntryId and korrektur are added, and korrektur must exist before the kontoTyp update
    ''' writes to it. Exceptions are logged with the failing query text and never rethrown, so the
    ''' caller cannot see which steps failed.
    ''' </summary>
    Private Sub UpdateZeitErfassungDatabase()
        ' The assembly version is only written into the log messages, so a failed step can be
        ' matched to the build that ran it.
        Dim curVer As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim query As String = String.Empty
        Try
            If Contect.ExistTable("TimeSetting") = False Then
                ' Every occurrence of the uppercase text "GO" is removed before the script is sent
                ' as a single command. This strips the batch separators, but it also means that
                ' text must not appear anywhere else in the script.
                query = My.Resources.Create_ZE_Tables
                _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("query:{0}", query), LogAppModul.None)

        End Try
        Try
            ' This step has no existence check here, so the script runs again on every call to the
            ' update.
            query = My.Resources.Script_CreateTable_AutoPauseDeduct
            _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [auto pause deduction]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            query = My.Resources.Script_CreateTable_AutoWorktime
            _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [auto worktime settings]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try
        Try
            If Not Contect.ExistTable("TimeKunde") Then
                query = My.Resources.Script_CreateTable_WaWi
                _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [wawi]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try
        Try
            ' Rows that already exist receive 0 in the new NOT NULL column through the DEFAULT
            ' constraint.
            If DatabaseTableExists("TimeTable") AndAlso Not DatabaseColumnExists("TimeTable", "kundeId") Then
                query = "ALTER TABLE [dbo].[TimeTable] ADD [kundeId] [bigint] NOT NULL DEFAULT (0)"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [customerID column to TimeTable]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            ' This insert is not guarded either and is sent on every run, like the auto-pause and
            ' auto-worktime scripts.
            query = My.Resources.Script_InsertInto_KundeNone
            _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [Kunde 'None' (default for: no Kunde selected)]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try
        Try
            ' This step checks for the table and column through Contect, while most other steps
            ' use this class's own INFORMATION_SCHEMA helpers.
            If Contect.ExistTable("TimeTableUserState") AndAlso Not Contect.ExistColumn("TimeTableUserState", "currentKundeID") Then
                query = My.Resources.Script_AlterTable_TimeTableUserState_StoredCustomer
                _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [Kunde 'None' (default for: no Kunde selected)]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try
        Try
            ' Both ALTERs share one Try. If the first one throws, the second is skipped on this
            ' run and only tried again on the next call.
            If DatabaseTableExists("TimeUeberstunden") AndAlso Not DatabaseColumnExists("TimeUeberstunden", "aktiv") Then
                query = "ALTER TABLE [dbo].[TimeUeberstunden] ADD [aktiv] [bit] NOT NULL DEFAULT (1)"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
            If DatabaseTableExists("TimeUeberstundenSonderkonto") AndAlso Not DatabaseColumnExists("TimeUeberstundenSonderkonto", "aktiv") Then
                query = "ALTER TABLE [dbo].[TimeUeberstundenSonderkonto] ADD [aktiv] [bit] NOT NULL DEFAULT (1)"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [bit 'aktiv' in 'TimeUeberstunden' und 'TimeUeberstundenSonderkonto']; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If Not DatabaseTableExists("TimeUeberstundenEintraege") Then
                query = My.Resources.CreateTable_UeberstundenEintraege
                _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [Tabelle für Überstundeneinträge]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If DatabaseTableExists("TimeTable") AndAlso Not DatabaseColumnExists("TimeTable", "autoWorktime") Then
                query = My.Resources.Script_AlterTable_TimeTableAutoWorktime
                _connection.ThreadSafeQueryCommand(query.Replace("GO", ""), True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [autoWorktime column to TimeTable]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If DatabaseTableExists("TimeUeberstunden") AndAlso Not DatabaseColumnExists("TimeUeberstunden", "berVerfahrenAutoPause") Then
                query = "ALTER TABLE [dbo].[TimeUeberstunden] ADD [berVerfahrenAutoPause] [int] NOT NULL DEFAULT (0)"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
            If DatabaseTableExists("TimeUeberstundenSonderkonto") AndAlso Not DatabaseColumnExists("TimeUeberstundenSonderkonto", "berVerfahrenAutoPause") Then
                query = "ALTER TABLE [dbo].[TimeUeberstundenSonderkonto] ADD [berVerfahrenAutoPause] [int] NOT NULL DEFAULT (0)"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [Protokollierung des aktiven Berechnungsverfahren im 'TimeUeberstunden' und 'TimeUeberstundenSonderkonto']; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If DatabaseTableExists("TimeUeberstundenEintraege") AndAlso Not DatabaseColumnExists("TimeUeberstundenEintraege", "zeitTyp") Then
                ' Existing rows receive zeitTyp 20 through the default. Rows inserted later
                ' without a value get 20 as well.
                query = "ALTER TABLE [dbo].[TimeUeberstundenEintraege] ADD [zeitTyp] [int] NOT NULL DEFAULT (20)"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [zeitTyp column to TimeUeberstundenEintraege]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If DatabaseTableExists("TimeUeberstundenEintraege") AndAlso Not DatabaseColumnExists("TimeUeberstundenEintraege", "calendarEntryId") Then
                ' The column is nullable, so existing rows keep NULL and have no linked calendar
                ' entry.
                query = "ALTER TABLE [dbo].[TimeUeberstundenEintraege] ADD [calendarEntryId] [bigint] NULL"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [calendarEntryId column to TimeUeberstundenEintraege]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If DatabaseTableExists("TimeUeberstundenEintraege") AndAlso Not DatabaseColumnExists("TimeUeberstundenEintraege", "korrektur") Then
                query = "ALTER TABLE [dbo].[TimeUeberstundenEintraege] ADD [korrektur] [int] NOT NULL DEFAULT (0)"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [korrektur column to TimeUeberstundenEintraege]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If DatabaseTableExists("TimeUeberstundenEintraege") Then
                ' This update runs on every call, but after the first successful run no rows have
                ' kontoTyp 0 left, so later runs change nothing. It depends on the korrektur
                ' column added just above.
                query = "UPDATE TimeUeberstundenEintraege SET kontoTyp = 2, korrektur = 1 WHERE kontoTyp = 0"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [kontoTyp 0 auf kontoTyp 2]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try

        Try
            If Not DatabaseTableExists("TimeShadowUeberstunden") Then
                ' The table is created only when it is missing. Its kontostand defaults to 0 and
                ' aktiv defaults to 1 for new rows.
                query = "CREATE TABLE [dbo].[TimeShadowUeberstunden] (" _
                                      & "[id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL," _
                                      & "[userID] [bigint] NOT NULL," _
                                      & "[zeitraumVon] [DateTime] NOT NULL," _
                                      & "[zeitraumBis] [DateTime] NOT NULL," _
                                      & "[kontostand] [bigint] NOT NULL DEFAULT ((0))," _
                                      & "[erstelltUserID] [bigint] NULL," _
                                      & "[erstelltAm] [DateTime] NULL," _
                                      & "[geaendertUserID] [bigint] NULL," _
                                      & "[geaendertAm] [DateTime] NULL," _
                                      & "[aktiv] [bit] NOT NULL DEFAULT (1) " _
                                      & ")"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [neue Shattentabelle für Arbeitszeitstaende der Monate]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try


        Try
            ' As with the aktiv and berVerfahrenAutoPause pairs, a failure on the first table also
            ' skips the second until the next run.
            If DatabaseTableExists("TimeUeberstunden") AndAlso Not DatabaseColumnExists("TimeUeberstunden", "kommentar") Then
                query = "ALTER TABLE [dbo].[TimeUeberstunden] ADD [kommentar] nvarchar(2048) NOT NULL DEFAULT ('')"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
            If DatabaseTableExists("TimeUeberstundenSonderkonto") AndAlso Not DatabaseColumnExists("TimeUeberstundenSonderkonto", "kommentar") Then
                query = "ALTER TABLE [dbo].[TimeUeberstundenSonderkonto] ADD [kommentar] nvarchar(2048) NOT NULL DEFAULT ('')"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            ' The message is built into a local first only so that the logging call stays short.
            ' The logged content has the same form as the other steps.
            Dim message As String = String.Format("Update ZE-DB [nvarchar(2048) 'kommentar' in 'TimeUeberstunden' und 'TimeUeberstundenSonderkonto']; query:{0}; (version:{1})", query, curVer)
            AppLogManager.Error(ex, message, LogAppModul.None)
        End Try

        Try
            If Not DatabaseTableExists("RevKommentare") Then
                ' Comments are attached generically through the pair kontextId and kontextTypId
                ' instead of a foreign key to one particular table.
                query = "CREATE TABLE [dbo].[RevKommentare] (" _
                                      & "[id] [bigint] IDENTITY(1,1) PRIMARY KEY NOT NULL," _
                                      & "[kommentar] nvarchar(2048) NOT NULL," _
                                      & "[kontextId] [bigint] NOT NULL," _
                                      & "[kontextTypId] [bigint] NOT NULL," _
                                      & "[erstelltUserID] [bigint] NULL," _
                                      & "[erstelltAm] [DateTime] NULL," _
                                      & "[geaendertUserID] [bigint] NULL," _
                                      & "[geaendertAm] [DateTime] NULL " _
                                      & ")"
                _connection.ThreadSafeQueryCommand(query, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("Update ZE-DB [neue Tabelle für Kommentare der Änderungen der Objekte]; query:{0}; (version:{1})", query, curVer), LogAppModul.None)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same INFORMATION_SCHEMA.COLUMNS query as DatabaseColumnExists. Only SQL Server is
    ''' supported; any other engine throws NotImplementedException before a query is sent. A Nothing
    ''' name is treated as "", and single quotes are doubled so the name stays inside the SQL string
    ''' literal.
    ''' </summary>
    Public Function DatabaseFieldExists(ByVal tablename As String, ByVal feldname As String) As Boolean
        Dim _result As Boolean = False
        Dim query As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Sqlite
                Throw New NotImplementedException
            Case DbEngine.Sqlserver
                query = String.Format("IF EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE  TABLE_NAME='" & If(tablename, "").Replace("'", "''") & "' AND COLUMN_NAME='" & If(feldname, "").Replace("'", "''") & "') SELECT 1 AS res ELSE SELECT 0 AS res;")
            Case Else
                Throw New NotImplementedException
        End Select

        ' The query always returns exactly one row holding 1 or 0 in "res". The Else branch is
        ' only reached if no row comes back, and then False is returned.
        Dim reader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader()
        If reader.Read Then
            ' The 1 or 0 in "res" is read as a Boolean. If the value cannot be read, False is
            ' returned.
            _result = SafeReaders.GetValueAsBooleanOrDefault(reader, "res", False)
            reader.Close()
        Else
            reader.Close()
            Return _result
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Matches on TABLE_NAME alone, so a table of that name in any schema counts.
    ''' INFORMATION_SCHEMA.TABLES also lists views, so a view with that name would return True as
    ''' well.
    ''' </summary>
    Public Function DatabaseTableExists(ByVal tablename As String) As Boolean
        Dim _result As Boolean = False
        Dim query As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Sqlite
                Throw New NotImplementedException
            Case DbEngine.Sqlserver
                query = String.Format("IF EXISTS (SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE  TABLE_NAME='" & If(tablename, "").Replace("'", "''") & "') SELECT 1 AS res ELSE SELECT 0 AS res;")
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader()
        ' The reader is closed on both paths, whether or not a row was read, before the result is
        ' returned.
        If reader.Read Then
            _result = SafeReaders.GetValueAsBooleanOrDefault(reader, "res", False)
        End If
        reader.Close()
        Return _result
    End Function

    Public Function DatabaseColumnExists(ByVal tablename As String, ByVal columnname As String) As Boolean
        Dim _result As Boolean = False
        Dim query As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Sqlite
                Throw New NotImplementedException
            Case DbEngine.Sqlserver
                ' Matches only the table and column names, without a schema, in the same way as
                ' DatabaseTableExists.
                query = String.Format("IF EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE  TABLE_NAME='" & If(tablename, "").Replace("'", "''") & "' AND COLUMN_NAME='" & If(columnname, "").Replace("'", "''") & "') SELECT 1 AS res ELSE SELECT 0 AS res;")
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader()
        If reader.Read Then
            _result = SafeReaders.GetValueAsBooleanOrDefault(reader, "res", False)
        End If
        reader.Close()
        Return _result
    End Function

#End Region

    ''' <summary>
    ''' Recalculates from 2015 onward for users whose RetirementDate is after 1 Jan 2016. Users who
    ''' retired earlier are left untouched. The result variable is never changed, so the function
    ''' returns False in every case.
    ''' </summary>
    Private Function RecalculateYearsData() As Boolean
        Dim result As Boolean = False
        Dim users = GetUserListLight(New OrganisationalUnit(-1, ""), 2, False, "NORMAL")
        For Each activeUser In users.Where(Function(ByVal usr As AbsenceUser) usr.RetirementDate > New Date(2016, 1, 1))
            RecalculateYearDataOfUser(activeUser, 2015)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Does nothing if the user has no data for actYear. Otherwise it rewrites every later year
    ''' that is not manually maintained. Example: with actYear 2015 and years {2014, 2015, 2016,
    ''' 2017}, only 2016 and 2017 are rewritten, and a year for which IsManualVacationData is true
    ''' is skipped.
    ''' </summary>
    Private Sub RecalculateYearDataOfUser(ByVal u As AbsenceUser, ByVal actYear As Integer)
        Dim years = GetUsersYearsList(u, False)
        If Not years.Contains(actYear) Then
            Return
        End If
        ' The carry-over for year y is read from the figures of year y-1. When the list is
        ' ascending, a year rewritten earlier in this loop therefore feeds the next one.
        For Each y As Integer In years
            If IsManualVacationData(u, y) Then Continue For
            If y <= actYear Then Continue For
            Dim begin As New DateTime(y, 1, 1)
            Dim [end] As New DateTime(y, 12, 31)

            ' u is replaced each time with a copy loaded for the full calendar year y. All
            ' following values, including the user passed to LoadLeaveOfPrevYear, come from that
            ' reload.
            u = GetUserWithFullCalculationDetailsEx(u.ID, begin, [end], True)
            ' The spare leave is reset to the user's default annual leave before the limit is
            ' written, so any earlier value for that year is overwritten.
            u.ActualCalendarEntries.SpareLeaveInDays = u.DefaultAnnualLeave
            SetVacationLimit(u, y, u.ActualCalendarEntries.SpareLeaveInDays, u.DefaultVacationExpiryDate, LoadLeaveOfPrevYear(y, u), 0, u.ActualCalendarEntries.LeavePaidInDays, 0, "", False, False, "")
        Next
    End Sub

    ''' <summary>
    ''' Ermittle aus dem Vorjahr aus dem Kontostand die Resttage Urlaub
    ''' </summary>
    ''' <param name="year">das aktuelle Jahr</param>
    ''' <param name="u">User</param>
    ''' <returns>Anzahl Resttage Urlaub des Vorjahres</returns>
    Public Function LoadLeaveOfPrevYear(ByVal year As Integer, ByVal u As AbsenceUser) As Decimal
        Try
            ' The range covers the whole previous calendar year. For example, year 2017 gives
            ' 2016-01-01 to 2016-12-31.
            Dim begin As New Date(year, 1, 1)
            begin = begin.AddYears(-1)
            Dim ende As New Date(year, 12, 31)
            ende = ende.AddYears(-1)
            ' If the user has no data for the previous year, there is nothing to carry over and
            ' the result is 0.
            If Not GetUsersYearsList(u, False).Contains(begin.Year) Then
                Return 0
            End If
            u = GetUserWithFullCalculationDetailsEx(u.ID, begin, ende, True, True, True)
            Dim expiration = u.ActualCalendarEntries.LeaveExpiration
            Dim remainingLeaveinDays As Decimal = 0
            ' The result depends on today's date, not on the year passed in. Until LeaveExpiration
            ' is reached, or when no expiration is set, the whole carry-over counts; after that
            ' the expired days are subtracted. Example: remaining 5, carried 3, expired 2, paid 1
            ' gives 5+3-1=7 before expiry and 5+(3-2)-1=5 after it.
            If Not expiration.HasValue OrElse Date.Now <= expiration.Value Then
                'Urlaub noch verfügbar
                remainingLeaveinDays = u.ActualCalendarEntries.GetRemainingLeaveInDays(GetGlobalParameter("CALCULATE_APPLICATIONS", True) = "1") + u.ActualCalendarEntries.LeaveOfPrevYearInDays
                remainingLeaveinDays -= u.ActualCalendarEntries.LeavePaidInDays
            Else
                'Urlaub verfallen
                remainingLeaveinDays = u.ActualCalendarEntries.GetRemainingLeaveInDays(GetGlobalParameter("CALCULATE_APPLICATIONS", True) = "1") + (u.ActualCalendarEntries.LeaveOfPrevYearInDays - u.ActualCalendarEntries.ExpiredLeaveInDays)
                remainingLeaveinDays -= u.ActualCalendarEntries.LeavePaidInDays
            End If
            Return remainingLeaveinDays
        Catch ex As Exception
            ' Any exception is logged and the function falls through to return 0, so a failure
            ' looks the same to the caller as having no leave left.
            AppLogManager.Error(ex, LogAppModul.None)
        End Try
        Return 0
    End Function

    Private Function CalendarEntryDaysUpdate() As Boolean
        Dim query As String = String.Empty
        ' Runs only once per database. The flag is set at the end of the Try, so when the work
        ' throws, the flag stays unset and the update runs again on the next call.
        If GetGlobalParameter("CALENDAR_ENTRY_DAYS_UPDATED", True) = "1" Then
            Return True
        End If
        AppLogManager.Info("CalendarEntryDaysUpdate, start", LogAppModul.None)
        Try
            ' The whole update runs inside one transaction on _connection. The transaction is
            ' closed in Finally whether the work succeeds or fails.
            _connection.BeginTransaction()

            Dim validationDateTime As Date
            Dim reader As DataTableReader
            Dim threadSafe As Boolean = False

            Select Case _connection.Engine
                Case DbEngine.Sqlite
                    Throw New NotImplementedException
                Case DbEngine.Sqlserver
                    query = My.Resources.MSSQL_GetFirstCalendarEntryCreateChangeDate
                Case Else
                    Throw New NotImplementedException
            End Select

            reader = _connection.ThreadSafeQueryCommand(query, threadSafe).CreateDataReader()
            ' Only the last row read is kept. If the query returns no rows, validationDateTime
            ' stays Date.MinValue, and that selects the Else branch further down.
            Do While reader.Read
                validationDateTime = SafeReaders.GetValueAsDateTime(reader, "changeDateTime").GetValueOrDefault()
            Loop
            reader.Close()

            Select Case _connection.Engine
                Case DbEngine.Sqlite
                    Throw New NotImplementedException
                Case DbEngine.Sqlserver
                    query = My.Resources.MSSQL_GetFirstCalendarEntryTimeStamp
                Case Else
                    Throw New NotImplementedException
            End Select

            Dim currentTimeStamp As Date
            reader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader()
            ' Same pattern as above: if no row comes back, currentTimeStamp stays Date.MinValue.
            Do While reader.Read
                currentTimeStamp = SafeReaders.GetValueAsDateTime(reader, "entryTimeStamp").GetValueOrDefault()
            Loop
            reader.Close()

            Dim useDays As Integer = 0
            ' useDays becomes 1 only when the first entry's timestamp is earlier than the change
            ' date. For example, a timestamp of 2019-03-01 against a change date of 2020-01-01
            ' gives useDays 1.
            If currentTimeStamp < validationDateTime Then
                useDays = 1
            End If

            If Not validationDateTime.Equals(Date.MinValue) Then
                ' The "s" format gives a culture-independent yyyy-MM-ddTHH:mm:ss text, which is
                ' inserted into the resource SQL together with useDays.
                query = String.Format(My.Resources.MSSQL_UpdateFieldsValidAndUseDays, validationDateTime.ToString("s"), useDays)
                _connection.ThreadSafeQueryCommand(query, True)

                Dim calendarEntryIds = GetCalendarEntryIDsByCalculationFlags(False, True)
                Dim entry As CalendarEntry
                Dim total As Integer = calendarEntryIds.Count
                Dim current As Integer = 0
                ' total / 100 is a Double. Convert.ToInt32 rounds it to the nearest integer, with
                ' ties going to the even number, and Math.Max keeps the step at least 1 so Mod
                ' never divides by zero. For example, 250 entries give 2.5, which becomes 2, and
                ' 50 entries give 0.5, which is raised to 1.
                Dim progress As Integer = Convert.ToInt32(Math.Max(1, total / 100))
                RaiseEvent UpdateDbProgress(0, total)
                For Each calendarEntryId In calendarEntryIds
                    entry = GetCalendarEntryByID(calendarEntryId, True)
                    ' Overtime entries only get their day flags set. All other entries have their
                    ' day counts recalculated.
                    If Not (entry.Type.IsOvertime) Then
                        SetCalendarEntryDays(entry, Nothing, threadSafe)
                    Else
                        SetCalendarEntryDayFlags(entry, False, Nothing, threadSafe)
                    End If
                    current += 1
                    If current Mod progress = 0 Then
                        RaiseEvent UpdateDbProgress(current, total)
                    End If
                Next
                ' Reports completion even when total is not a multiple of the progress step. With
                ' no entries this reports (0, 0).
                RaiseEvent UpdateDbProgress(total, total)
            Else
                Select Case _connection.Engine
                    Case DbEngine.Sqlite
                        Throw New NotImplementedException
                    Case DbEngine.Sqlserver
                        ' No change date was found, so both resource statements are formatted with
                        ' fixed values (1 and 0) and sent together as one command, without a
                        ' per-entry pass.
                        query = String.Format(My.Resources.MSSQL_UpdateFieldValidCalculation, 1) & String.Format(My.Resources.MSSQL_UpdateFieldUseDaysCalculation, 0)
                    Case Else
                        Throw New NotImplementedException
                End Select
                _connection.ThreadSafeQueryCommand(query, threadSafe)
            End If
            SetGlobalParameter("CALENDAR_ENTRY_DAYS_UPDATED", "1")
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.None)
        Finally
            _connection.CloseTransaction()
        End Try
        ' Returns True whether or not the work succeeded. Errors show up only in the log and in
        ' the flag staying unset.
        Return True
    End Function

#Region "FixNewYear"

    Public Function FixNewYearsDay() As Boolean
        Dim query As String = String.Empty

        ' The engine check is outside the Try, so NotImplementedException reaches the caller. A
        ' failing query, by contrast, is logged and returns False.
        Select Case _connection.Engine
            Case DbEngine.Sqlite
                Throw New NotImplementedException
            Case DbEngine.Sqlserver
                query = String.Format(My.Resources.MSSQL_FixNewYear)
            Case Else
                Throw New NotImplementedException
        End Select
        Try
            _connection.ThreadSafeQueryCommand(query, True)
            ' The date cache is cleared only after the query succeeds, so that later reads pick up
            ' the corrected data. On failure the cache is left as it was.
            DateListManager.CacheClear()
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.None)
            Return False
        End Try
        Return True
    End Function

#End Region
#End Region


End Class
