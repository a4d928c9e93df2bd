' Reads the AbsenceManager's work-day definitions, per-user vacation-limit records, leave expiry
' dates, project lists and holiday lists from the database. Most methods pick an SQL text by
' `_connection.Engine`. Only SQL Server is handled, and the other engines throw
' NotImplementedException. The SQL runs through `_connection.ThreadSafeQueryCommand`, and
' SafeReaders maps each row into a domain object or a single value. Several getters run the same
' MSSQL_GetAnnualLeave query, each reads one column, and the value from the last row read is kept.
' Year 1900 serves as the default record for annual leave and expiry dates. Projects and holidays
' are kept in `_projectCache` and `_holidays` and rebuilt on request or when `_holidaysChanged` is
' set.
Imports Zeiterfassung.DataAccess

Imports EvroLor.DataManagement.DatabaseConnection
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils
Imports EvroLor.UserManagement

Imports System.Data.SqlClient
Imports EvroLor.Utils.Mail
Imports Evrolor.Common

Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Drawing

Partial Public Class AbsenceManager

#Region "Variables"

    ' Expiration

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Builds the list of partial-deduction definitions from the UserWorkDay rows that belong to no
    ''' specific user context (contextTyp 3). Any exception is logged, and the list built so far is
    ''' returned, so callers get an empty or partial list rather than an error.
    ''' </summary>
    Public Function GetAllTeilAbzugDefinicion() As UrlaubsTeilAbzugList

        Dim list As New UrlaubsTeilAbzugList

        Try
            Dim _sql As String = ""
            Select Case _connection.Engine
                Case DataManagement.DbEngine.PERVASIVE
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.SQLServer
                    ' Only rows that are not deleted and are active are loaded, and only those
                    ' with context type 3.
                    _sql = "SELECT * FROM UserWorkDay WHERE geloescht = 0 AND aktiv = 1 AND contextTyp = 3"
                Case Else
                    Throw New NotImplementedException
            End Select

            Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
            While reader.Read()
                Dim teilAbzug As New UrlaubsTeilAbzug()

                teilAbzug.Id = SafeReaders.GetValueAsULong(reader, "id")
                ' A NULL userID becomes 0, so a definition may belong to no user.
                teilAbzug.UserId = SafeReaders.GetValueAsULongOrDefault(reader, "userID", 0)

                ' The weekday number is cast straight to WorkWeekDay with no range check, so an
                ' unknown number becomes an enum value with no name.
                teilAbzug.WeekDay = CType(SafeReaders.GetValueAsInteger(reader, "weekDayID"), WorkWeekDay)
                teilAbzug.IsWorkingDay = SafeReaders.GetValueAsBooleanOrDefault(reader, "isWorkingDay", False)
                ' When abzugProzent is NULL, the deduction defaults to 100 percent. The same
                ' default appears in the other work-day readers.
                teilAbzug.AbzugProzent = SafeReaders.GetValueAsDecimalOrDefault(reader, "abzugProzent", 100)

                list.Add(teilAbzug)
            End While
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.None)
        End Try

        Return list

    End Function

    ''' <summary>
    ''' Returns the historical working-time definitions of one user. These are UserWorkDay rows
    ''' flagged HistArbeitszeitDef = 1 with context type 0. Errors are logged, and the items read so
    ''' far are returned.
    ''' </summary>
    Public Function GetUserHistorischeDefinicion(userId As ULong) As List(Of Evrolor.Common.ArbeitszeitDefinition)

        Dim result As New List(Of Evrolor.Common.ArbeitszeitDefinition)

        Try

            Dim _sql As String = ""
            Select Case _connection.Engine
                Case DataManagement.DbEngine.PERVASIVE
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.SQLServer
                    _sql = "SELECT * FROM UserWorkDay WHERE userID = {0} AND geloescht = 0 AND aktiv = 1 AND HistArbeitszeitDef = 1 AND contextTyp = 0"
                    ' The numeric user id is placed into {0} of the query text.
                    _sql = String.Format(_sql, userId)
                Case Else
                    Throw New NotImplementedException
            End Select

            Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
            While reader.Read()
                Dim item As New Evrolor.Common.ArbeitszeitDefinition()

                item.Id = SafeReaders.GetValueAsULong(reader, "id")
                item.userID = userId
                item.WeekDay = CType(SafeReaders.GetValueAsInteger(reader, "weekDayID"), WorkWeekDay)

                Dim gueltigVon As DateTimeOffset
                ' gueltigVon is read as text and parsed as a DateTimeOffset. A value that is
                ' missing or cannot be parsed falls back to 1 January 1900.
                If DateTimeOffset.TryParse(SafeReaders.GetValueAsString(reader, "gueltigVon"), gueltigVon) Then
                    ' `.Date` keeps only the calendar day in the value's own offset. For example,
                    ' 2021-03-01T08:00:00+01:00 becomes 2021-03-01.
                    item.ValidFrom = gueltigVon.Date
                Else
                    item.ValidFrom = New Date(1900, 1, 1)
                End If

                item.WorkTime = SafeReaders.GetValueAsDecimalOrDefault(reader, "workTime", 0)
                item.Prozentual = SafeReaders.GetValueAsDecimalOrDefault(reader, "prozentual", 0)
                ' Unlike the partial-deduction reader, abzugProzent is read as an integer here,
                ' again with a default of 100.
                item.AbzugProzent = SafeReaders.GetValueAsIntegerOrDefault(reader, "abzugProzent", 100)
                ' The flag is set without reading it because the WHERE clause already returns only
                ' historical rows.
                item.HistArbeitszeitDef = True

                result.Add(item)
            End While
            reader.Close()
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.None)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Loads a user's weekly work days through a stored procedure. There is no exception handling,
    ''' so database errors reach the caller.
    ''' </summary>
    Public Function GetUserWorkDays(ByVal user As User) As WorkDayList

        Dim list As New WorkDayList

        Dim reader As DataTableReader = StoredProceduresManager.GetUserWorkDays(user.ID).CreateDataReader
        While reader.Read()
            Dim tmpDay As WorkDay
            Dim weekDayId As Integer = SafeReaders.GetValueAsIntegerOrDefault(reader, "weekDayID", 0)
            ' Rows whose weekDayID is NULL or 0 are skipped, because GetValueAsIntegerOrDefault
            ' maps NULL to 0.
            If weekDayId <> 0 Then
                ' A NULL workTime becomes 0 through GetValueOrDefault on the nullable integer.
                tmpDay = New WorkDay(CType(weekDayId, WorkWeekDay), SafeReaders.GetValueAsInteger(reader, "workTime").GetValueOrDefault)
                tmpDay.AbzugProzent = SafeReaders.GetValueAsIntegerOrDefault(reader, "abzugProzent", 100)
                list.Add(tmpDay)
            End If
        End While
        reader.Close()

        Return list

    End Function

    ''' <summary>
    ''' Loads an organisational unit's weekly work days from a resource query, formatted with the
    ''' unit id. Only weekday and work time are set, so each day's deduction percent stays at
    ''' WorkDay's own default.
    ''' </summary>
    Public Function GetOrgUnitWorkDays(ByVal orgUnit As OrganisationalUnit) As WorkDayList

        Dim list As New WorkDayList

        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_GetOrganisationalUnitWorkDays, orgUnit.ID)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            list.Add(New WorkDay(CType(SafeReaders.GetValueAsInteger(reader, "weekDayID"), WorkWeekDay), SafeReaders.GetValueAsInteger(reader, "workTime").GetValueOrDefault))
        End While

        Return list
    End Function

    Public Function GetOrgUnitWorkDays() As WorkDayList
        ' The parameterless overload queries organisational unit id 0. The name passed in is not
        ' used by the query.
        Return GetOrgUnitWorkDays(New OrganisationalUnit(0, "placeholder"))
    End Function

    ''' <summary>
    ''' Returns all projects as date lists and serves them from `_projectCache` unless a reload is
    ''' forced.
    ''' </summary>
    Public Function GetProjects(
                               Optional ByVal forceReload As Boolean = False) As DateListCollection

        Dim list As New DateListCollection

        ' A reload happens when it is forced or when the cache is empty. If the database has no
        ' projects, every call queries again.
        If forceReload OrElse _projectCache.Count = 0 Then
            _projectCache.Clear()
            Dim _sql As String = String.Empty
            Select Case _connection.Engine
                Case DataManagement.DbEngine.PERVASIVE
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.SQLServer
                    _sql = My.Resources.MSSQL_GetProjects
                Case Else
                    Throw New NotImplementedException
            End Select

            Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
            While reader.Read()
                Dim tmp As New Datelist
                With tmp
                    ' Id, name and type are assigned before GetDateList and GetDateListUsers are
                    ' called, because both of those receive the half-built `tmp`.
                    .DateListID = SafeReaders.GetValueAsInteger(reader, "dateListID").GetValueOrDefault
                    .DateListName = SafeReaders.GetValueAsString(reader, "dateListName")
                    .DateListType = CType(SafeReaders.GetValueAsInteger(reader, "dateListTypeID").GetValueOrDefault, DateListType)
                    .Dates = Me.GetDateList(tmp, True)
                    .UserList = Me.GetDateListUsers(tmp, True)
                    ' `If(nullable, fallback)` uses the fixed colour value only when the column is
                    ' NULL.
                    .BackColor = If(SafeReaders.GetValueAsInteger(reader, "backColor"), -5383962)
                    .ForeColor = If(SafeReaders.GetValueAsInteger(reader, "foreColor"), -16777216)
                End With
                _projectCache.Add(tmp)
            End While
        End If

        ' The caller gets a new collection, but its Datelist objects are the cached instances.
        ' Changes made to those items show up in later calls.
        list.AddRange(_projectCache)

        Return list

    End Function

    ''' <summary>
    ''' Holt den Jahresurlaub des Vorjahres in Tagen 
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetLeaveOfPrevYear(ByVal usr As AbsenceUser, ByVal year As Integer,
                                       Optional recursive As Boolean = True,
                                       Optional ByVal callOnce As Boolean = False,
                                       Optional ByVal dontSetLeaveOfPrevYear As Boolean = False) As Decimal

        ' An unsaved user (ID 0) has no previous-year leave.
        If usr.ID = 0 Then
            Return 0
        End If

        ' For an imported year, the method calls itself once with recursive = False and callOnce =
        ' True. In that call the imported check is skipped and the block that writes back a zero
        ' cannot run.
        If IsImportedYear(usr, year) AndAlso Not callOnce Then
            Return GetLeaveOfPrevYear(usr, year, False, True)
        End If

        Dim yearToGet As Integer = year
        ' An Integer compared with Nothing is compared with 0. So year 0 is checked against the
        ' entry date as 1900.
        If yearToGet = Nothing Then yearToGet = 1900
        ' Years that begin before the entry date return 0. With entry 2020-06-01, year 2020
        ' returns 0 and year 2021 goes on to the query.
        If New Date(yearToGet, 1, 1) < usr.EntryDate Then
            Return 0
        End If

        Dim result As Decimal
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                ' The query uses the original `year`, not `yearToGet`.
                _sql = String.Format(My.Resources.MSSQL_GetAnnualLeave, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            result = SafeReaders.GetValueAsDecimalOrError(reader, "leaveOfPrevYear")

            ' This block runs only when the stored carry-over is 0, recursion is allowed, and the
            ' user joined on or after 1 January of the previous year. For year 2021, an entry date
            ' of 2020-06-01 qualifies.
            If year >= 1900 AndAlso (result = 0 And recursive And usr.EntryDate >= New Date(year - 1, 1, 1)) Then
                If usr.EntryDate >= New Date(year, 1, 1) Then
                    result = 0
                End If

                ' When the year is not imported and the caller did not suppress it, the result is
                ' saved back through SetRemainingLeaveOfPrevYear. This means a read can also
                ' write. `And` evaluates both operands, so IsImportedYear is always queried here.
                If Not IsImportedYear(usr, year) And Not dontSetLeaveOfPrevYear Then
                    SetRemainingLeaveOfPrevYear(usr, year, result, False)
                End If
            End If

        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Holt die Überstunden des Vorjahres in Stunden
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetOverTimeLeaveOfPrevYearInHours(ByVal usr As AbsenceUser, ByVal year As Integer) As Decimal
        ' Converts minutes to decimal hours, so 90 minutes gives 1.5.
        Return CDec(GetOverTimeLeaveOfPrevYearMinutes(usr, year)) / 60
    End Function

    ''' <summary>
    ''' Holt die Überstunden des Vorjahres in Minuten
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetOverTimeLeaveOfPrevYearMinutes(ByVal usr As AbsenceUser, ByVal year As Integer) As Integer

        ' Uses the same guards as GetLeaveOfPrevYear: user ID 0 and years that start before the
        ' entry date both give 0.
        If usr.ID = 0 Then
            Return 0
        End If

        Dim yearToGet As Integer = year
        If yearToGet = Nothing Then yearToGet = 1900
        If New Date(yearToGet, 1, 1) < usr.EntryDate Then
            Return 0
        End If

        ' Adds up overtime from 1 January of the entry year through 31 December 23:59 of the year
        ' before. For entry 2019-03-10 and year 2022, the range is 2019-01-01 to 2021-12-31 23:59.
        Return GetOvertimeEntriesOfUser(usr, New Date(usr.EntryDate.Year, 1, 1), New Date(year - 1, 12, 31, 23, 59, 0), False, False, True).TotalOvertimeMinutes
    End Function

    Public Function GetDefaultAnnualLeave(ByVal usr As User) As Decimal
        ' The 1900 vacation-limit record holds the user's default annual leave.
        Return GetVLAnnualLeave(usr, 1900)
    End Function

    Public Function GetDefaultVacationExpiryDate(ByVal userId As ULong) As Date?
        ' Reads the default expiry from the 1900 record, or from the global parameter when that
        ' record is missing. A year of 2200 is treated as no expiry and turned into Nothing.
        Dim expiry As Date? = GetLeaveExpirationV3(userId, 1900)
        Dim result As Date? = Nothing
        If expiry.HasValue Then
            If expiry.Value.Year = 2200 Then
                result = Nothing
            Else
                result = expiry.Value
            End If
        End If
        Return result
    End Function

    Public Function GetDefaultVacationExpiryDate(ByVal usr As User) As Date?
        Return GetDefaultVacationExpiryDate(usr.ID)
    End Function

    ''' <summary>
    ''' Holt den Jahresurlaub in Tagen der in Jahr des Vacation Limit Datensatzes
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetVLAnnualLeave(ByVal usr As User, ByVal year As Integer) As Decimal

        ' Returns vacationLimitInDays for the user and year. With no matching row, the Decimal
        ' default of 0 is returned.
        Dim result As Decimal
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_GetAnnualLeave, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            ' If several rows come back, the last one read wins.
            result = SafeReaders.GetValueAsDecimalOrError(reader, "vacationLimitInDays")
        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Holt den Extrajahresurlaub in Tagen der in Jahr des Vacation Limit Datensatzes
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetVLSpecialLeave(ByVal usr As User, ByVal year As Integer) As Decimal

        ' Same query as GetVLAnnualLeave, but reads extraLeave, which is 0 when no row exists.
        Dim result As Decimal
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_GetAnnualLeave, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            result = SafeReaders.GetValueAsDecimalOrError(reader, "extraLeave")
        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Holt den Kommentar zum Extrajahresurlaub inTagen der in Jahr des Vacation Limit Datensatzes
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetVLSpecialLeaveComment(ByVal usr As User, ByVal year As Integer) As String

        ' Returns extraLeaveComment from its own resource query, or an empty string when no row
        ' matches.
        Dim result As String = String.Empty
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_GetExtraLeaveComment, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            result = SafeReaders.GetValueAsString(reader, "extraLeaveComment")
        End While
        reader.Close()

        Return result
    End Function

    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetVLPaidLeavePostExpiry(ByVal usr As User, ByVal year As Integer) As Decimal

        ' Same query as the annual-leave getters, reading leavePaid, which is 0 when no row
        ' exists.
        Dim result As Decimal
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_GetAnnualLeave, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            result = SafeReaders.GetValueAsDecimalOrError(reader, "leavePaid")
        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Prüft ob ein Eintrag für das angegebene Urlaubsjahr vorhanden ist
    ''' </summary>
    ''' <param name="userId">UserId des Benutzers</param>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function IsYearExist(ByVal userId As ULong, ByVal year As Integer) As Boolean
        ' The result is True as soon as any VacationLimit row exists for the user and year. A
        ' failed query is logged and reported as False.
        Dim result As Boolean = False
        Dim _sql As String = String.Format("SELECT * FROM VacationLimit WHERE userID = {0} AND vacationYear = {1}", userId, year)

        Try
            Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
            While reader.Read()
                result = True
            End While
            reader.Close()
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.None)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Turns the global ANNUAL_LEAVE_EXPIRATION parameter, given as month-dash-day, into a date in
    ''' the given year. For example, "03-31" with 2024 gives 2024-03-31.
    ''' </summary>
    Public Function Get_Global_ANNUAL_LEAVE_EXPIRATION(ByVal year As Integer) As Date?
        Dim split As String() = GetGlobalParameter("ANNUAL_LEAVE_EXPIRATION", True).Split("-")
        Dim day As Integer
        Dim month As Integer

        ' A value without exactly one dash uses the default of 1 April. A month or day of 0 means
        ' no expiry and returns Nothing. Text that is not numeric, or a day that does not exist in
        ' that month, throws.
        If split.Length = 2 Then
            day = Convert.ToInt32(split(1))
            month = Convert.ToInt32(split(0))
            If month = 0 OrElse day = 0 Then
                Return Nothing
            End If
        Else
            day = 1
            month = 4
        End If

        Return New Date(year, month, day)
    End Function

    ''' <summary>
    ''' Finds the vacation expiry date for a user and year in order of priority: the user's own row,
    ''' then the global parameter for 1900, then the user setting or default for future years. Any
    ''' found date is moved into the requested year. ExpiratioCount and ExpiratioTime count the
    ''' calls and add up the time spent.
    ''' </summary>
    Public Function GetLeaveExpirationV3(ByVal userId As ULong, ByVal year As Integer) As Date?
        ExpiratioCount = ExpiratioCount + 1

        Dim start As Date = Date.Now

        Dim reader As DataTableReader = Nothing

        Dim result As Date? = Nothing

        Dim _sql As String
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format("SELECT vacationExpiryDate FROM vacationLimit WHERE userID = '{0}' AND vacationYear = '{1}'", userId, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            reader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
            ' If a row exists, its stored expiry date is used, whether it is set or NULL.
            If reader.HasRows Then
                While reader.Read()
                    result = SafeReaders.GetValueAsDateTime(reader, "vacationExpiryDate")
                End While
            ElseIf year = 1900 Then
                result = Get_Global_ANNUAL_LEAVE_EXPIRATION(year)
            Else
                ' With no row for any other year, only years after the current one get a date.
                ' Past and current years without a row return Nothing.
                Dim UserSetting As String = GetUserSettings(userId, "SUITE_FUTURE_VACATION_EXPIRY_DATE")

                If Not String.IsNullOrWhiteSpace(UserSetting) Then
                    If year > DateTime.Now.Year Then
                        Dim lExpiratioDate As Date
                        If DateTime.TryParse(UserSetting.Trim(), lExpiratioDate) Then
                            ' A setting dated in year 2200 means no expiry. A setting for a
                            ' different year falls back to the default expiry. A setting for the
                            ' requested year is used as it is.
                            If lExpiratioDate.Year = 2200 Then
                                result = Nothing
                            ElseIf lExpiratioDate.Year <> year Then
                                ' The recursion ends after one step, because
                                ' GetDefaultVacationExpiryDate asks for year 1900, which never
                                ' reaches this branch.
                                result = GetDefaultVacationExpiryDate(userId)
                            Else
                                result = lExpiratioDate
                            End If
                        End If
                    End If
                Else
                    If year > DateTime.Now.Year Then
                        result = GetDefaultVacationExpiryDate(userId)
                    End If
                End If
            End If

            If result.HasValue Then
                ' Year 2200 marks no expiry. Any other date keeps its month and day but takes the
                ' requested year. For example, a default of 1900-03-31 asked for 2025 becomes
                ' 2025-03-31.
                If result.Value.Year = 2200 Then
                    result = Nothing
                Else
                    result = New DateTime(year, result.Value.Month, result.Value.Day)
                End If
            End If
        Catch ex As Exception
            ' The error is logged and rethrown. The Finally block still closes the reader on both
            ' paths.
            AppLogManager.Error(ex, LogAppModul.None)
            Throw ex
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try

        ExpiratioTime = ExpiratioTime + (Date.Now - start)

        Return result
    End Function

    ''' <summary>
    ''' Holt die Vacation Note des Urlaubs eines Benutzers in einem bestimmten Jahr
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetVLVacationNote(ByVal userId As ULong, ByVal year As Integer) As String
        ' Returns the notes column for the user's year, or an empty string when no row matches.
        Dim result As String = String.Empty
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_GetVacationNote, userId, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            result = SafeReaders.GetValueAsString(reader, "notes")
        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Holt die Vacation Note des Urlaubs eines Benutzers in einem bestimmten Jahr
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetVLVacationNote(ByVal usr As User, ByVal year As Integer) As String
        ' A missing user gives an empty note instead of an exception.
        If usr Is Nothing Then
            Return String.Empty
        End If

        Return GetVLVacationNote(usr.ID, year)
    End Function

    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function IsManualVacationData(ByVal usr As User, ByVal year As Integer) As Boolean
        ' Reports whether the carried-over leave was edited by hand. A NULL flag or a missing row
        ' gives False.
        Dim result As Boolean = False
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_IsManualVacationData, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            result = SafeReaders.GetValueAsBoolean(reader, "carriedLeaveIsModified").GetValueOrDefault
        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Counts an expiry date as set by hand when the year's row is imported or has a non-NULL
    ''' vacationExpiryDate. A missing row gives False. The reader is closed separately on each of
    ''' the four exit paths.
    ''' </summary>
    Public Function IsManualVacationExpiryDate(ByVal userId As ULong, ByVal year As Integer) As Boolean

        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_IsManualVacationExpiryDate, userId, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        If Not reader.Read() Then
            reader.Close()
            Return False
        End If

        If SafeReaders.GetValueAsBoolean(reader, "imported").GetValueOrDefault Then
            reader.Close()
            Return True
        End If

        If IsDBNull(reader.Item("vacationExpiryDate")) Then
            reader.Close()
            Return False
        Else
            reader.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Holt einen Eintrag für ein Urlaubsjahr
    ''' </summary>
    ''' <param name="year">Jahr des Vacation Limit Datensatzes</param>
    Public Function GetVacationLimit(ByVal usr As User, ByVal year As Integer) As VacationLimitItem
        ' Fills a VacationLimitItem from the user's row for the year. With no row, the new item
        ' keeps its default values. NULL numbers become 0, and a NULL expiry becomes
        ' Date.MinValue.
        Dim result As New VacationLimitItem
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = String.Format(My.Resources.MSSQL_GetVacationLimit, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            With result
                .VacationYear = SafeReaders.GetValueAsInteger(reader, "vacationYear").GetValueOrDefault
                .VacationLimitInDays = SafeReaders.GetValueAsDecimal(reader, "vacationLimitInDays").GetValueOrDefault
                .VacationExpiryDate = If(SafeReaders.GetValueAsDateTime(reader, "vacationExpiryDate"), Date.MinValue)
                .LeaveOfPrevYear = SafeReaders.GetValueAsDecimal(reader, "leaveOfPrevYear").GetValueOrDefault
                .OverTimeLeaveOfPrevYear = SafeReaders.GetValueAsDecimal(reader, "overTimeLeaveOfPrevYear").GetValueOrDefault
                .LeavePaid = SafeReaders.GetValueAsDecimal(reader, "leavePaid").GetValueOrDefault
                .ExtraLeave = SafeReaders.GetValueAsDecimal(reader, "extraLeave").GetValueOrDefault
                .ExtraLeaveComment = SafeReaders.GetValueAsString(reader, "extraLeaveComment")
                .Imported = SafeReaders.GetValueAsBoolean(reader, "imported").GetValueOrDefault
                .ManuallySet = SafeReaders.GetValueAsBoolean(reader, "manuallySet").GetValueOrDefault
                .SetByUserID = SafeReaders.GetValueAsULong(reader, "setByUserID").GetValueOrDefault
                .VacationNote = SafeReaders.GetValueAsString(reader, "notes")
            End With
        End While
        reader.Close()

        Return result

    End Function

    ''' <summary>
    ''' Reads the highest CalendarDate id, or 0 when the table is empty and MAX returns NULL. It
    ''' also stores that value in `_lastCalendarDateID`, which GetHolidays uses to detect changes.
    ''' </summary>
    Private Function GetLastCalendarDateID() As ULong

        Dim result As ULong = 0

        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = "SELECT MAX(calendarDateID) AS calendarDateID FROM CalendarDate"
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        While reader.Read()
            result = SafeReaders.GetValueAsULongOrDefault(reader, "calendarDateID", 0)
        End While
        reader.Close()

        _lastCalendarDateID = result

        Return result
    End Function


    ''' <summary>
    ''' Builds the holiday date lists as a tree of parents and children and keeps the roots in
    ''' `_holidays`.
    ''' </summary>
    Public Function GetHolidays(Optional ByVal lastCalendarDateID As ULong = 0, Optional ByVal firstRun As Boolean = False, Optional ByVal withCache As Boolean = True) As DateListCollection

        ' AndAlso queries the database only while `_lastCalendarDateID` is still 0. A non-zero
        ' maximum marks the holidays as changed, and the query also stores that id, so later calls
        ' skip the check.
        If _lastCalendarDateID = 0 AndAlso _lastCalendarDateID <> GetLastCalendarDateID() Then
            _holidaysChanged = True

        End If

        ' The cached list is returned only when nothing changed, this is not a first run, a cache
        ' exists and caching is allowed.
        If Not _holidaysChanged AndAlso Not firstRun AndAlso _holidays IsNot Nothing AndAlso withCache <> False Then
            Return _holidays
        End If

        ' The shared DateListManager cache is cleared before reloading, so the date lookups below
        ' read fresh data.
        EvroLor.Utils.Data.BL.DateListManager.CacheClear()

        Dim list As New DateListCollection
        Dim _sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.PERVASIVE
                Throw New NotImplementedException
            Case DataManagement.DbEngine.SQLServer
                _sql = My.Resources.MSSQL_GetHolidays
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(_sql, True).CreateDataReader
        Dim tmpDateList As Datelist
        Dim holidaysWithChildren As New DateListCollection
        While reader.Read()
            tmpDateList = New Datelist
            With tmpDateList

                .DateListID = SafeReaders.GetValueAsInteger(reader, "dateListID").GetValueOrDefault
                .DateListName = SafeReaders.GetValueAsString(reader, "dateListName")
                .DateListType = CType(SafeReaders.GetValueAsInteger(reader, "dateListTypeID").GetValueOrDefault, DateListType)
                .Dates = Me.GetDateList(tmpDateList, False)
                .UserList = Me.GetDateListUsers(tmpDateList, False)
                .BackColor = If(SafeReaders.GetValueAsInteger(reader, "backColor"), -5383962)
                .ForeColor = If(SafeReaders.GetValueAsInteger(reader, "foreColor"), -16777216)

                ' A temporary parent holds only parentDateListID. The linking loop below replaces
                ' it with the real loaded list when one matches.
                .Parent = New Datelist(SafeReaders.GetValueAsInteger(reader, "parentDateListID").GetValueOrDefault, "",
                                       0, Nothing, Nothing, Nothing, -5383962, -16777216, Nothing)

                holidaysWithChildren.Add(tmpDateList)
                list.Add(tmpDateList)
            End With
        End While
        reader.Close()

        'Assign child nodes to a parent
        'verknüpfe untergeordnete Identifizierungsbereiche mit übergeordneten Identifizierungsbereichen
        For Each child In list
            For Each parent In list
                If parent.DateListID = child.Parent.DateListID Then
                    parent.Children.Add(child)
                    child.Parent = parent
                    Exit For
                End If
            Next
        Next

        ' The loop runs over the separate `holidaysWithChildren` copy, because removing from
        ' `list` while enumerating it would throw. Every entry with a parent id above 0 is
        ' removed, including one whose parent was not found, so only roots stay at the top level.
        For Each holiday In holidaysWithChildren
            If holiday.Parent IsNot Nothing AndAlso holiday.Parent.DateListID > 0 Then
                list.Remove(holiday)
            End If
        Next

        ' When caching is off, neither `_holidays` nor `_holidaysChanged` is touched, so a later
        ' cached call still sees the earlier state.
        If withCache Then
            _holidays = list
            _holidaysChanged = False
        End If

        Return list

    End Function


#End Region

End Class
