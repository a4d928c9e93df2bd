' Decides what the logged-in user may see, looks up login data, loads a deputy's account as the
' represented user, and keeps the session's action messages. Visibility checks run from broad
' permissions down to leader, assistant and sub-unit rules, and the first one that matches
' decides. When deputy permission inheritance is on, CheckAndLoadRepresentedUser searches today's
' deputy calendar entries, and on a match AuthenticateRepresentedUser fills _representedUser and
' _representedOrgUnits, which Logout clears again. Action messages collect through
' InsertActionInfo and GetLastActionInfo hands them out once. The SQL-building methods accept only
' the MSSQLServer engine; any other engine throws NotImplementedException.
Imports System.Net.Mail
Imports EvroLor.DataManagement
Imports EvroLor.Utils
Imports EvroLor.OutlookManagementWrapper
Imports EvroLor.UserManagement
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports EvroLor.AbsenceManagement.Extensions
Imports System.Drawing
Imports EvroLor.DataManagement.EvrolorUtils
Imports EvroLor.DataManagement.Enums
Imports EvroLor.UserManagement.Helper
Imports EvroLor.Utils.Extensions
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Drawing.Imaging
Imports EvroLor.UserManagement.Interfaces
Imports EvroLor.Utils.Data
Imports EvroLor.Utils.Data.BL
Imports EvroLor.AbsenceManagement.Interfaces


Partial Public Class AbsenceManager

#Region "Fields"

#End Region

#Region "Properties"

#End Region

#Region "Methods"

    ''' <summary>
    ''' This function checks if the logged in user may see the users of the passed OU.
    ''' </summary>
    ''' <param name="ou">OrganisationUnit of which the users should be visible or not.</param>
    ''' <returns>True if visible</returns>
    Public Function MaySeeUsersInOrgUnit(ou As OrganisationalUnit) As Boolean
        ' ID 0 is what GetUserIDByLoginName returns for the login name ADMIN, so that account
        ' passes without any further check.
        If LoggedUser.ID = 0 Then
            'Supervisor visible
            Return True
        End If

        If LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") Then
            'Administrator of root node may see all organisationalUnits
            Return True
        End If

        ' The lookup in the authorised trees is tried a second time after a logged failure; if
        ' both attempts fail, menuOrgUnit stays Nothing and the method returns False.
        Dim menuOrgUnit As AbsenceOrganisationalUnit = Nothing
        Try
            menuOrgUnit = _authOrgUnits.GetOrganisationalUnitByIDInTrees(ou.ID)
        Catch ex As Exception
            AppLogManager.Error(ex)
            Try
                menuOrgUnit = _authOrgUnits.GetOrganisationalUnitByIDInTrees(ou.ID)
            Catch ex2 As Exception
                AppLogManager.Error(ex2)
            End Try
        End Try

        ' A unit outside the user's authorised trees is never visible, whatever role checks
        ' follow.
        If menuOrgUnit Is Nothing Then
            Return False
        End If

        ' The checks below are evaluated in order and the first one that holds returns True;
        ' UM_OWN_ORGUNIT_VISIBLE alone makes every unit found in the authorised trees visible.
        If LoggedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") Then
            Return True
        ElseIf LoggedUserIsLeaderInUnitIds.Any(Function(x) x = ou.ID) Then
            'User is Leader in this OrgUnit
            Return True
        ElseIf LoggedUserIsAssistentInUnitIds.Any(Function(x) x = ou.ID) Then
            'User is Assistant in this OrgUnit
            Return True

        ElseIf LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso IsSubOrgUnitOfViaDB(ou.ID, LoggedUser.OrgUnit) Then
            ' Reached when IsSubOrgUnitOfViaDB places the unit under the user's own unit.
            Return True

        ElseIf LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") AndAlso IsSubOrgUnitOfViaDB(ou.ID, New OrganisationalUnit With {.ID = Me.GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID)}) Then
            ' The reference unit here is the parent of the user's own unit, so the database check
            ' is made one level higher than in the previous branch.
            Return True

        Else
            Return False
        End If
    End Function

    Private Sub CheckAndLoadRepresentedUser()
        ' Deputy representation is loaded only when the global parameter equals "1" exactly; any
        ' other value skips the whole search.
        If GetGlobalParameter("DEPUTY_PERMISSION_INHERITANCE", True) = "1" Then
            'Check if deputys exist
            Dim _userList As List(Of AbsenceUser) = New List(Of AbsenceUser)
            _userList.Add(LoggedUser)

            ' The window covers today from 00:00:00 to 23:59:59, because EndDate is moved one day
            ' forward and then back one second.
            Dim StartDate As Date = Date.Today
            Dim EndDate As Date = Date.Today
            EndDate = EndDate.AddDays(1).AddSeconds(-1)

            Dim _currentDeputyList = GetCalendarEntriesOfDeputies(_userList, StartDate, EndDate, True, True, False)


            'Loop through the list and take the first absence type
            For Each diff In _currentDeputyList
                ' ActualStatus is a string, so it is compared with the enum names; only entries in
                ' the APPROVAL or CANCELAPPLICATION state count.
                If diff.ActualStatus = AbsenceStatus.APPROVAL.ToString() OrElse diff.ActualStatus = AbsenceStatus.CANCELAPPLICATION.ToString() Then
                    ' Only absence types qualify. The range test below extends the end date to
                    ' 23:59:59, so an entry that ends on the current day still matches at midnight
                    ' of that day.
                    If diff.Type.IsAbsence Then
                        'not using timespans for backwards comaptibilty
                        If (StartDate >= diff.EntryStart.Date AndAlso StartDate <= diff.EntryEnd.Date.AddDays(1).AddSeconds(-1)) Then
                            'deputy for today exists -> set represented user
                            AuthenticateRepresentedUser(diff.User.ID)
                            ' The first matching entry wins; any later entries in the list are
                            ' ignored.
                            Return
                        End If
                    End If
                End If
            Next

        End If
    End Sub


    ''' <summary>
    ''' Loads a user record into _representedUser and its org units into _representedOrgUnits. The
    ''' method uses only the first row returned: once it is filled, the reader is closed and the
    ''' method exits.
    ''' </summary>
    Private Sub AuthenticateRepresentedUser(userID As ULong)
        AppLogManager.Info($"AuthenticateRepresentedUser of UserId:{userID} started")

        Dim dr As DataTableReader = StoredProceduresManager.GetUser(userID, _language, "NORMAL").CreateDataReader()

        Do While dr.Read()
            ' A new object replaces any previous represented user before the fields are set.
            _representedUser = New AbsenceUser()

            _representedUser.ID = SafeReaders.GetValueAsULongOrError(dr, "userID")
            _representedUser.SurName = SafeReaders.GetValueAsString(dr, "surname")
            _representedUser.FirstName = SafeReaders.GetValueAsString(dr, "firstname")
            _representedUser.MiddleName = SafeReaders.GetValueAsString(dr, "middlename")
            _representedUser.Email = SafeReaders.GetValueAsString(dr, "email")
            _representedUser.Position = SafeReaders.GetValueAsString(dr, "position")
            _representedUser.LoginName = SafeReaders.GetValueAsString(dr, "loginName")

            ' Gender values other than "male" or "female" leave Gender at its default.
            Select Case SafeReaders.GetValueAsString(dr, "genderValue")
                Case "male"
                    _representedUser.Gender = Gender.Male
                Case "female"
                    _representedUser.Gender = Gender.Female
            End Select

            _representedUser.PersonalNumber = SafeReaders.GetValueAsString(dr, "personalNumber")

            ' Missing dates are replaced with fixed defaults: an early date for birthday and entry
            ' date, and a far-future date for retirement.
            _representedUser.Birthday = SafeReaders.GetValueAsDateTime(dr, "birthday").GetValueOrDefault(New DateTime(1900, 1, 1))
            _representedUser.EntryDate = SafeReaders.GetValueAsDateTime(dr, "entryDate").GetValueOrDefault(New Date(1900, 1, 1))
            _representedUser.RetirementDate = SafeReaders.GetValueAsDateTime(dr, "retirementDate").GetValueOrDefault(New Date(2200, 1, 1))

            _representedUser.OrgUnit = New OrganisationalUnit(SafeReaders.GetValueAsIntegerOrError(dr, "organisationalUnitID"), SafeReaders.GetValueAsString(dr, "organisationalUnitName"))

            _representedUser.Authorisations = GetUserAuthorisation(_representedUser)
            _representedUser.Attributes = GetUserAttributes(_representedUser, True, False)
            'load also the user attributes with default value, that have not been added yet
            _representedUser.Attributes.AddRange(GetUserAttributes(_representedUser, False, False))

            _representedUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(dr, "SubstitutionRequired").GetValueOrDefault(False)
            _representedUser.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(dr, "obligatorySubstitutes").GetValueOrDefault(0)
            ' The represented user's org unit list is loaded into the shared field that Logout
            ' clears.
            _representedOrgUnits = GetOrganisationalUnitListOfUser(_representedUser)


            _representedUser.Authenticated = True

            ' The reader is closed before the org-unit calls that follow. Because of the Exit Sub
            ' below, the "finished" log line is written only when no row was found.
            dr.Close()

            ' Runs before OrgUnitLevel is read on the next line.
            GetOrgUnitLevel(_representedUser)
            _representedUser.OrgUnit.Authorisations = GetOrgUnitAuthorisation(_representedUser.OrgUnit, _representedUser.OrgUnitLevel, True, False)
            Exit Sub

        Loop

        ' Reached only when the query returned no rows, in which case _representedUser keeps
        ' whatever value it had before.
        dr.Close()

        AppLogManager.Info($"AuthenticateRepresentedUser of UserId:{userID} finished")


    End Sub

    ''' <summary>
    ''' Returns the stored loginPassword of a visible user, or an empty string when no row matches;
    ''' if several rows match, the last one is returned.
    ''' </summary>
    Public Function GetUserEncryptedPassword(ByVal id As ULong) As String
        Dim strRet As String = String.Empty
        Dim sqlQuery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                sqlQuery = $"SELECT loginPassword FROM [User] WHERE userID = '{id}' AND visible = '1'"
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(sqlQuery, True).CreateDataReader()
        While dr.Read()
            strRet = SafeReaders.GetValueAsString(dr, "loginPassword")
        End While
        dr.Close()
        Return strRet
    End Function

    Public Function GetUserIDByLoginName(loginName As String) As ULong?
        ' The check ignores case, so "admin" also returns 0 without querying the database.
        If loginName.ToUpper = "ADMIN" Then
            Return 0
        End If

        Dim strRet As ULong? = Nothing
        Dim sqlQuery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                sqlQuery = $"SELECT userID FROM [User] WHERE loginName = @LOGIN_NAME AND visible = '1'"
            Case Else
                Throw New NotImplementedException
        End Select

        ' Uses its own connection and a parameterised command, and closes that connection in
        ' Finally.
        Dim sqlConn = New SqlConnection(_connection.ConnectionString)

        Try
            sqlConn.Open()
            Dim sqlCmd As New SqlCommand With {
                  .Connection = sqlConn,
                  .CommandText = sqlQuery
                 }
            sqlCmd.Parameters.Add("@LOGIN_NAME", SqlDbType.NVarChar).Value = loginName
            Dim reader As SqlDataReader = sqlCmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read()
                    ' If several visible users share the login name, the last row read wins.
                    strRet = Convert.ToUInt64(reader("userID"))
                End While
            End If
            reader.Close()

        Catch ex As Exception
            ' Errors are logged, and the method then returns Nothing, or any ID already read.
            AppLogManager.Error(ex)
        Finally
            sqlConn.Close()
        End Try

        Return strRet
    End Function

    ''' <summary>
    ''' Returns Nothing when no visible user has this card ID; otherwise it returns the last row's
    ''' userID.
    ''' </summary>
    Public Function GetUserIDByISOCardId(IsoId As Long) As ULong?
        Dim strRet As ULong? = Nothing
        Dim sqlQuery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                sqlQuery = $"SELECT userID FROM [User] WHERE isocardid = '{IsoId}' AND visible = '1'"
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(sqlQuery, True).CreateDataReader()
        While dr.Read()
            strRet = SafeReaders.GetValueAsULong(dr, "userID")
        End While
        dr.Close()
        Return strRet
    End Function

    ''' <summary>
    ''' True only when a visible user exists and the stored password is not empty; an unknown ID
    ''' gives False.
    ''' </summary>
    Public Function UserHasPasswordLogin(id As ULong) As Boolean
        Dim strRet As Boolean = False
        Dim sqlQuery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                sqlQuery = $"SELECT loginPassword FROM [User] WHERE userID = '{id}' AND visible = '1'"
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(sqlQuery, True).CreateDataReader()
        While dr.Read()
            strRet = Not String.IsNullOrEmpty(SafeReaders.GetValueAsString(dr, "loginPassword"))
        End While
        dr.Close()

        Return strRet
    End Function

    ''' <summary>
    ''' Resets the logged user, authorised units, represented user and represented org units, then
    ''' clears the cache; it always returns True.
    ''' </summary>
    Public Function Logout() As Boolean
        LoggedUser = New AbsenceUser
        _authOrgUnits = New OrganisationalUnitList()
        _representedUser = Nothing
        _representedOrgUnits.Clear()
        ClearCache()
        Return True
    End Function

    Public Sub ClearActionMessageList()
        ' A new list replaces the old one; callers that still hold the old list keep its contents.
        _lastActionInfo = New List(Of ActionMessageEX)
    End Sub

    Public Sub InsertActionInfo(action As ActionMessageEX)

        _lastActionInfo.Add(action)


    End Sub

    Public Function GetHasBeenInformed() As String
        Return My.Resources.MSG_HasBeenInformed
    End Function

    ''' <summary>
    ''' Returns the collected messages without duplicates. The first occurrence of each Message text
    ''' is kept and the order is preserved; for example, A, B, A gives A, B. The stored list is then
    ''' emptied, so each message is handed out only once.
    ''' </summary>
    Public Function GetLastActionInfo() As List(Of ActionMessageEX)
        Dim returnList As List(Of ActionMessageEX) = New List(Of ActionMessageEX)

        For Each action As ActionMessageEX In _lastActionInfo
            ' String.Compare is case-sensitive here, so texts that differ only in case are both
            ' kept.
            If returnList.Find(Function(p) String.Compare(p.Message, action.Message) = 0) Is Nothing Then
                returnList.Add(action)
            End If
        Next

        _lastActionInfo = New List(Of ActionMessageEX)
        Return returnList

    End Function


    ''' <summary>
    ''' statusName is used as the column name, with any "]" doubled so it stays inside the brackets.
    ''' The new status is written as its integer value. Failures are logged and return False.
    ''' </summary>
    Public Function SetDeputyStatus(entryId As ULong, statusName As String, newStatus As DeputyStatus) As Boolean
        'entryId = calendarEntryID
        Dim SQLQuery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                SQLQuery = $"UPDATE [CalendarEntry] SET [{statusName.Replace("]", "]]")}] = '{CInt(newStatus)}' WHERE calendarEntryID = '{entryId}'"
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(SQLQuery, True)
            Return True

        Catch ex As Exception
            AppLogManager.Error(ex)
            Return False
        End Try
    End Function

    Public Function IsDeputyApproved(entryId As ULong) As Boolean
        Dim sqlQuery As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException
            Case DbEngine.MSSQLServer
                ' A row is returned only when status1 is 2 and each of deputies 2 to 5 is either
                ' unset or has status 2.
                sqlQuery = $"SELECT 1 FROM CalendarEntry where calendarEntryID = {entryId} AND status1 = 2 AND ( deputy2Id IS NULL OR status2 = 2) AND ( deputy3Id IS NULL OR status3 = 2) AND ( deputy4Id IS NULL OR status4 = 2) AND ( deputy5Id IS NULL OR status5 = 2)"
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(sqlQuery, True).CreateDataReader()
        Try
            ' Any returned row means approved.
            While dr.Read()
                Return True
            End While

        Catch ex As Exception
            AppLogManager.Error(ex)
        End Try

        ' Reached when no row matched or reading failed, and in both cases the method returns
        ' False.
        dr.Close()
        Return False

    End Function

#End Region

End Class
