' Reads and writes absence data through the shared _connection: flags on calendar entries,
' organisational units, the org-unit tree, the latest change made by another session, calendar
' entry types and users. Most methods switch on _connection.Engine, build SQL only for
' MSSQLServer, and throw NotImplementedException for Access or any other engine. The SQL then runs
' through ThreadSafeQueryCommand, and the returned table is walked with a DataTableReader, mapping
' columns with SafeReaders. Several methods call other members of the class to finish the objects
' they return. Results depend on session state: _language, _sessionGuid, LoggedUser,
' _representedUser and the authorised and represented org-unit trees.
Imports EvroLor.DataManagement.DBAccess
Imports EvroLor.Utils.Data
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils
Imports EvroLor.UserManagement
Imports EvroLor.DataManagement
Imports System.Drawing

Partial Public Class AbsenceManager

#Region "Variables"

#End Region ' Variables


#Region "Methods"


    ''' <summary>
    ''' Writes useDays and valid onto the calendar entry calEntryID by formatting them into the
    ''' MSSQL_SetCalendarEntryDaysFlags resource. String.Format turns a Nothing Boolean? into an
    ''' empty string in the SQL text, so the resource decides what an unset flag means. skipTrans is
    ''' handed on unchanged to ThreadSafeQueryCommand.
    ''' </summary>
    Public Sub SetCalendarEntryDayFlags(ByVal calEntryID As ULong, ByVal useDays As Boolean?, ByVal valid As Boolean?, Optional ByVal skipTrans As Boolean = True)

        Dim sqlquery As String = String.Empty

        Try
            Select Case _connection.Engine
                Case DbEngine.Access
                    Throw New NotImplementedException
                Case DbEngine.MSSQLServer
                    ' sqlquery is empty here, so appending leaves it equal to the formatted
                    ' resource text.
                    sqlquery += String.Format(My.Resources.MSSQL_SetCalendarEntryDaysFlags, calEntryID, useDays, valid)
                Case Else
                    Throw New NotImplementedException
            End Select

            ' The statement is run for its effect only; the returned table is not read.
            _connection.ThreadSafeQueryCommand(sqlquery, skipTrans)

        Catch ex As Exception
            ' Any exception is logged under LogAppModul.General and not rethrown, so the Sub
            ' returns normally after a failure. This includes NotImplementedException for an
            ' unsupported engine.
            AppLogManager.Error(ex, LogAppModul.General)


        End Try

    End Sub

    ''' <summary>
    ''' Forwards the entry's ID to the other overload. calEntry.ID is read before that call, so a
    ''' Nothing calEntry throws here, outside the other overload's Try block.
    ''' </summary>
    Public Sub SetCalendarEntryDayFlags(ByVal calEntry As CalendarEntry, ByVal useDays As Boolean?, ByVal valid As Boolean?, Optional ByVal skipTrans As Boolean = True)
        SetCalendarEntryDayFlags(calEntry.ID, useDays, valid, skipTrans)
    End Sub

    ''' <summary>
    ''' Loads one org unit by ID with its colours, staffing and overtime limits, work days and date
    ''' lists, but without tree links. When no row matches, or the access check below fails, the
    ''' fresh TreeOrgUnit created at the start is returned, so callers always get an object and
    ''' never Nothing.
    ''' </summary>
    Public Function GetOrganisationalUnitByIDLight(ByVal orgUnitID As Integer) As AbsenceOrganisationalUnit
        ' Default result for both the no-row case and the access-denied case.
        Dim returnValue As New TreeOrgUnit
        Dim sqlquery As String = (String.Empty)
        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer

                ' Selects only the columns mapped below. The WHERE clause filters on the single
                ' requested ID.
                sqlquery = "SELECT " _
                    & "       [organisationalUnitID] " _
                    & "      ,[organisationalUnitName] " _
                    & "      ,[foreColor] " _
                    & "      ,[backColor] " _
                    & "      ,[exchangeCalendar] " _
                    & "      ,[minPresentUsers] " _
                    & "      ,[maxAbsentUsers] " _
                    & "      ,[minAllowedOvertimeMinutes] " _
                    & "      ,[maxAllowedOvertimeMinutes] " _
                    & "      ,[exchangeStoreID] " _
                    & "FROM OrganisationalUnit WHERE [organisationalUnitID] = '" & orgUnitID & "' "
            Case Else
                Throw New NotImplementedException
        End Select

        ' The second argument True matches the default skipTrans value that
        ' SetCalendarEntryDayFlags passes to the same call.
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sqlquery, True).CreateDataReader

        ' Only the first row is used; any further rows are ignored.
        If reader.Read Then
            Dim tmpOrgUnitID = SafeReaders.GetValueAsIntegerOrError(reader, "organisationalUnitID")
            ' The unit is returned if any one of these holds: no user is logged in (LoggedUser.ID
            ' = 0), orgUnitID is in the authorised or represented trees, orgUnitID is 0, or the
            ' represented user holds UM_ORG_SHOW_ALL_ORG_ON. Otherwise the empty default is
            ' returned even though the row exists. OrElse short-circuits, and AndAlso guards the
            ' last test, so _representedUser is used only after the Nothing check.
            If LoggedUser.ID = 0 OrElse _authOrgUnits.IDExistsInTrees(orgUnitID) OrElse _representedOrgUnits.IDExistsInTrees(orgUnitID) OrElse orgUnitID = 0 OrElse (Not _representedUser Is Nothing AndAlso _representedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON")) Then
                ' ID comes from the orgUnitID parameter, not from the column just read.
                Dim orgUnit As New TreeOrgUnit With {.ID = orgUnitID,
                                                     .Name = SafeReaders.GetValueAsString(reader, "organisationalUnitName"),
                                                     .ExchangeCalendar = SafeReaders.GetValueAsString(reader, "exchangeCalendar")}
                With orgUnit
                    ' A NULL foreColor falls back to black, and a NULL backColor falls back to a
                    ' fixed ARGB integer. Color.FromArgb(Integer) takes the alpha byte from that
                    ' integer as well.
                    .ForeColor = Color.FromArgb(SafeReaders.GetValueAsInteger(reader, "foreColor").GetValueOrDefault(Color.Black.ToArgb))
                    .BackColor = Color.FromArgb(SafeReaders.GetValueAsInteger(reader, "backColor").GetValueOrDefault(-5383962))

                    .MinPresentPersons = SafeReaders.GetValueAsIntegerOrDefault(reader, "minPresentUsers", 0)
                    .MaxAbsentPersons = SafeReaders.GetValueAsIntegerOrDefault(reader, "maxAbsentUsers", 0)
                    ' A NULL overtime bound becomes Integer.MinValue or Integer.MaxValue, so an
                    ' absent bound spans the whole Integer range. NULL staffing limits become 0.
                    .MinAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(reader, "minAllowedOvertimeMinutes", Integer.MinValue)
                    .MaxAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(reader, "maxAllowedOvertimeMinutes", Integer.MaxValue)
                End With

                With orgUnit
                    ' Both helpers get the unit built above, so they run only for units that
                    ' passed the access check.
                    .WorkDays = GetOrgUnitWorkDays(orgUnit)
                    .Datelists = GetUserDefinedDateListsOfOrganisationalUnit(orgUnit)
                End With

                returnValue = orgUnit
            End If
        End If

        ' No early return exists between the query and this line, so the reader is closed on every
        ' non-exception path.
        reader.Close()

        Return returnValue

    End Function

    ''' <summary>
    ''' Reads every org unit with its parent ID and tree level from MSSQL_TreeSearchFull, formatted
    ''' with the argument 1. The flat list is then handed to TreeOrgUnit.BuildTreeList. Unlike
    ''' GetOrganisationalUnitByIDLight, no access check is applied to the rows.
    ''' </summary>
    Public Function GetFullOrgUnitTree() As List(Of TreeOrgUnit)

        Dim returnValue As New List(Of TreeOrgUnit)
        Dim sqlquery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                sqlquery = String.Format(My.Resources.MSSQL_TreeSearchFull, 1)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sqlquery, True).CreateDataReader

        Do While reader.Read
            ' Each row gives the ID, name, parent ID and level that BuildTreeList needs to link
            ' the units.
            returnValue.Add(New TreeOrgUnit With {.ID = SafeReaders.GetValueAsIntegerOrError(reader, "organisationalUnitID"),
                                                  .Name = SafeReaders.GetValueAsString(reader, "organisationalUnitName"),
                                                  .TreeParentID = SafeReaders.GetValueAsIntegerOrError(reader, "parentOrganisationalUnitID"),
                                                  .TreeLevel = SafeReaders.GetValueAsIntegerOrError(reader, "treeLevel")})
        Loop

        reader.Close()

        ' The caller gets whatever BuildTreeList makes of the flat rows, not the flat list itself.
        Return TreeOrgUnit.BuildTreeList(returnValue)

    End Function

    ''' <summary>
    ''' Returns the time of the newest CalendarEntryChange by another session after sinceTime, or
    ''' sinceTime itself when there is none. Rows whose changeGuid equals _sessionGuid are excluded,
    ''' so this session's own edits never move the result. Example: sinceTime 10:00:00.000, with a
    ''' change at 10:05 from another session and one at 10:07 from this session, returns 10:05.
    ''' </summary>
    Public Function GetLastEntryChangeTime(ByVal sinceTime As DateTime) As DateTime

        Dim returnValue As DateTime = sinceTime
        Dim sqlquery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                ' TOP 1 with ORDER BY changeDateTime DESC returns at most one row, the latest
                ' qualifying change.
                sqlquery = "Select TOP 1 changerUserID, calendarEntryID, changeDateTime, calendarEntryChangeTypeID FROM CalendarEntryChange WHERE changeGuid != '{0}' AND changeDateTime > '{1}' ORDER BY changeDateTime DESC"
                ' The format keeps milliseconds from sinceTime, so changes earlier in the same
                ' second do not compare greater.
                ' The format is ISO 8601, so SQL Server reads it the same way under any
                ' language setting.
                sqlquery = String.Format(sqlquery, _sessionGuid.ToString(), sinceTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture))
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sqlquery, True).CreateDataReader
        ' Runs at most once because of TOP 1; with no row, returnValue keeps sinceTime.
        Do While reader.Read
            returnValue = SafeReaders.GetValueAsDateTimeOrError(reader, "changeDateTime")
        Loop
        reader.Close()
        Return returnValue
    End Function


    ''' <summary>
    ''' Loads every calendar entry type for _language through
    ''' StoredProceduresManager.GetCalendarEntryTypes rather than an engine switch. Each row becomes
    ''' a CalendarEntryType, added in reader order. GetCalendarEntryTypeByID holds a near copy of
    ''' this mapping, so a new column has to be mapped in both places for their results to match.
    ''' </summary>
    Public Function GetCalendarEntryTypes() As CalendarEntryTypeList

        Dim returnValue As New CalendarEntryTypeList

        Dim reader As DataTableReader = StoredProceduresManager.GetCalendarEntryTypes(_language).CreateDataReader


        Do While reader.Read

            Dim typeID As Integer = SafeReaders.GetValueAsIntegerOrError(reader, "calendarEntryTypeID")
            Dim type As String = SafeReaders.GetValueAsString(reader, "calendarEntryType")
            Dim needAbsence As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "isAbsence")
            ' visible stays nullable and reaches the constructor as a Boolean?, unlike the other
            ' flags.
            Dim visibleItem As Boolean? = SafeReaders.GetValueAsBoolean(reader, "visible")
            Dim planMode As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "planMode")
            Dim multipleApproval As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "multipleApproval")
            Dim fullAssistRights As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "fullAssistantRights")
            Dim outOfOffice As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "outOfOfficeEmail")
            Dim doExchangeEntry As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "doExchangeEntry")
            Dim chargeValue As Decimal = SafeReaders.GetValueAsDecimalOrError(reader, "chargeValue")
            ' The colour fallbacks are the same as those in GetOrganisationalUnitByIDLight.
            Dim foreColor As Integer = SafeReaders.GetValueAsInteger(reader, "foreColor").GetValueOrDefault(Drawing.Color.Black.ToArgb)
            Dim backColor As Integer = SafeReaders.GetValueAsInteger(reader, "backColor").GetValueOrDefault(Drawing.Color.FromArgb(-5383962).ToArgb)
            Dim calendarEntryClassID As String = SafeReaders.GetValueAsString(reader, "calendarEntryClassID")
            Dim calendarEntryDayTypeID As String = SafeReaders.GetValueAsString(reader, "calendarEntryDayTypeID")
            Dim dayValue As Decimal = SafeReaders.GetValueAsDecimalOrError(reader, "dayValue")
            Dim hourValue As Decimal = SafeReaders.GetValueAsDecimalOrError(reader, "hourValue")


            ' The sixteen constructor arguments are positional, and several neighbours share a
            ' type (Booleans, Decimals, Strings), so a reordering still compiles. In the
            ' initializer, NULL fallbacks are: sendEmail False, isCustom and visibleInApp True,
            ' sortingNumber -2, prioritaet 0, deputyActivation 2, isDeleted and istVerfuegbar
            ' False.
            Dim type_ As New CalendarEntryType(typeID, type, needAbsence, visibleItem, planMode, multipleApproval, fullAssistRights, outOfOffice, doExchangeEntry, chargeValue, foreColor, backColor, calendarEntryClassID, calendarEntryDayTypeID, dayValue, hourValue) With
                {
                    .SendEmail = SafeReaders.GetValueAsBoolean(reader, "sendEmail").GetValueOrDefault,
                    .ClassLabel = SafeReaders.GetValueAsString(reader, "calendarEntryClass"),
                    .LimitPossible = SafeReaders.GetValueAsBooleanOrError(reader, "limitPossible"),
                    .IsCustom = SafeReaders.GetValueAsBooleanOrDefault(reader, "isCustom", True),
                    .VisibleInApp = SafeReaders.GetValueAsBooleanOrDefault(reader, "visibleInApp", True),
                    .ShortName = SafeReaders.GetValueAsString(reader, "shortName"),
                    .RequestMode = SafeReaders.GetValueAsBooleanOrError(reader, "requestMode"),
                    .ApprovalRequired = SafeReaders.GetValueAsBooleanOrError(reader, "approvalRequired"),
                    .IgnoreVisibleALTA = SafeReaders.GetValueAsBooleanOrError(reader, "ignoreVisibleALTA"),
                    .SortingNumber = SafeReaders.GetValueAsIntegerOrDefault(reader, "sortingNumber", -2),
                    .prioritaet = SafeReaders.GetValueAsIntegerOrDefault(reader, "prioritaet", 0),
                    .DeputyActivation = SafeReaders.GetValueAsIntegerOrDefault(reader, "deputyActivation", 2),
                    .DefaultStatus = New CalendarEntryChange(SafeReaders.GetValueAsString(reader, "defaultStatus")),
                    .IsDeleted = SafeReaders.GetValueAsBooleanOrDefault(reader, "isDeleted", False),
                    .istVerfuegbar = SafeReaders.GetValueAsBooleanOrDefault(reader, "istVerfuegbar", False),
                    .IsCommentVisible = SafeReaders.GetValueAsBooleanOrError(reader, "isCommentVisible"),
                    .LimitValue = SafeReaders.GetValueAsDecimal(reader, "limitValue"),
                    .LimitType = SafeReaders.GetValueAsIntegerOrError(reader, "limitType"),
                    .NotificationType = SafeReaders.GetValueAsIntegerOrError(reader, "notificationType"),
                    .workdayRate = SafeReaders.GetValueAsDecimal(reader, "workdayRate"),
                    .noWorkdayRate = SafeReaders.GetValueAsDecimal(reader, "noWorkdayRate")
                }

            ' SollZeit is set only when the column is not NULL; otherwise it keeps the type's own
            ' default. The value is read as minutes, so 480 becomes an 8-hour TimeSpan. After the
            ' null check, the fallback 0 in the next line is never used.
            If Not SafeReaders.GetValueAsInteger(reader, "sollZeit") Is Nothing Then
                type_.SollZeit = TimeSpan.FromMinutes(SafeReaders.GetValueAsIntegerOrDefault(reader, "sollZeit", 0))
            End If

            returnValue.Add(type_)
        Loop
        reader.Close()

        Return returnValue

    End Function

    ''' <summary>
    ''' Runs MSSQL_GetCalendarEntryTypes for _language, scans the rows in order and returns the
    ''' first whose calendarEntryTypeID equals typeID. If none matches, a default CalendarEntryType
    ''' is returned. The mapping mirrors GetCalendarEntryTypes except that SollZeit is not read
    ''' here.
    ''' </summary>
    Public Function GetCalendarEntryTypeByID(ByVal typeID As Integer) As CalendarEntryType

        Dim returnValue As New CalendarEntryType
        Dim sqlquery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                sqlquery = String.Format(My.Resources.MSSQL_GetCalendarEntryTypes, _language)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sqlquery, True).CreateDataReader

        Do While reader.Read
            ' GetValueAsInteger returns a nullable Integer. Comparing Nothing with typeID yields
            ' Nothing, which If treats as False, so a row with a NULL ID never matches.
            If SafeReaders.GetValueAsInteger(reader, "calendarEntryTypeID") = typeID Then

                Dim tmpTypeID As Integer = SafeReaders.GetValueAsIntegerOrError(reader, "calendarEntryTypeID")
                Dim tmpType As String = SafeReaders.GetValueAsString(reader, "calendarEntryType")
                Dim tmpNeedAbsence As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "isAbsence")
                Dim tmpVisibleItem As Boolean? = SafeReaders.GetValueAsBoolean(reader, "visible")
                Dim tmpPlanMode As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "planMode")
                Dim tmpMultipleApproval As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "multipleApproval")
                Dim tmpFullAssistRights As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "fullAssistantRights")
                Dim tmpOutOfOfficeMail As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "outOfOfficeEmail")
                Dim tmpDoExchangeEntry As Boolean = SafeReaders.GetValueAsBooleanOrError(reader, "doExchangeEntry")
                Dim tmpChargeValue As Decimal = SafeReaders.GetValueAsDecimalOrError(reader, "chargeValue")
                Dim tmpForeColor As Integer = SafeReaders.GetValueAsInteger(reader, "foreColor").GetValueOrDefault(Drawing.Color.Black.ToArgb)
                Dim tmpBackColor As Integer = SafeReaders.GetValueAsInteger(reader, "backColor").GetValueOrDefault(Drawing.Color.FromArgb(-5383962).ToArgb)
                Dim tmpCalendarEntryClassID As String = SafeReaders.GetValueAsString(reader, "calendarEntryClassID")
                Dim tmpCalendarEntryDayTypeID As String = SafeReaders.GetValueAsString(reader, "calendarEntryDayTypeID")
                Dim tmpDayValue As Decimal = SafeReaders.GetValueAsDecimalOrError(reader, "dayValue")
                Dim tmpHourValue As Decimal = SafeReaders.GetValueAsDecimalOrError(reader, "hourValue")

                returnValue = New CalendarEntryType(tmpTypeID, tmpType, tmpNeedAbsence, tmpVisibleItem, tmpPlanMode, tmpMultipleApproval, tmpFullAssistRights, tmpOutOfOfficeMail, tmpDoExchangeEntry, tmpChargeValue, tmpForeColor, tmpBackColor, tmpCalendarEntryClassID, tmpCalendarEntryDayTypeID, tmpDayValue, tmpHourValue) With
                                    {.SendEmail = SafeReaders.GetValueAsBoolean(reader, "sendEmail").GetValueOrDefault,
                                     .ClassLabel = SafeReaders.GetValueAsString(reader, "calendarEntryClass"),
                                     .IsCustom = SafeReaders.GetValueAsBooleanOrDefault(reader, "isCustom", True),
                                     .VisibleInApp = SafeReaders.GetValueAsBooleanOrDefault(reader, "visibleInApp", True),
                                     .ShortName = SafeReaders.GetValueAsString(reader, "shortName"),
                                     .RequestMode = SafeReaders.GetValueAsBooleanOrError(reader, "requestMode"),
                                     .ApprovalRequired = SafeReaders.GetValueAsBooleanOrError(reader, "approvalRequired"),
                                     .IgnoreVisibleALTA = SafeReaders.GetValueAsBooleanOrError(reader, "ignoreVisibleALTA"),
                                     .SortingNumber = SafeReaders.GetValueAsIntegerOrDefault(reader, "sortingNumber", -2),
                                     .prioritaet = SafeReaders.GetValueAsIntegerOrDefault(reader, "prioritaet", 0),
                                     .DeputyActivation = SafeReaders.GetValueAsIntegerOrDefault(reader, "deputyActivation", 2),
                                     .DefaultStatus = New CalendarEntryChange(SafeReaders.GetValueAsString(reader, "defaultStatus")),
                                     .IsDeleted = SafeReaders.GetValueAsBooleanOrDefault(reader, "isDeleted", False),
                                     .istVerfuegbar = SafeReaders.GetValueAsBooleanOrDefault(reader, "istVerfuegbar", False),
                                     .IsCommentVisible = SafeReaders.GetValueAsBooleanOrError(reader, "isCommentVisible"),
                                     .LimitPossible = SafeReaders.GetValueAsBooleanOrError(reader, "limitPossible"),
                                     .LimitValue = SafeReaders.GetValueAsDecimal(reader, "limitValue"),
                                     .LimitType = SafeReaders.GetValueAsIntegerOrError(reader, "limitType"),
                                     .NotificationType = SafeReaders.GetValueAsIntegerOrError(reader, "notificationType"),
                                     .workdayRate = SafeReaders.GetValueAsDecimal(reader, "workdayRate"),
                                     .noWorkdayRate = SafeReaders.GetValueAsDecimal(reader, "noWorkdayRate")
                                    }
                ' The first matching row wins; later rows with the same ID are not examined.
                Return returnValue
            End If
        Loop

        reader.Close()

        Return returnValue

    End Function

    ''' <summary>
    ''' Looks up a user by Windows SID. The SID is encrypted with Cryptor, and the encrypted text,
    ''' not the raw SID, goes into MSSQL_GetUserByWindowsID. After a match, the user's
    ''' authorisations, org-unit level and org-unit authorisations are added. With no match, an
    ''' empty AbsenceUser is returned.
    ''' </summary>
    Public Function GetUserByNTSID(ByVal ntsid As String) As User

        Dim returnValue As New AbsenceUser
        Dim sqlquery As String = String.Empty

        ' A blank or whitespace-only SID returns the empty user without a query. ntsid must not be
        ' Nothing, because Trim is called on it directly.
        If ntsid.Trim = String.Empty Then
            Return returnValue
        End If

        Dim crypt As New Cryptor
        Dim ntsidencr As String = String.Empty

        ntsidencr = crypt.Encrypt(ntsid)

        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                sqlquery = String.Format(My.Resources.MSSQL_GetUserByWindowsID, _language, ntsidencr)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sqlquery, True).CreateDataReader

        Dim rowFound As Boolean = False

        ' If several rows match, each one overwrites the fields, so the last row wins;
        ' authorisations are re-read for every row.
        Do While reader.Read

            rowFound = True

            returnValue.ID = SafeReaders.GetValueAsUlongOrError(reader, "userID")
            returnValue.SurName = SafeReaders.GetValueAsString(reader, "surname")
            returnValue.FirstName = SafeReaders.GetValueAsString(reader, "firstname")
            returnValue.MiddleName = SafeReaders.GetValueAsString(reader, "middlename")
            returnValue.Email = SafeReaders.GetValueAsString(reader, "email")
            returnValue.Position = SafeReaders.GetValueAsString(reader, "position")
            returnValue.LoginName = SafeReaders.GetValueAsString(reader, "loginName")

            ' Only "male" and "female" set Gender, compared case-sensitively under the default
            ' Option Compare Binary. Any other value leaves the Gender of the new AbsenceUser
            ' unchanged.
            Select Case SafeReaders.GetValueAsString(reader, "genderValue")
                Case "male"
                    returnValue.Gender = Gender.Male
                Case "female"
                    returnValue.Gender = Gender.Female
            End Select
            returnValue.PersonalNumber = SafeReaders.GetValueAsString(reader, "personalNumber")
            ' NULL birthday and entry dates fall back to a fixed early date, and a NULL retirement
            ' date to a far-future one, so the user never carries an empty date.
            returnValue.Birthday = SafeReaders.GetValueAsDateTime(reader, "birthday").GetValueOrDefault(New DateTime(1900, 1, 1))
            returnValue.EntryDate = SafeReaders.GetValueAsDateTime(reader, "entryDate").GetValueOrDefault(New DateTime(1900, 1, 1))
            returnValue.RetirementDate = SafeReaders.GetValueAsDateTime(reader, "retirementDate").GetValueOrDefault(New DateTime(2200, 1, 1))
            ' A NULL org unit ID becomes 0, and the unit is built from just this ID and name.
            Dim tmpOrgUnitID = SafeReaders.GetValueAsInteger(reader, "organisationalUnitID").GetValueOrDefault
            Dim tmpOrgUnitName = SafeReaders.GetValueAsString(reader, "organisationalUnitName")
            returnValue.OrgUnit = New OrganisationalUnit(tmpOrgUnitID, tmpOrgUnitName)

            ' Called per row with the user filled so far, so only the row read last determines the
            ' final authorisations.
            returnValue.Authorisations = GetUserAuthorisation(returnValue)

        Loop

        reader.Close()

        ' These follow only on a match, after the reader is closed. GetOrgUnitLevel is called for
        ' its effect on returnValue before OrgUnitLevel is read in the next statement, so the two
        ' calls must stay in this order.
        If rowFound Then
            GetOrgUnitLevel(returnValue)

            returnValue.OrgUnit.Authorisations = GetOrgUnitAuthorisation(returnValue.OrgUnit, returnValue.OrgUnitLevel, True, False)

        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Calls GetUser with a fixed argument set. This is the same call GetUserOrDefault makes with
    ''' getParentDeputy True, except that ID 0 is not special-cased here.
    ''' </summary>
    Public Function GetUserLight(ByVal id As ULong) As AbsenceUser
        Return GetUser(id, False, False, True, False, False, 1)
    End Function

    ''' <summary>
    ''' A non-zero ID goes to GetUser with getParentDeputy in the fourth position. ID 0 returns a
    ''' placeholder user without any query.
    ''' </summary>
    Public Function GetUserOrDefault(ByVal id As ULong, Optional ByVal minimizeData As Boolean = False, Optional ByVal getParentDeputy As Boolean = False) As AbsenceUser

        If id <> 0 Then
            If Not minimizeData Then

                Return GetUser(id, False, False, getParentDeputy, False, False, 1)
            Else

                Return GetUser(id, False, False, getParentDeputy, False, False, 1)
            End If
        Else
            ' Placeholder user with ID 0 and fixed names; it is not read from the database.
            Return New AbsenceUser(0, "Evrolor", "Admin")
        End If
    End Function

#End Region ' Methods

End Class
