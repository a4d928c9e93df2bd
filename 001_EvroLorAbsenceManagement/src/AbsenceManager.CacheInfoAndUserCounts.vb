' Reads and writes absence and user data in the database: calendar change tracking, user counts,
' license lists, timestamp permissions, subordinate units, per-year vacation flags and login
' names. Each method builds its SQL from _connection.Engine, and only DbEngine.MSSql yields a
' query; every other engine throws NotImplementedException before anything is run. Queries go
' through _connection.ThreadSafeQueryCommand, and columns are read with SafeReaders. The two
' refresh methods each keep their own watermark and their own ID list, so calling one never moves
' the other's position. Permission methods read LoggedUser, and a logged user with ID 0 passes
' their checks.
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports Zeiterfassung.DataAccess

Partial Public Class AbsenceManager

#Region "private data members"

#End Region


    ''' <summary>
    ''' Fetches CalendarEntryChange rows newer than _lastChangeDateTime and appends each row's
    ''' calendarEntryID to _changedCalEntryIDs, moving the watermark forward as it reads.
    ''' </summary>
    Public Sub RefreshCacheUpdateInfo()

        Dim query As String = String.Empty

        ' A call queries only when the watermark differs from the one the previous query used. A
        ' query that returns rows moves _lastChangeDateTime away from _lastChangeDateTimeCheck, so
        ' the next call queries again.
        If _lastChangeDateTimeCheck = _lastChangeDateTime Then Exit Sub

        ' The check value is stored before the query runs, so the next call compares against the
        ' watermark this query started from.
        _lastChangeDateTimeCheck = _lastChangeDateTime
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                ' The "s" format gives the sortable yyyy-MM-ddTHH:mm:ss form, with no fraction and
                ' no offset, quoted as a string literal for SQL Server to compare.
                query = String.Format("SELECT * FROM CalendarEntryChange WHERE changeDateTime > '{0}' ORDER BY changeDatetime ASC", _lastChangeDateTime.ToString("s"))
            Case Else
                Throw New NotImplementedException()
        End Select

        ' Every call that gets past the guard writes the full query text to the console.
        Console.WriteLine(String.Format("RefreshCacheUpdateInfo {0}", query))
        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While reader.Read
            ' Rows arrive in ascending order, so the watermark ends at the newest change.
            ' Example: a last change at 10:15:30.400 stores 10:15:30.400, which the next
            ' query sends as 10:15:30 and compares with ">".
            Me._lastChangeDateTime = SafeReaders.GetValueAsDateTimeOrError(reader, "changeDateTime")
            ' Add runs once per returned row. That includes a row matched again on a later call
            ' because the bound is cut to whole seconds.
            Me._changedCalEntryIDs.Add(SafeReaders.GetValueAsUlongOrError(reader, "calendarEntryID"))
        End While

    End Sub

    ''' <summary>
    ''' Same query as RefreshCacheUpdateInfo, but it uses _depLastChangeDateTime and
    ''' _depChangedCalEntryIDs. It has no early-exit guard, so every call hits the database.
    ''' </summary>
    Public Sub RefreshDepCacheUpdateInfo()

        Dim query As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                query = String.Format("SELECT * FROM CalendarEntryChange WHERE changeDateTime > '{0}' ORDER BY changeDatetime ASC", _depLastChangeDateTime.ToString("s"))
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While reader.Read
            ' With ascending order, the last row read leaves this watermark at the newest change
            ' returned. With no rows it stays as it was.
            Me._depLastChangeDateTime = SafeReaders.GetValueAsDateTimeOrError(reader, "changeDateTime")
            Me._depChangedCalEntryIDs.Add(SafeReaders.GetValueAsUlongOrError(reader, "calendarEntryID"))
        End While

    End Sub


    ''' <summary>
    ''' Runs the resource query and returns activeUserCount from the last row read. It returns 0
    ''' when the query yields no rows.
    ''' </summary>
    Public Function GetActiveUserCount() As Integer
        Dim result As Integer = 0

        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()

            Case DbEngine.MSSql
                query = My.Resources.Resources.MSSQL_GetActiveUserCount

            Case Else
                Throw New NotImplementedException()
        End Select

        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While reader.Read
            result = SafeReaders.GetValueAsIntegerOrError(reader, "activeUserCount")
        End While
        ' The reader is closed before returning, so the connection is free for the next command.
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Same pattern as GetActiveUserCount, but reading passiveUserCount. It returns 0 when no row
    ''' comes back.
    ''' </summary>
    Public Function GetPassiveUserCount() As Integer
        Dim result As Integer = 0

        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()

            Case DbEngine.MSSql
                query = My.Resources.Resources.MSSQL_GetPassiveUserCount

            Case Else
                Throw New NotImplementedException()
        End Select

        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While reader.Read
            result = SafeReaders.GetValueAsIntegerOrError(reader, "passiveUserCount")
        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Lists every user the resource query returns, with name, active flag and unit, for license
    ''' statistics. A caller with a nonzero ID needs UM_ADM_LICENSES or gets an
    ''' AuthorizationException; ID 0 skips the check.
    ''' </summary>
    Public Function GetUsersForLicenseStatistics() As List(Of User)
        If LoggedUser.ID <> 0 Then
            If Not LoggedUser.HasAuthorisation("UM_ADM_LICENSES") Then Throw New Utils.AuthorizationException
        End If
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                query = My.Resources.Resources.MSSQL_GetUsersForLicenseStatistics
            Case Else
                Throw New NotImplementedException()
        End Select
        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        Dim result As New List(Of User)
        While reader.Read
            '' der boolsche wert hasLogin gibt an, ob ein User Aktiv ist (aktive User erben in der DB die Rollen der usergruppen, PassiveUser sind in keiner Gruppe vermerkt)
            Dim user As New User(SafeReaders.GetValueAsUlongOrError(reader, "userID"), SafeReaders.GetValueAsString(reader, "surname"), SafeReaders.GetValueAsString(reader, "firstname"))
            ' A missing or unreadable hasLogin value counts as False, so such a user is treated as
            ' passive.
            user.IsActive = SafeReaders.GetValueAsBooleanOrDefault(reader, "hasLogin", False)
            '' user ein eine dummy-Orgunit stecken, um bei der Liste nach Unit sortieren zu können
            user.OrgUnit = New OrganisationalUnit(SafeReaders.GetValueAsIntegerOrDefault(reader, "organisationalUnitID", -1), If(SafeReaders.GetValue(reader, "organisationalUnitName"), My.Resources.Resources.WORD_UNASSIGNED))
            result.Add(user)
        End While
        Return result
    End Function

    ''' <summary>
    ''' Grants viewing when the logged user has ID 0, is the target user, or holds any one of four
    ''' admin authorisations. Otherwise viewing depends on the logged user's level in the target
    ''' user's unit inside _authOrgUnits.
    ''' </summary>
    Public Function ZE_MayViewUserTimestamps_ALT(userID As ULong) As Boolean
        Dim result As Boolean = False
        Dim hasAuthUserManagement As Boolean = LoggedUser.HasAuthorisation("UM_ADM_USERS")
        Dim hasLicenseManagementPermission = LoggedUser.HasAuthorisation("UM_ADM_LICENSES")
        Dim hasGlobalSettingsManagementPermission = LoggedUser.HasAuthorisation("UM_ADM_GLOBALSETTINGS")
        Dim hasCalendarEntryTypeManagement = LoggedUser.HasAuthorisation("UM_ADM_CALENDAR_ENTRY_TYPES")

        If LoggedUser.ID = 0 OrElse userID = LoggedUser.ID OrElse hasAuthUserManagement OrElse hasLicenseManagementPermission OrElse hasGlobalSettingsManagementPermission OrElse hasCalendarEntryTypeManagement Then 'admin darf alles hier sehen
            result = True
        Else
            ' Loads the target user only to learn the ID of their unit.
            Dim configUser As AbsenceUser = GetUser(userID, False, False, True, False, False, 1)

            Dim ou As AbsenceOrganisationalUnit = Nothing
            Try
                ' Any exception here is logged and ou stays Nothing, which makes the result False.
                ' This covers a user or unit that cannot be found or cast.
                ou = DirectCast(_authOrgUnits.GetOrganisationalUnitByIDInTrees(configUser.OrgUnit.ID), AbsenceOrganisationalUnit)
            Catch ex As Exception
                AppLogManager.Error(ex, LogAppModul.Users)
            End Try

            ' Only the User.LVL_LEADER and User.LVL_ASSISTANT levels allow viewing. Any other
            ' level, or no matching unit, denies it.
            If ou IsNot Nothing AndAlso (ou.OrgUnitLevelOfLoggedUser = User.LVL_LEADER OrElse ou.OrgUnitLevelOfLoggedUser = User.LVL_ASSISTANT) Then  'darf dieser User voll verwalten oder ze my-Ansicht sehen
                result = True
            Else
                result = False
            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' Decides whether the logged user may edit a user's timestamps. Own entries depend on
    ''' LoggedUser.OrgUnitLevel; other users' entries depend on the level held in that user's unit.
    ''' For example, a logged user at level 2 in another user's unit gets True even without the
    ''' broad authorisations.
    ''' </summary>
    Public Function ZE_MayEditUserTimestamps_ALT(userID As ULong) As Boolean

        Dim result As Boolean
        If LoggedUser.ID = 0 Then 'admin darf alles hier sehen
            result = True
        Else
            If LoggedUser.ID = userID Then
                If LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") Then ' Volle Berechtigungen zum Bearbeiten aller User Zeitstempel inkl. Urlaubs- und Krankheitseinträge
                    result = True
                Else
                    ' Level 1 needs UM_TA_CAN_ALLOWED_ALL and level 2 depends on a global
                    ' parameter. Every other level, including 0, is denied for own entries.
                    Select Case LoggedUser.OrgUnitLevel
                        Case 1 '' Start der Leaderansicht
                            If LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then 'Berechtigung zum Bearbeiten der Zeitstempel anderer User, deren Einträge Urlaubs-und Krankheitseinträge sowie Abwesenheitsanträge beinhalten
                                result = True
                            Else
                                result = False
                            End If
                        Case 2 '' Start der Adminansicht
                            ' The check is a string comparison with "1", so "0", an empty value or
                            ' any other text denies self-approval.
                            If GetGlobalParameter("LEADER_MAY_APPROVE_OWN_ENTRIES", True) = "1" Then 'Selbstfreigabe inkl. Kommen/Gehen-Einträge ohne Voraussetzung weiterer Berechtigungen im ZE-Modul 
                                result = True
                            Else
                                result = False
                            End If
                        Case Else
                            result = False
                    End Select
                End If
            Else
                ' For another user, the decision needs that user's unit from the authorised unit
                ' trees.
                Dim configUser As AbsenceUser = GetUser(userID, False, False, True, False, False, 1)

                Dim ou As AbsenceOrganisationalUnit = Nothing
                Try
                    ou = DirectCast(_authOrgUnits.GetOrganisationalUnitByIDInTrees(configUser.OrgUnit.ID), AbsenceOrganisationalUnit)
                Catch ex As Exception
                    AppLogManager.Error(ex, LogAppModul.Users)
                End Try

                ' If the unit was not found, or the lookup threw, the result is False. The
                ' UM_ENTRY_CHANGE_ALL and UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES checks below run only
                ' when the unit was found.
                If ou Is Nothing Then
                    result = False
                Else
                    If LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") Then
                        result = True
                    ElseIf LoggedUser.HasAuthorisation("UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES") Then
                        result = True
                    Else
                        ' Here the numbers 1 and 2 are tested directly against the level the
                        ' logged user holds in the target's unit. At level 2, editing is granted
                        ' with no further authorisation.
                        Select Case ou.OrgUnitLevelOfLoggedUser
                            Case 1 '' Start der Leaderansicht
                                If LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then 'Berechtigung zum Bearbeiten der Zeitstempel anderer User, deren Einträge Urlaubs-und Krankheitseinträge sowie Abwesenheitsanträge beinhalten
                                    result = True
                                Else
                                    result = False
                                End If
                            Case 2 '' Start der Adminansicht
                                result = True
                            Case Else
                                result = False
                        End Select
                    End If
                End If
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the units where userID has a non-ALIAS membership at level 2. When inheritance
    ''' applies, it also returns every unit below them. Example: level 2 on unit A, whose children
    ''' are B and C, gives A, B and C with inheritance and only A without it.
    ''' </summary>
    Public Function ZE_GetSubordinateUnitsForUser(userID As ULong, ignoreInherited As Boolean) As IEnumerable(Of OrganisationalUnit)

        Dim result As New List(Of OrganisationalUnit)

        Dim hasAccessByInheritance As Boolean = False
        ' Inheritance is used only when the caller does not ask to ignore it and
        ' PERMISSION_INHERITANCE is exactly "1".
        If Not ignoreInherited AndAlso GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then hasAccessByInheritance = True

        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()

            Case DbEngine.MSSql
                ' The recursive CTE joins children on parentOrganisationalUnitID. The WHERE
                ' @recursive = 1 line stops it after the starting units when inheritance is off.
                ' GROUP BY merges a unit that is reached more than once into one row.
                query = String.Format("Declare @userID BIGINT; Declare @recursive BIT; " &
                                            " Set @userID = {0}; Set @recursive = {1}; " &
                                            " With treeCTE As ( " &
                                            "    -- initial invocation " &
                                            "	Select [organisationalUnitID], [organisationalUnitName], [parentOrganisationalUnitID], [direct] = 1 " &
                                            "    FROM [dbo].[OrganisationalUnit]  " &
                                            "	WHERE  " &
                                            "		(SELECT [OrganisationalUnit_has_User].unitUserLevelID  " &
                                            "		FROM OrganisationalUnit_has_User  " &
                                            "		WHERE [OrganisationalUnit_has_User].organisationalUnitID = [OrganisationalUnit].organisationalUnitID " &
                                            "		And [OrganisationalUnit_has_User].unitUserTypeID <> 'ALIAS' " &
                                            "		AND OrganisationalUnit_has_User.userID = @userID) = 2 " &
                                            "    UNION ALL " &
                                            "    -- recursive call " &
                                            "	SELECT OU.[organisationalUnitID], OU.[organisationalUnitName], OU.[parentOrganisationalUnitID], [direct] = 0 FROM treeCTE  " &
                                            "	INNER JOIN [dbo].[OrganisationalUnit] AS OU " &
                                            "    ON OU.[parentOrganisationalUnitID] = treeCTE.[organisationalUnitID] " &
                                            "	WHERE @recursive = 1 ) " &
                                            "SELECT [organisationalUnitID], [organisationalUnitName], [parentOrganisationalUnitID], MAX([direct]) AS directAssigned  FROM treeCTE " &
                                            " GROUP BY [organisationalUnitID], [organisationalUnitName], [parentOrganisationalUnitID] ",
                                            userID, If(hasAccessByInheritance, 1, 0))
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While reader.Read
            ' Only the ID and name are read. The parent ID and the directAssigned column from the
            ' query are not used here.
            result.Add(New AbsenceOrganisationalUnit(SafeReaders.GetValueAsIntegerOrError(reader, "organisationalUnitID"),
                                              SafeReaders.GetValueAsString(reader, "organisationalUnitName")))
        End While

        Return result

    End Function


    ''' <summary>
    ''' Flattens the users of every subordinate unit into one sequence, and no de-duplication is
    ''' done across units. The units query runs at call time, but SelectMany is lazy, so
    ''' GetUserListLight and the UM_USR_SHOW_DEACTIVATED check run per unit only while the result is
    ''' enumerated.
    ''' </summary>
    Public Function ZE_GetSubordinateUsersForUser(userID As ULong, ignoreInherited As Boolean) As IEnumerable(Of AbsenceUser)

        Return ZE_GetSubordinateUnitsForUser(userID, ignoreInherited).SelectMany(Function(ou) GetUserListLight(ou, If(LoggedUser.HasAuthorisation("UM_USR_SHOW_DEACTIVATED"), 2, 1), False, "NORMAL"))

    End Function


    ''' <summary>
    ''' Each flag that is set becomes 1 or 0, and an unset flag stays Nothing. String.Format writes
    ''' Nothing as an empty string. For example, valid=True with useDays=Nothing fills the resource
    ''' template with "1" and "".
    ''' </summary>
    Public Function GetCalendarEntryIDsByCalculationFlags(valid As Boolean?, useDays As Boolean?) As List(Of ULong)
        Dim result As New List(Of ULong)
        Dim query As String = String.Empty

        Dim iValid As Integer? = Nothing
        Dim iUseDays As Integer? = Nothing
        If Not IsNothing(valid) Then iValid = Convert.ToInt32(valid)
        If Not IsNothing(useDays) Then iUseDays = Convert.ToInt32(useDays)
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()

            Case DbEngine.MSSql
                query = String.Format(My.Resources.Resources.MSSQL_GetCalendarEntryIDsByCalculationFlags,
                                      iValid, iUseDays)

            Case Else
                Throw New NotImplementedException()
        End Select

        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader

        While reader.Read()
            result.Add(SafeReaders.GetValueAsUlongOrError(reader, "calendarEntryID"))
        End While
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Returns the imported flag from the last matching VacationLimit row. It returns False when
    ''' the user has no row for that year.
    ''' </summary>
    Public Function IsImportedYear(usr As User, year As Integer) As Boolean
        Dim result As Boolean = False
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                query = String.Format("SELECT imported FROM VacationLimit WHERE userID = '{0}' AND vacationYear = '{1}'", usr.ID, year)
            Case Else
                Throw New NotImplementedException()
        End Select
        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While reader.Read
            result = SafeReaders.GetValueAsBooleanOrError(reader, "imported")
        End While
        reader.Close()
        Return result
    End Function

    ''' <summary>
    ''' Sets imported to 1 or 0 for the user and year. It returns True whenever the command does not
    ''' throw, even if no row matched. Exceptions are logged and return False.
    ''' </summary>
    <Obsolete("Probably no longer needed due to locking system")>
    Public Function MarkImportedYear(usr As User, year As Integer, isImported As Boolean) As Boolean
        Dim result As Boolean
        Dim query As String = String.Empty
        Dim isImportedAsInteger = 0
        If isImported Then
            isImportedAsInteger = 1
        End If

        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                query = String.Format("UPDATE VacationLimit SET imported = '{2}' WHERE userID = '{0}' AND vacationYear = '{1}'", usr.ID, year, isImportedAsInteger)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(query, True)
            result = True
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.Users)
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' When marking as manually set, the current LoggedUser.ID goes into the fourth placeholder.
    ''' When clearing, 0 goes in instead. It returns True unless the command throws, and a thrown
    ''' exception is logged and returns False.
    ''' </summary>
    Public Function MarkAsManuallySet(usr As User, year As Integer, manuallySet As Boolean) As Boolean
        Dim result As Boolean
        Dim query As String = String.Empty
        Dim isManualAsInteger = 0
        Dim userId As ULong = LoggedUser.ID
        If manuallySet Then
            isManualAsInteger = 1
        Else
            userId = 0
        End If

        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                query = String.Format(My.Resources.Resources.MSSQL_MarkManuallySet, usr.ID, year, isManualAsInteger, userId)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(query, True)
            result = True
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.Users)
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' HasRows is read without calling Read. The result is True as soon as any VacationLimit row
    ''' exists for that user and year.
    ''' </summary>
    Public Function YearHasData(usr As User, year As Integer) As Boolean
        Dim result As Boolean = False
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                query = String.Format("SELECT * FROM VacationLimit WHERE userID = '{0}' AND vacationYear = '{1}'", usr.ID, year)
            Case Else
                Throw New NotImplementedException()
        End Select
        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader

        result = reader.HasRows
        reader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Writes a login name for uid after checking that no other user already has it; a clash
    ''' returns False without updating. trace_error collects one letter per step reached, and the
    ''' error log includes it to show how far the method got.
    ''' </summary>
    Public Function SetUserLoginName(uid As ULong, Optional loginName As String = "") As Boolean
        Dim result As Boolean
        Dim query As String = String.Empty
        Dim trace_log_message As String
        Dim timeStamp As Date = Date.Now
        Dim trace_error As String = "a"

        ''' check, if loginName is in use in other usersettings.  Grundbedingung: loginName muss unique sein, unabhaengig vom Type 
        If Not String.IsNullOrWhiteSpace(loginName) Then
            Dim exID = GetUserIDByLoginName(loginName)
            trace_error += "b"

            ' A name already held by uid itself passes, so saving an unchanged name still runs the
            ' update.
            If exID.HasValue AndAlso exID <> uid Then
                trace_error += "c"

                trace_log_message = String.Format("SaveUser().SaveUserLoginName(), id = {0}, exID = {1}, loginname = '{2}, result = false'",
                                                  uid, exID, loginName)
                ' Logs two durations in milliseconds: time since this call started, and time since
                ' AppLogManager.timeSTamp.
                trace_log_message += String.Format(", dauert {0} / {1}", Math.Round((Date.Now - timeStamp).TotalMilliseconds), Math.Round((Date.Now - AppLogManager.timeSTamp).TotalMilliseconds))
                AppLogManager.Extended(trace_log_message, LogAppModul.Users)

                Return False
            End If
        End If

        'DB query bestimmen
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                ' A whitespace-only name skips the uniqueness check above but is not empty, so it
                ' is written as given.
                If loginName <> String.Empty Then
                    trace_error += "d"
                    ' Single quotes are doubled so that the name stays inside the SQL string
                    ' literal.
                    query = String.Format("UPDATE [User] SET [loginName] = '{1}' WHERE userID = {0}", uid, loginName.Replace("'", "''"))
                Else
                    trace_error += "e"
                    ' DBNull.Value formats as an empty string, so this writes an empty string
                    ' literal, not SQL NULL.
                    query = String.Format("UPDATE [User] SET [loginName] = '{1}' WHERE userID = {0}", uid, DBNull.Value)
                End If

            Case Else
                Throw New NotImplementedException()
        End Select

        'query ausführen
        trace_log_message = String.Format("SaveUser().SaveUserLoginName(),  query={0}", query)
        AppLogManager.Extended(trace_log_message, LogAppModul.Users)

        Try
            trace_error += "f"
            _connection.ThreadSafeQueryCommand(query, True)
            trace_error += "g"

            trace_log_message = String.Format("SaveUser().SaveUserLoginName(), id = {0}, loginname='{1}, result = true'", uid, loginName)
            AppLogManager.Extended(trace_log_message, LogAppModul.Users)
            result = True
        Catch ex As Exception
            trace_error += "h"
            trace_log_message = String.Format("SaveUser().SaveUserLoginName(); error trace'{0}; Windows message:{1}", trace_error, ex.Message)
            AppLogManager.Error(ex, trace_log_message, LogAppModul.Users)
            ' Jumps to the failure path, which logs the durations and returns False.
            GoTo bye
        End Try

        ' The success path returns True directly, so the code after the label runs only through
        ' the GoTo.
        Return True

bye:
        trace_log_message = String.Format("SaveUser().SaveUserLoginName(), id = {0}, loginname='{1}, result= false, End'", uid, loginName)
        trace_log_message += String.Format(", dauert {0} / {1}", Math.Round((Date.Now - timeStamp).TotalMilliseconds), Math.Round((Date.Now - AppLogManager.timeSTamp).TotalMilliseconds))
        AppLogManager.Extended(trace_log_message, LogAppModul.Users)

        Return False
    End Function

    ''' <summary>
    ''' Reports whether any user other than userId already has this card ID. A card ID of 0 counts
    ''' as no card and returns False without querying.
    ''' </summary>
    Private Function IsoCardIdExist(userId As Long, isoCardId As Long) As Boolean
        If isoCardId = 0 Then Return False

        Dim query As String = String.Empty
        Dim result As Boolean = False
        Select Case _connection.Engine
            Case DbEngine.M4Net
                Throw New NotImplementedException()
            Case DbEngine.MSSql
                query = $"SELECT 1 FROM [User] WHERE isoCardId = {isoCardId} AND userID <> {userId}"
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim reader = Me._connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While reader.Read
            result = True  'Card is used
        End While
        reader.Close()

        Return result
    End Function
End Class
