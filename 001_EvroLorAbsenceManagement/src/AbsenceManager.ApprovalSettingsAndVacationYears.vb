' Stores and reads custom fields of calendar entry types, per-user approval settings and
' vacation-year statistics, and decides whether the logged-in user may see another user's entries.
' Each data method picks a SQL text by the connection engine; only MSSQL is handled, and every
' other engine throws NotImplementedException. FillLeaderAndAsistentUnitIds fills the unit-ID
' lists that MayViewEntriesOfUser and MayViewSicknessEntry read, so it must run for the current
' LoggedUser before those checks. ReplaceWithAbsencePresence combines both checks to mask an
' entry. Vacation years are read by GetVacationYearStatisticsForUserWithID, created on demand
' through CreateVacationYear, and share the one-shot
' GetVacationYearStatisticsForUserWithIDReturnNotNull flag.
Option Strict On

Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports EvroLor.DataManagement
Imports System.Drawing
Imports EvroLor.UserManagement


Partial Public Class AbsenceManager

    ''' <summary>
    ''' Returns True only when the executed statement yields at least one row, so the result
    ''' reflects what the resource template returns rather than whether a write happened. Database
    ''' errors are not caught here and reach the caller.
    ''' </summary>
    Public Function SetCustomField(udf As CustomField) As Boolean

        Dim ok As Boolean = False
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                ' Text values pass through If(x, String.Empty) first, because Replace on Nothing
                ' would throw. Single quotes are then doubled so that a value such as it's stays
                ' inside its SQL string literal.
                sql = String.Format(My.Resources.MSSQL_SetCustomField, _
                                       udf.CalendarEntryTypeID, If(udf.Name, String.Empty).Replace("'", "''"), _
                                       udf.IsMandatory, If(udf.ListOfValues, String.Empty).Replace("'", "''"), _
                                       If(udf.UDFClass, String.Empty).Replace("'", "''"), If(udf.Description, String.Empty).Replace("'", "''"), udf.Position, _
                                       udf.ID)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim rd As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        ok = rd.HasRows

        rd.Close()

        Return ok

    End Function

    ''' <summary>
    ''' The argument is a CalendarEntryType object, and only its ID reaches the query; the rows come
    ''' back ordered by field ID.
    ''' </summary>
    Public Function GetUserDefinedFields(calendarEntryTypeID As CalendarEntryType) As CustomFieldList

        Dim udfList As New CustomFieldList
        Dim udf As CustomField

        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format("SELECT * FROM CalendarEntryUserField WHERE calendarEntryTypeID = '{0}' ORDER BY CalendarEntryUserFieldID", _
                                    calendarEntryTypeID.ID)

            Case Else
                Throw New NotImplementedException
        End Select

        Dim rd As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        ' A read error is logged and ends the loop, but fields already added are kept, so a
        ' partial list can be returned. Both ID columns use the OrError readers, so a missing or
        ' null ID throws into this Catch; mandatory defaults to False and position to 0.
        Try

            While rd.Read
                udf = New CustomField
                udf.ID = SafeReaders.GetValueAsIntegerOrError(rd, "calendarEntryUserFieldID")
                udf.CalendarEntryTypeID = SafeReaders.GetValueAsIntegerOrError(rd, "calendarEntryTypeID")
                udf.Name = SafeReaders.GetValueAsString(rd, "fieldName")
                udf.IsMandatory = SafeReaders.GetValueAsBooleanOrDefault(rd, "mandatory", False)
                udf.UDFClass = SafeReaders.GetValueAsString(rd, "class")
                udf.Description = SafeReaders.GetValueAsString(rd, "description")
                udf.ListOfValues = SafeReaders.GetValueAsString(rd, "listData")
                udf.Position = SafeReaders.GetValueAsIntegerOrDefault(rd, "position", 0)
                udfList.Add(udf)
            End While
        Catch ex As Exception
            AppLogManager.Error(ex)
        End Try


        rd.Close()

        Return udfList

    End Function

    ''' <summary>
    ''' Returns True when the delete ran without an exception; otherwise the error is logged and
    ''' False is returned. The engine Select sits inside the Try, so an unsupported engine is logged
    ''' and gives False here instead of propagating as it does in the other methods.
    ''' </summary>
    Public Function DeleteCustomFields(udf As CustomField) As Boolean

        Dim DoNotLogMeIn As Boolean
        Dim sql As String = String.Empty
        Try
            Select Case _connection.Engine
                Case DbEngine.OLE
                    Throw New NotImplementedException
                Case DbEngine.MSSQL
                    sql = String.Format("DELETE FROM CalendarEntryUserField WHERE calendarEntryUserFieldID = '{0}'",
                                        udf.ID)
                    Exit Select
                Case Else
                    Throw New NotImplementedException
            End Select

            ' The reader is created only to run the statement and is closed at once; its contents
            ' are not inspected.
            Dim rd As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
            rd.Close()
            DoNotLogMeIn = True
        Catch ex As Exception
            AppLogManager.Error(ex)
            DoNotLogMeIn = False
        End Try

        Return DoNotLogMeIn
    End Function

    ''' <summary>
    ''' A user with ID 0 gets an empty list without any query.
    ''' </summary>
    Public Function GetCalendarEntryApprovalSettingsOfUser(usr As User) As CalendarEntryTypeApprovalSettingList
        Dim setting As New CalendarEntryTypeApprovalSettingList

        If usr.ID = 0 Then Return setting
        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.OLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_GetCalendarEntryTypeApprovalSettingsOfUser, usr.ID)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim rd As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        Dim s As CalendarEntryTypeApprovalSetting
        While rd.Read
            s = New CalendarEntryTypeApprovalSetting
            s.Usr = usr
            ' Each row triggers a separate GetCalendarEntryTypeByID lookup to turn the stored type
            ' ID into a type object.
            Dim calEntryTypeID = SafeReaders.GetValueAsIntegerOrError(rd, "calendarEntryTypeID")
            s.CalEntryType = Me.GetCalendarEntryTypeByID(calEntryTypeID)
            ' Null flag columns become False through GetValueOrDefault.
            s.NeedsDeputy = SafeReaders.GetValueAsBoolean(rd, "deputyNeeded").GetValueOrDefault()
            s.NeedsApproval = SafeReaders.GetValueAsBoolean(rd, "approvalNeeded").GetValueOrDefault()
            setting.Add(s)
        End While
        rd.Close()
        Return setting
    End Function

    ''' <summary>
    ''' The ULong overload does the work, and the User overload below forwards usr.ID. Database
    ''' errors are logged and give False; an unsupported engine throws before the Try and reaches
    ''' the caller.
    ''' </summary>
    Public Function DeleteCalendarEntryApprovalSettingOfUser(userId As ULong, calType As CalendarEntryType) As Boolean
        Dim success As Boolean

        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.OLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_DeleteCalendarEntrySettingOfUser, userId, calType.ID)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql, True)
            success = True
        Catch ex As Exception
            AppLogManager.Error(ex)
            success = False
        End Try

        Return success
    End Function

    Public Function DeleteCalendarEntryApprovalSettingOfUser(usr As User, calType As CalendarEntryType) As Boolean
        Return DeleteCalendarEntryApprovalSettingOfUser(usr.ID, calType)
    End Function

    ''' <summary>
    ''' Like the delete overloads, this pair reports a database failure as False after logging it,
    ''' and the User overload forwards usr.ID.
    ''' </summary>
    Public Function SetCalendarEntryApprovalSettingOfUser(userId As ULong, calType As CalendarEntryType, multipleApproval As Boolean, deputyNeeded As Boolean, approvalNeeded As Boolean) As Boolean
        Dim success As Boolean
        Dim sql As String = String.Empty
        Dim IntMultipleApproval As Integer = 0
        Dim IntDeputyNeeded As Integer = 0
        Dim IntApprovalNeeded As Integer = 0

        ' The flags become 0 or 1 because String.Format on a Boolean writes True or False as text.
        ' For example, deputyNeeded True with the other two False passes 0, 1, 0 in the order
        ' multipleApproval, deputyNeeded, approvalNeeded.
        If multipleApproval Then
            IntMultipleApproval = 1
        End If
        If deputyNeeded Then
            IntDeputyNeeded = 1
        End If
        If approvalNeeded Then
            IntApprovalNeeded = 1
        End If

        Select Case _connection.Engine
            Case DbEngine.OLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_SetCalendarEntryApprovalSetting, userId, calType.ID, IntMultipleApproval, IntDeputyNeeded, IntApprovalNeeded)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql, True)
            success = True
        Catch ex As Exception
            AppLogManager.Error(ex)
            success = False
        End Try

        Return success
    End Function

    Public Function SetCalendarEntryApprovalSettingOfUser(usr As User, calType As CalendarEntryType, multipleApproval As Boolean, deputyNeeded As Boolean, approvalNeeded As Boolean) As Boolean
        Return SetCalendarEntryApprovalSettingOfUser(usr.ID, calType, multipleApproval, deputyNeeded, approvalNeeded)
    End Function

    ''' <summary>
    ''' Changes the Type of the passed entry in place and returns the same object. When either
    ''' visibility check fails, IsRestrictedByAuthorization is always set. Labels are replaced only
    ''' when IgnoreVisibleALTA is off, and colours only for the APPROVAL and CANCELAPPLICATION
    ''' statuses: black text on red for an absence, on green for a presence.
    ''' </summary>
    Public Function ReplaceWithAbsencePresence(calEntry As CalendarEntry) As CalendarEntry
        'If not allowed to view due to privacy reasons make calEntry to presence/absence
        If Not MayViewEntriesOfUser(calEntry.User) OrElse Not MayViewSicknessEntry(calEntry) Then
            calEntry.Type.IsRestrictedByAuthorization = True
            ' IsAbsence is captured before the labels change, so the same value drives both the
            ' label text and the background colour.
            Dim isAbsence As Boolean = calEntry.Type.IsAbsence

            If Not calEntry.Type.IgnoreVisibleALTA Then
                calEntry.Type.AbsName = If(isAbsence, My.Resources.WORD_Absent, My.Resources.WORD_Present)
                calEntry.Type.ClassLabel = If(isAbsence, My.Resources.WORD_Absent, My.Resources.WORD_Present)

                If calEntry.ActualStatus = "APPROVAL" OrElse calEntry.ActualStatus = "CANCELAPPLICATION" Then
                    calEntry.Type.ForeColor = Color.Black.ToArgb
                    calEntry.Type.BackColor = If(isAbsence, Color.Red, Color.Green).ToArgb
                End If
            End If
        End If

        Return calEntry
    End Function

    ''' <summary>
    ''' Level 1 results go to the assistant list and level 2 results to the leader list; a unit ID
    ''' is added once even if the query returns it twice. Both lists are cleared first, so a second
    ''' call replaces the earlier contents.
    ''' </summary>
    Public Sub FillLeaderAndAsistentUnitIds()
        LoggedUserIsAssistentInUnitIds.Clear()
        For Each unit In GetLeaderOrgUnitOfUser(LoggedUser.ID, 1)
            If Not LoggedUserIsAssistentInUnitIds.Any(Function(x) x = unit.ID) Then LoggedUserIsAssistentInUnitIds.Add(unit.ID)
        Next

        LoggedUserIsLeaderInUnitIds.Clear()
        For Each unit In GetLeaderOrgUnitOfUser(LoggedUser.ID, 2)
            If Not LoggedUserIsLeaderInUnitIds.Any(Function(x) x = unit.ID) Then LoggedUserIsLeaderInUnitIds.Add(unit.ID)
        Next
    End Sub

    ''' <summary>
    ''' The checks run in this order: no logged user allows everything, and the user's own entries
    ''' are always visible. In the same unit, leaders and assistants see everything, and others are
    ''' denied only if they hold the presence-only authorisation without UM_ADM_USERS. In another
    ''' unit, the unit must be found in the authorised trees, and leaders or assistants of it are
    ''' allowed; otherwise the same presence-only rule decides. For example, an ordinary same-unit
    ''' employee with presence-only and no admin right gets False.
    ''' </summary>
    Public Function MayViewEntriesOfUser(usr As User) As Boolean
        Dim retVal As Boolean

        ' Comparing a numeric ID with Nothing compares it with 0, so an unset logged-in user is
        ' allowed to see all entries.
        If LoggedUser.ID = Nothing Then Return True

        If usr.ID = LoggedUser.ID Then
            retVal = True
        ElseIf usr.OrgUnit.ID = LoggedUser.OrgUnit.ID Then
            If LoggedUser.OrgUnitLevel = User.LVL_LEADER OrElse LoggedUser.OrgUnitLevel = User.LVL_ASSISTANT Then
                retVal = True
            Else
                If LoggedUser.HasAuthorisation("UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY") Then
                    If LoggedUser.HasAuthorisation("UM_ADM_USERS") Then
                        retVal = True
                    Else
                        retVal = False
                    End If
                Else
                    retVal = True
                End If
            End If
        Else
            Dim parentOrgUnit As AbsenceOrganisationalUnit = Nothing
            ' A lookup that throws is logged and leaves the unit as Nothing, which denies access
            ' below.
            Try
                parentOrgUnit = CType(_authOrgUnits.GetOrganisationalUnitByIDInTrees(usr.OrgUnit.ID), AbsenceOrganisationalUnit)
            Catch ex As Exception
                AppLogManager.Error(ex)
            End Try
            If parentOrgUnit Is Nothing Then
                retVal = False
            Else
                ' The unit returned by the tree lookup is matched against the lists filled by
                ' FillLeaderAndAsistentUnitIds; empty lists never match.
                If LoggedUserIsLeaderInUnitIds.Any(Function(x) x = parentOrgUnit.ID) Then
                    retVal = True
                ElseIf LoggedUserIsAssistentInUnitIds.Any(Function(x) x = parentOrgUnit.ID) Then
                    retVal = True
                Else
                    If LoggedUser.HasAuthorisation("UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY") Then
                        If LoggedUser.HasAuthorisation("UM_ADM_USERS") Then
                            retVal = True
                        Else
                            retVal = False
                        End If
                    Else
                        retVal = True
                    End If
                End If
            End If
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Only sickness entries are restricted, and IgnoreVisibleALTA types are exempt. A sickness
    ''' entry is visible to holders of UM_ENTRY_USR_CAN_VIEW_SICKNESS, the entry's owner, its
    ''' deputy, same-unit leaders and assistants, leaders or assistants of the unit found in the
    ''' authorised trees, and holders of UM_ADM_USERS. Unlike MayViewEntriesOfUser, the fallback
    ''' grants access only through UM_ADM_USERS, whatever the presence-only authorisation says.
    ''' </summary>
    Public Function MayViewSicknessEntry(calEntry As CalendarEntry) As Boolean
        Dim retVal As Boolean

        If LoggedUser.ID = Nothing Then Return True

        If Not calEntry.Type.IsSickness Then
            retVal = True
        ElseIf calEntry.Type.IgnoreVisibleALTA Then
            retVal = True
        ElseIf LoggedUser.HasAuthorisation("UM_ENTRY_USR_CAN_VIEW_SICKNESS") Then
            retVal = True
        ElseIf LoggedUser.ID = calEntry.User.ID Then
            retVal = True
        ElseIf calEntry.Deputy IsNot Nothing AndAlso
               calEntry.Deputy.ID > 0 AndAlso calEntry.Deputy.ID = LoggedUser.ID Then

            retVal = True
        Else
            If LoggedUser.OrgUnit.ID = calEntry.User.OrgUnit.ID Then
                If LoggedUser.OrgUnitLevel = User.LVL_ASSISTANT OrElse LoggedUser.OrgUnitLevel = User.LVL_LEADER Then
                    retVal = True
                Else
                    If LoggedUser.HasAuthorisation("UM_ADM_USERS") Then
                        retVal = True
                    Else
                        retVal = False
                    End If
                End If
            Else
                Dim parentOrgUnit As AbsenceOrganisationalUnit = Nothing
                Try
                    parentOrgUnit = CType(_authOrgUnits.GetOrganisationalUnitByIDInTrees(calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)
                Catch ex As Exception
                    AppLogManager.Error(ex)
                End Try
                If parentOrgUnit Is Nothing Then
                    retVal = False
                Else
                    If LoggedUserIsLeaderInUnitIds.Any(Function(x) x = parentOrgUnit.ID) Then
                        retVal = True
                    ElseIf LoggedUserIsAssistentInUnitIds.Any(Function(x) x = parentOrgUnit.ID) Then
                        retVal = True
                    Else
                        If LoggedUser.HasAuthorisation("UM_ADM_USERS") Then
                            retVal = True
                        Else
                            retVal = False
                        End If
                    End If
                End If
            End If
        End If

        Return retVal
    End Function

    Public Function GetVacationYearStatisticsForUserWithID(userID As ULong, year As Integer, calcDate As Date, Optional doAsSpan As Boolean = False, Optional startDate As Date = Nothing, Optional endDate As Date = Nothing) As VacationYearStatistics
        ' CalculateRequested is reached through the type name, so it is shared by all
        ' VacationYearStatistics and is reset on each call from whether the global parameter
        ' equals "1".
        VacationYearStatistics.CalculateRequested = GetGlobalParameter("CALCULATE_APPLICATIONS", True) = "1"

        Dim usr As AbsenceUser = GetUser(userID, True, True, True, False, False, 1)
        ' A year before the entry year or after the retirement year is deleted from storage and
        ' gives Nothing. For example, an entry year of 2015 and a requested year of 2014 deletes
        ' 2014.
        If year < usr.EntryDate.Year Then
            DeleteVacationYear(userID, year)
            Return Nothing
        ElseIf year > usr.RetirementDate.Year Then
            DeleteVacationYear(userID, year)
            Return Nothing
        End If
        ' The user's holiday list is rebuilt before the statistics object takes the user.
        usr.ActualRegionHolidays.Clear()
        usr.ActualRegionHolidays.AddRange(GetHolidayListOfUser(usr))

        Dim vacyear As New VacationYearStatistics
        vacyear.YearNumber = year
        vacyear.User = usr
        vacyear.CalculationDate = calcDate

        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.OLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_GetVacationLimit, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim rd As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader

        ' With no stored row the result is normally Nothing. If the shared flag is set, it is
        ' reset and the bare object with only year, user and calculation date is returned, so the
        ' flag affects a single call.
        If Not rd.Read() Then
            If GetVacationYearStatisticsForUserWithIDReturnNotNull Then
                GetVacationYearStatisticsForUserWithIDReturnNotNull = False
                Return vacyear
            Else
                Return Nothing
            End If
        End If

        ' Null numeric columns become 0. carriedLeaveIsModified uses the OrError reader, so a null
        ' there throws to the caller.
        vacyear.AnnualLeave = SafeReaders.GetValueAsDecimal(rd, "vacationLimitInDays").GetValueOrDefault()
        vacyear.CarriedLeave = SafeReaders.GetValueAsDecimal(rd, "leaveOfPrevYear").GetValueOrDefault()
        vacyear.LeavePaidAfterExpiry = SafeReaders.GetValueAsDecimal(rd, "leavePaid").GetValueOrDefault()
        vacyear.LeavePaidBeforeExpiry = SafeReaders.GetValueAsDecimal(rd, "leavePaidBeforeExpiry").GetValueOrDefault()
        vacyear.Zusatzurlaub = SafeReaders.GetValueAsDecimal(rd, "zusatzurlaub").GetValueOrDefault()
        vacyear.SpecialLeave = SafeReaders.GetValueAsDecimal(rd, "extraLeave").GetValueOrDefault()
        vacyear.SpecialLeaveComment = SafeReaders.GetValueAsString(rd, "extraLeaveComment")
        vacyear.VacationNote = SafeReaders.GetValueAsString(rd, "notes")
        vacyear.CarriedLeaveIsModified = SafeReaders.GetValueAsBooleanOrError(rd, "carriedLeaveIsModified")
        vacyear.CarriedLeaveModificationUserID = SafeReaders.GetValueAsUlongOrDefault(rd, "setByUserID", 0)
        rd.Close()

        ' Without doAsSpan the span is the whole calendar year, ending at 23:59:59 on the last day
        ' so entries on that day fall inside. With doAsSpan but no dates given, the start is
        ' Date.MinValue and is raised to the entry date by the clamp below.
        If doAsSpan Then
            vacyear.YearStartDate = startDate
            vacyear.YearEndDate = endDate
        Else
            vacyear.YearStartDate = New Date(year, 1, 1)
            vacyear.YearEndDate = New Date(year, 12, 31, 23, 59, 59)
        End If


        ' The span is clamped to employment: someone who joins in mid-March of the requested year
        ' gets a span starting on the entry date, and a retirement within the year cuts the end.
        If vacyear.YearStartDate < usr.EntryDate Then
            vacyear.YearStartDate = usr.EntryDate
        End If
        If vacyear.YearEndDate > usr.RetirementDate Then
            vacyear.YearEndDate = usr.RetirementDate
        End If

        ' The expiry date is looked up by year even when a custom span is used.
        vacyear.ExpiryDate = GetLeaveExpirationV3(usr.ID, year)

        Dim usrlist As New List(Of AbsenceUser)
        usrlist.Add(usr)

        ' Calendar entries are loaded for the clamped span only, so entries outside the employment
        ' period are not counted.
        vacyear.UserEntries.AddRange(GetCalendarEntriesOfUsers(usrlist, vacyear.YearStartDate, vacyear.YearEndDate, True, False, True, False, False))

        Return vacyear
    End Function
    ''' <summary>
    ''' Reads only the carried leave of one year through a separate connection built from connStr.
    ''' The SQL text is chosen by the main connection's engine, while the query itself runs on the
    ''' new connection. The start date is the first day of the year, with no clamp and no entries
    ''' loaded, and the shared one-shot flag is handled as in
    ''' GetVacationYearStatisticsForUserWithID.
    ''' </summary>
    Public Function GetResturlaubForUser_LocalDB(userID As ULong, year As Integer, connStr As String) As VacationYearStatistics
        Dim usr As AbsenceUser = GetUser(userID, True, True, True, False, False, 1)
        usr.ActualRegionHolidays.Clear()
        usr.ActualRegionHolidays.AddRange(GetHolidayListOfUser(usr))

        Dim vacyear As New VacationYearStatistics
        vacyear.YearNumber = year
        vacyear.User = usr

        Dim sql As String = String.Empty
        Dim mysqlconnLoc = New MySqlDatabaseConnection(connStr)
        Select Case _connection.Engine
            Case DbEngine.OLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_GetVacationLimit, usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim rd As DataTableReader = mysqlconnLoc.ThreadSafeQueryCommand(sql, True).CreateDataReader

        If Not rd.Read() Then
            If GetVacationYearStatisticsForUserWithIDReturnNotNull Then
                GetVacationYearStatisticsForUserWithIDReturnNotNull = False
                Return vacyear
            Else
                Return Nothing
            End If
        End If

        vacyear.CarriedLeave = SafeReaders.GetValueAsDecimal(rd, "leaveOfPrevYear").GetValueOrDefault()
        rd.Close()
        vacyear.YearStartDate = New Date(year, 1, 1)

        Return vacyear
    End Function

    ''' <summary>
    ''' If the first read gives Nothing, EnsureVacationYearForUser runs for a light user object and
    ''' the read is repeated; its Boolean output is ignored. A year outside employment is deleted
    ''' again by the second read, so Nothing can still be returned.
    ''' </summary>
    Public Function GetVacationYearStatisticsForUserWithIDAddMissing(userID As ULong, year As Integer, calcDate As Date) As VacationYearStatistics

        Dim result As VacationYearStatistics = GetVacationYearStatisticsForUserWithID(userID, year, calcDate)
        If result IsNot Nothing Then Return result

        Dim dummyBool As Boolean
        EnsureVacationYearForUser(GetUserLight(userID), year, dummyBool, Nothing)

        Return GetVacationYearStatisticsForUserWithID(userID, year, calcDate)

    End Function

    ''' <summary>
    ''' The user's default expiry date and default annual leave are computed and stored on the user
    ''' object before the year is built from them. A default expiry equal to the 2200 sentinel date
    ''' is saved as no expiry.
    ''' </summary>
    Private Sub CreateVacationYear(usr As AbsenceUser, year As Integer, calcDate As Date)
        usr.DefaultVacationExpiryDate = GetDefaultVacationExpiryDate(usr)
        usr.DefaultAnnualLeave = GetDefaultAnnualLeave(usr)

        Dim vacyear As VacationYearStatistics = New VacationYearStatistics With {
            .YearNumber = year,
            .User = usr,
            .CalculationDate = calcDate,
            .AnnualLeave = usr.DefaultAnnualLeave,
            .ExpiryDate = If(usr.DefaultVacationExpiryDate = #1/1/2200#, Nothing, usr.DefaultVacationExpiryDate),
            .CarriedLeaveIsModified = False
            }
        SaveVacationYearStatistics(vacyear, True)

        ' For the current or a future year, a pending expiry from the user setting is applied only
        ' if it parses under the current culture and its year is the created year or 2200. The
        ' setting is then cleared even when it was not applied, so a pending date for another year
        ' is discarded.
        If (year >= Date.Now.Year) Then
            Dim setExpiryDate As Date? = Nothing
            Dim paramValue As String = GetUserSettings(usr.ID, "SUITE_FUTURE_VACATION_EXPIRY_DATE")
            If Not String.IsNullOrWhiteSpace(paramValue) Then
                If (year >= Date.Now.Year) Then
                    Dim tmpDate As Date
                    If (Date.TryParse(paramValue.Trim(), tmpDate)) Then
                        If (tmpDate.Year = year OrElse tmpDate.Year = 2200) Then
                            setExpiryDate = tmpDate
                        End If
                    End If
                End If
            End If

            If setExpiryDate IsNot Nothing Then
                SetAnnualLeaveExpiration(usr.ID, year, setExpiryDate)
            End If
            SetUserSettings(usr.ID, "SUITE_FUTURE_VACATION_EXPIRY_DATE", "")
        End If
    End Sub

    ''' <summary>
    ''' The range is inclusive and already stored years are skipped; if firstYear is greater than
    ''' lastYear nothing runs. Each created year uses the end of that year as its calculation date,
    ''' and a failure is logged so the remaining years are still tried.
    ''' </summary>
    Public Sub EnsureVacationYearsForUser(usr As AbsenceUser, firstYear As Integer, lastYear As Integer)
        Dim usrYears As List(Of Integer) = GetUsersYearsList(usr, False)

        For year As Integer = firstYear To lastYear
            If Not usrYears.Contains(year) Then
                Try
                    CreateVacationYear(usr, year, AbsenceManagementUtil.EndOfYear(year))
                Catch ex As Exception
                    AppLogManager.Error(ex)
                End Try
            End If
        Next
    End Sub

End Class
