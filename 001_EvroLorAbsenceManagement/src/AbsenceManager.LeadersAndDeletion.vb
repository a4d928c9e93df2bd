' Checks whether a user holds a leader or assistant assignment in a unit, and picks approvers for
' a calendar entry by walking up the unit tree. It also deletes users, unit memberships, units,
' entry types, date lists, calendar entries, day lists, mail messages, aliases and custom
' attributes. The approver searches gather level-2 users of a unit (normal and priority-only) and
' sort them by ascending Priority. They keep those who pass the approval, presence and
' partial-approval tests, and climb to the parent unit only while the global parameter
' PERMISSION_INHERITANCE is "1". Most delete methods fill an MSSQL resource template, throw
' NotImplementedException for any other engine, run the statement on the shared _connection, and
' log and return False if execution throws. DeleteCalendarEntryDayList throws inside its Try, so
' there an unsupported engine yields False instead.
Option Strict On
Option Explicit On

Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL

Partial Public Class AbsenceManager


    ''' <summary>
    ''' Returns the information if the user is leader or assistent of the selected unit.
    ''' </summary>
    ''' <param name="OrgUnit"></param>
    ''' <param name="UserID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsUserLeaderOrAssistentOfUnit(OrgUnit As UserManagement.OrganisationalUnit, UserID As UInt64) As Boolean
        ' Starts False, and any exception while loading assignments is logged and swallowed, so a
        ' lookup failure reads as "not leader or assistant".
        Dim res As Boolean = False
        Try
            Dim UserList As List(Of Utils.UserLevelAssignment) = GetUserLevelAssignmentsForOrgUnit(OrgUnit, True)
            For Each AssignUser In UserList
                ' Level 2 (leader) and level 1 (assistant) both count.
                If UserID = AssignUser.AssignmentUser.ID AndAlso AssignUser.AssignmentUser.OrgUnitLevel = User.LVL_LEADER Then 'Leader
                    res = True
                    Exit For
                ElseIf UserID = AssignUser.AssignmentUser.ID AndAlso AssignUser.AssignmentUser.OrgUnitLevel = User.LVL_ASSISTANT Then 'Assistent
                    res = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            AppLogManager.Error(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the information if the logged user is leader or assistent of a selected user.
    ''' </summary>
    ''' <param name="UserID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsLoggedUserLeaderOrAssistentOfUser(UserID As UInt64) As Boolean
        Dim res As Boolean = False
        ' The result is True if the logged user leads or assists in any unit the given user
        ' belongs to. An empty unit list gives False.
        Dim OrgUnitList As UserManagement.OrganisationalUnitList = GetOrganisationalUnitListOfUser(UserID)

        ' The explicit loop variable type makes each element be cast to AbsenceOrganisationalUnit
        ' at run time.
        For Each OrgUnit As Utils.AbsenceOrganisationalUnit In OrgUnitList
            ' OrElse short-circuits, so after the first True no further unit lookups run, although
            ' the loop keeps iterating.
            res = res OrElse IsUserLeaderOrAssistentOfUnit(OrgUnit, LoggedUser.ID)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Returns the first beginning of an organisational unit the first approver.
    ''' </summary>
    ''' <param name="u"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete()>
    Public Function GetFirstAvailableLeaderForUser(u As User, Optional excludedUser As User = Nothing) As Utils.AbsenceUser
        Dim res As Utils.AbsenceUser
        Dim orgunit As OrganisationalUnit = u.OrgUnit
        While orgunit.ID >= 0
            Dim leaderList As List(Of Utils.AbsenceUser) = GetUserListByUnitAndLevel(orgunit, 2, UnitUserType.NORMAL)
            ' Priority-only level-2 users are merged with the normal level-2 users before sorting,
            ' so both kinds compete for the same ranking.
            leaderList.AddRange(GetUserListByUnitAndLevel(orgunit, 2, UnitUserType.ONLY_PRIORITY))

            'sort by priority
            leaderList.Sort(Function(x, y)
                                ' Ascending comparison puts the lowest Priority value first, which
                                ' is the one tried first.
                                Return x.Priority.CompareTo(y.Priority)
                            End Function)

            For Each selectedUser In leaderList
                'Returns the first available leader.
                If excludedUser Is Nothing OrElse selectedUser.ID <> excludedUser.ID Then
                    ' With REQUIRE_APPROVAL_BY_ABSENT set to "1" the absence test is skipped and
                    ' the first non-excluded leader wins. Otherwise a leader absent today is
                    ' passed over.
                    If GetGlobalParameter("REQUIRE_APPROVAL_BY_ABSENT", True) = "1" OrElse Not UserIsAbsent(GetUser(selectedUser.ID, False, False, True, False, False, 1), Today, False, True) Then
                        res = selectedUser
                        Return res
                    End If
                End If
            Next
            If GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then
                ' Moves to the parent unit and repeats the search there. The loop ends once the
                ' parent lookup gives a negative ID.
                orgunit = New OrganisationalUnit(GetParentOrganisationalUnitID(orgunit.ID), "")
            Else
                orgunit = New OrganisationalUnit(-1, "")
            End If
        End While
        ' Reached when no unit on the path had a usable leader.
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is never Nothing. It is the first matching deputy (unless excludeDeputy is True),
    ''' else the lowest-Priority available leader, else the configured default approver, else an
    ''' AbsenceUser with ID 0.
    ''' </summary>
    Public Function GetFirstAvailableLeaderForUserEntryMail(u As User, calEntry As CalendarEntry, excludeDeputy As Boolean, Optional withHasPartialCheck As Boolean = True) As Utils.AbsenceUser
        Dim orgunit As OrganisationalUnit = u.OrgUnit
        ' Collects candidates across every unit visited, so leaders of parent units are ranked
        ' together with those of the user's own unit.
        Dim availableLeaders As New List(Of Utils.AbsenceUser)
        Dim defaultApproverID As ULong

        While orgunit.ID >= 0
            Dim leaderList As List(Of Utils.AbsenceUser) = GetUserListByUnitAndLevel(orgunit, 2, UnitUserType.NORMAL)
            leaderList.AddRange(GetUserListByUnitAndLevel(orgunit, 2, UnitUserType.ONLY_PRIORITY))

            'sort by priority
            leaderList.Sort(Function(x, y)
                                Return x.Priority.CompareTo(y.Priority)
                            End Function)

            ' Only users flagged IsApprover are considered here.
            For Each absUser As Utils.AbsenceUser In leaderList.Where(Function(l) l.IsApprover)
                Dim selectedUser As Utils.AbsenceUser = absUser
                ' Skips the requesting user and anyone already collected. This covers a leader
                ' listed both as normal and priority-only, or in several units on the path.
                If selectedUser.ID <> u.ID AndAlso Not availableLeaders.Exists(Function(x) x.ID = selectedUser.ID) Then
                    'Returns the first available leader.
                    If GetGlobalParameter("REQUIRE_APPROVAL_BY_ABSENT", True) = "1" OrElse UserIsPresenceAndVerfuegbar(GetUser(selectedUser.ID, False, False, True, False, False, 1), Today) Then
                        ' Passing withHasPartialCheck as False keeps leaders who have already
                        ' given a partial approval for this entry.
                        If Not withHasPartialCheck OrElse Not calEntry.HasPartialApprovalBy(selectedUser) Then
                            availableLeaders.Add(selectedUser)
                        End If
                    End If
                End If
            Next
            If GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then
                orgunit = New OrganisationalUnit(GetParentOrganisationalUnitID(orgunit.ID), "")
            Else
                ' Without inheritance only the user's own unit is searched.
                Exit While
            End If
        End While

        If availableLeaders.Count > 0 Then
            ' Re-sorting across all visited units compares priorities globally. For example, an
            ' own-unit leader with Priority 5 and a parent-unit leader with Priority 2 put the
            ' parent leader first.
            availableLeaders.Sort(Function(x, y)
                                      Return x.Priority.CompareTo(y.Priority)
                                  End Function)
            'get available deputies
            Dim deputyList As List(Of Utils.AbsenceUser) = GetUserListByUnitAndLevel(u.OrgUnit, 0, UnitUserType.NEGATIVE_ASSIGNMENT)
            deputyList.Sort(Function(x, y)
                                Return x.Priority.CompareTo(y.Priority)
                            End Function)
            For Each selectedDeputy As Utils.AbsenceUser In deputyList
                ' A deputy is returned only if they are also among the available leaders, taking
                ' the lowest-Priority such deputy. When excludeDeputy is True this never returns,
                ' and the top leader is used.
                If Not excludeDeputy AndAlso availableLeaders.Exists(Function(l) l.ID = selectedDeputy.ID) Then
                    Return selectedDeputy
                End If
            Next
            Return availableLeaders(0)
        End If

        'Searching for the default approver that is present.
        defaultApproverID = If(ULong.TryParse(GetGlobalParameter("WENN_KEIN_GENEHMIGER_ANWESEND", True), defaultApproverID), defaultApproverID, 0UL)
        If defaultApproverID > 0 Then
            Dim defaultApprover As Utils.AbsenceUser = GetUser(defaultApproverID, False, False, True, False, False, 1)

            ' The configured approver is used only if the lookup returns a user with a positive
            ' ID. The presence check used for leaders is not applied here.
            If defaultApprover IsNot Nothing AndAlso defaultApprover.ID > 0 Then
                Return defaultApprover
            End If
        End If

        ' No leader and has no default Approver is present.
        Return New Utils.AbsenceUser(0UL, "", "")
    End Function

    ''' <summary>
    ''' Returns the first available Leaders.
    ''' </summary>
    ''' <param name="u"></param>
    ''' <param name="calEntry"></param>
    ''' <param name="excludeDeputy"></param>
    ''' <returns></returns>
    Public Function GetAllAvailableLeadersForUserEntryMail(u As User, calEntry As CalendarEntry, excludeDeputy As Boolean) As List(Of Utils.AbsenceUser)
        Dim res As List(Of Utils.AbsenceUser) = New List(Of Utils.AbsenceUser)
        Dim orgunit As OrganisationalUnit = u.OrgUnit

        While orgunit.ID >= 0
            ' The normal leaders come from GetLeadersForUser for the entry's user, which does not
            ' depend on orgunit. Every pass therefore adds the same list again, and the Exists
            ' check below drops the repeats.
            Dim leaderList As List(Of Utils.AbsenceUser) = GetLeadersForUser(calEntry.User)
            leaderList.AddRange(GetUserListByUnitAndLevel(orgunit, 2, UnitUserType.ONLY_PRIORITY))

            'sort by priority
            leaderList.Sort(Function(x, y)
                                Return x.Priority.CompareTo(y.Priority)
                            End Function)

            For Each leader As Utils.AbsenceUser In leaderList
                Dim selectedUserID As ULong = leader.ID
                'Returns the first available leader.
                If selectedUserID <> u.ID AndAlso Not res.Exists(Function(c) c.ID = selectedUserID) Then
                    If GetGlobalParameter("REQUIRE_APPROVAL_BY_ABSENT", True) = "1" OrElse UserIsPresenceAndVerfuegbar(GetUser(leader.ID, False, False, True, False, False, 1), Today) Then
                        ' Leaders who already partially approved this entry are always left out.
                        If Not calEntry.HasPartialApprovalBy(leader) Then
                            res.Add(leader)
                        End If
                    End If
                End If
            Next
            If GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then
                orgunit = New OrganisationalUnit(GetParentOrganisationalUnitID(orgunit.ID), "")
            Else
                Exit While
            End If
        End While

        If excludeDeputy Then
            ' Removes the entry's own user, which is compared by calEntry.User, not by the u
            ' parameter.
            res.RemoveAll(Function(l) l.ID = calEntry.User.ID)
        End If

        ' The default approver is added only when no leader qualified, so the result can still be
        ' empty.
        If res.Count = 0 Then
            Dim defaultApproverID As ULong
            defaultApproverID = If(ULong.TryParse(GetGlobalParameter("WENN_KEIN_GENEHMIGER_ANWESEND", True), defaultApproverID), defaultApproverID, 0UL)
            If defaultApproverID > 0 Then
                Dim defaultApprover As Utils.AbsenceUser = GetUser(defaultApproverID, False, False, True, False, False, 1)

                If defaultApprover IsNot Nothing AndAlso defaultApprover.ID > 0 Then
                    res.Add(defaultApprover)
                End If
            End If
        End If

        ' The final list is ordered by ascending Priority, so index 0 is the preferred approver.
        res.Sort(Function(x, y)
                     Return x.Priority.CompareTo(y.Priority)
                 End Function)
        Return res
    End Function

    Public Function DeleteUser(userId As ULong) As Boolean

        Dim sql As String = String.Empty

        ' The engine is checked before anything runs, so an unsupported engine throws rather than
        ' returning False.
        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The user ID is the only value formatted into the delete template.
                sql = String.Format(My.Resources.MSSQL_DeleteUser, userId)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql, True)

            'Successfully completed
            Return True
        Catch ex As Exception
            ' Failures are logged and reported as False, never rethrown.
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_UserAttributeSave, userId))
        End Try
        Return False
    End Function


    Public Function DeleteUser(usr As User) As Boolean
        ' Delegates by ID. A Nothing user raises NullReferenceException here.
        Return DeleteUser(usr.ID)
    End Function

    Public Function DeleteUserFromOrganisationalUnit(usr As UserManagement.User, orgUnit As OrganisationalUnit) As Boolean
        Dim sql As String = String.Empty
        ' The unit user type maps to the string the statement expects: ALIAS stays "ALIAS",
        ' ONLY_PRIORITY becomes "CONTROL", and anything else is "NORMAL".
        Dim unitUserType As String = "NORMAL"

        ' This check runs before the engine switch, so a negative unit ID returns True on any
        ' engine.
        If orgUnit.ID < 0 Then
            'Admin may be in any unit but it is not physically in db, so nothing to do
            Return True
        End If

        If usr.UserType = UserManagement.UnitUserType.ALIAS Then
            unitUserType = "ALIAS"
        ElseIf usr.UserType = UserManagement.UnitUserType.ONLY_PRIORITY Then
            unitUserType = "CONTROL"
        End If

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The placeholders take the user ID, unit ID, the user's level and the mapped type
                ' string, so the delete targets that one membership.
                sql = String.Format(My.Resources.MSSQL_DeleteUserFromOrganisationalUnit, usr.ID, orgUnit.ID, usr.OrgUnitLevel, unitUserType)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try

            _connection.ThreadSafeQueryCommand(sql, True)

            ' A leader also loses their ONLY_PRIORITY row in this unit. If this second statement
            ' throws, the first delete stays done and False is returned.
            If usr.OrgUnitLevel = User.LVL_LEADER Then
                sql = String.Format("DELETE FROM OrganisationalUnit_has_User WHERE organisationalUnitID = '{0}' AND userID = '{1}' AND unitUserTypeID = 'ONLY_PRIORITY'", orgUnit.ID, usr.ID)
                _connection.ChangeCommand(sql)
            End If

            'Successfully completed
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex, $"Error on deleting user ID:{usr.ID} from unit ID:{orgUnit.ID}; UserType:{unitUserType}; OrgUnitLevel:{usr.OrgUnitLevel}")
        End Try
        Return False
    End Function

#Region "Delete Organisational Unit"

    Public Function DeleteOrganisationalUnit(orgUnit As OrganisationalUnit) As Boolean

        ' A unit that still has child units or NORMAL users is refused with an exception that is
        ' not caught here. This check comes before the engine check and the ID test.
        If orgUnit.OrganisationalUnits.Count > 0 OrElse GetUserListLight(orgUnit, 1, False, "NORMAL").Count > 0 Then
            Throw New ArgumentException("Deleted organisational unit must Not be empty")
        End If

        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_DeleteOrganisationalUnit, orgUnit.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' IDs below 1 return False without a query, but only after the SQL has been built.
        If orgUnit.ID < 1 Then Return False

        Try
            _connection.ThreadSafeQueryCommand(sql, True)

            'Successfully completed
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_DeletingOrganisationalUnit, orgUnit.Name))
        End Try
        Return False
    End Function

#End Region


#Region "Delete Calendar Entry Type"

    Public Function DeleteCalendarEntryType(calType As Utils.CalendarEntryType) As Boolean
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_DeleteCalendarEntryType, calType.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' IDs below 1 return False without touching the database.
        If calType.ID < 1 Then Return False

        Try
            _connection.ThreadSafeQueryCommand(sql, True)

            'Successfully completed
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_DeletingCalendarEntryType, calType.AbsName))
        End Try
        Return False
    End Function

#End Region

#Region "Delete DateList"

    Public Function DeleteDateList(dl As Utils.Datelist) As Boolean
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_DeleteDateList, dl.DateListID)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' IDs below 1 return False without a query.
        If dl.DateListID < 1 Then Return False

        Try
            _connection.ThreadSafeQueryCommand(sql, True)
            ' The holiday-changed flag and the cache eviction happen only after the delete
            ' succeeds. If the delete throws, the cache keeps the list.
            _holidaysChanged = True
            EvroLor.Utils.Data.BL.DateListManager.DeleteDatelistFromCache(dl.DateListID)

            'Successfully completed
            Return True
        Catch ex As Exception
            ' The logged message depends on the list type, with a generic message for other types.
            Select Case dl.DateListType
                Case DateListType.PROJECT_LIST
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_DeletingProject, dl.DateListName))
                Case DateListType.HOLIDAY_LIST
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_DeletingHolidayList, dl.DateListName))
                Case DateListType.VACATION_LIST
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_DeletingVacationList, dl.DateListName))
                Case Else
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_DeletingDateList, dl.DateListName))
            End Select
            ' The exception is logged a second time without the list name.
            AppLogManager.Error(ex)
        End Try
        Return False
    End Function

#End Region

#Region "Delete Calendar Entry"
    Public Function DeleteCalendarEntry(calEntry As Utils.CalendarEntry) As Boolean
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The logged-in user's ID goes into the delete statement.
                sql = String.Format(My.Resources.MSSQL_DeleteCalendarEntry, calEntry.ID, LoggedUser.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' IDs below 1 return False without a query.
        If calEntry.ID < 1 Then Return False

        Try
            _connection.ThreadSafeQueryCommand(sql, True)
            ' The sync status and change guid are updated only after the delete. If either throws,
            ' the row is already gone but False is returned.
            SetCalendarEntrySyncStatus(calEntry, False, True)
            SetChangeGuid(calEntry, True)
            'Successfully completed
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_DeletingCalendarEntry))
        End Try
        Return False
    End Function
#End Region

#Region "Delete CalendarEntryDayList"

    Private Function DeleteCalendarEntryDayList(calendarEntryID As ULong) As Boolean
        Dim sql As String = String.Empty

        Try
            Dim checkSql As String
            Dim result As DataTable
            Select Case _connection.Engine
                Case DbEngine.MYSQL
                    Throw New NotImplementedException()
                Case DbEngine.MSSQL
                    ' Counts Calculation rows for the entry before deleting its days.
                    checkSql = String.Format("SELECT COUNT(1) FROM Calculation WHERE calendarEntryID = {0}", calendarEntryID)
                    result = _connection.ThreadSafeQueryCommand(checkSql, True)

                    ' With no matching Calculation row, nothing is deleted. A note goes to the
                    ' console and False is returned.
                    If result.Rows.Count = 0 OrElse CInt(result.Rows(0)(0)) = 0 Then
                        Console.WriteLine($"calendarEntryID {calendarEntryID} does not exist in Calculation table.")
                        Return False
                    End If

                    ' Appends to the empty string, so sql holds just this one statement.
                    sql &= String.Format(My.Resources.MSSQL_DeleteCalendarEntryDays, calendarEntryID)
                Case Else
                    Throw New NotImplementedException()
            End Select

            If Not String.IsNullOrEmpty(sql) Then
                result = _connection.ThreadSafeQueryCommand(sql, True)
            End If
        Catch ex As Exception
            ' This also catches the NotImplementedException thrown for unsupported engines inside
            ' this Try.
            AppLogManager.Error(ex)
            Return False
        End Try

        ' Successfully completed
        Return True
    End Function

#End Region

#Region "Delete MailMessage"
    Public Function DeleteUserMailMessage(msg As UserMessage, Optional delAs As Integer = 0) As Boolean
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The delAs value, 0 by default, is formatted into the statement unchanged
                ' alongside the message ID.
                sql = String.Format(My.Resources.MSSQL_DeleteUserMailMessage, msg.ID, delAs)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql, True)

            'Successfully completed
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex, My.Resources.ERR_DeletingMailMessage)
        End Try
        Return False
    End Function


#End Region

#Region "Aliases"
    Public Function DeleteUserAlias(userId As ULong, orgUnit As OrganisationalUnit) As Boolean

        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The alias row is identified by user ID and unit ID together.
                sql = String.Format(My.Resources.MSSQL_DeleteUserAlias, userId, orgUnit.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql, True)

            'Successfully completed
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex)
        End Try
        Return False
    End Function

    Public Function DeleteUserAlias(usr As User, orgUnit As OrganisationalUnit) As Boolean
        ' Delegates by the user's ID.
        Return DeleteUserAlias(usr.ID, orgUnit)
    End Function
#End Region

#Region "Custom Attributes"
    ''' <summary>Löscht das angegebene AttributObjekt aus der DB.</summary>
    Public Function DeleteCustomAttribute(att As UserManagement.UserAttribute) As Boolean
        Dim sql As String = String.Empty
        Dim reader As DataTableReader = Nothing

        Select Case _connection.Engine
            Case DbEngine.MYSQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_DeleteCustomAttribute, att.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try

            ' The returned table is opened as a reader only to be closed right away. Its rows are
            ' not read.
            reader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
            reader.Close()

        Catch ex As Exception

            ' Closes the reader if it was created before the failure.
            If reader IsNot Nothing Then reader.Close()
            AppLogManager.Error(ex)
            Return False

        End Try

        Return True
    End Function

#End Region

End Class ' AbsenceManager
