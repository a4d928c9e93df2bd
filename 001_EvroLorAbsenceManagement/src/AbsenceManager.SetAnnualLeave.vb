' Writes a user's vacation figures, holiday list, notes, notification rules and a few
' organisation-wide values to the database, and walks the organisational unit tree to collect
' leaders and responsible users. Each writer builds an SQL text for `_connection.Engine`, either
' from a resource template or inline, and only the MSSQL branch builds one. It runs that text
' through `ThreadSafeQueryCommand`, and on an exception it logs through `AppLogManager` and
' returns False. Some writers then also notify `SyncManager`, write a change log, set
' `_holidaysChanged` or update manual-edit flags. The lookup functions start at one unit and climb
' to its parents while the global `PERMISSION_INHERITANCE` parameter is "1", keeping each user ID
' only once.
Imports EvroLor.UserManagement
Imports EvroLor.DataManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils.Data.BL.CalendarEvents
Imports EvroLor.Utils.ChangeLog
Imports System.Globalization

Partial Public Class AbsenceManager

    ''' <summary>
    ''' Assigns a date list to a user in two steps: the MSSQL resource command stores the link, then
    ''' `DateListManager.SetUserHolidayList` receives the same pair. `_holidaysChanged` is set only
    ''' when both steps succeed, so any failure returns False and leaves the flag untouched.
    ''' </summary>
    Public Function SetUserHolidayList(ByVal userId As UInt64, ByVal dl As EvroLor.Utils.Datelist) As Boolean
        Dim cmd As String = String.Empty
        Dim rdr As DataTableReader = Nothing

        ' Oracle and unknown engines throw before the Try block, so that exception reaches the
        ' caller instead of becoming a False result. The same holds for every method below that
        ' uses this switch.
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format(My.Resources.MSSQL_SetUserHolidayList, userId, dl.DateListID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try

            ' The command's result set is not read. The reader is created and closed at once, so
            ' only the command's side effect matters.
            rdr = _connection.ThreadSafeQueryCommand(cmd, True).CreateDataReader()
            rdr.Close()
            EvroLor.Utils.Data.BL.DateListManager.SetUserHolidayList(userId, dl)

        Catch ex As Exception
            ' The reader is Nothing if the query itself threw, so it is only closed when it
            ' exists.
            If (rdr IsNot Nothing) Then
                rdr.Close()
            End If
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try

        _holidaysChanged = True
        Return True
    End Function

    ''' <summary>
    ''' Convenience overload that forwards the user's ID.
    ''' </summary>
    Public Function SetUserHolidayList(ByVal usr As EvroLor.UserManagement.User, ByVal dl As Datelist) As Boolean
        Return SetUserHolidayList(usr.ID, dl)
    End Function


    <Obsolete("unused")>
    Public Function SetUserUserActionLog(ByVal usrID As ULong, ByVal logActionID As String, ByVal parameters As String, ByVal forUserID As ULong) As ULong
        Dim command As String = String.Empty
        Dim rdr As DataTableReader = Nothing
        Dim tempret As ULong = 0UL
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                command = String.Format(My.Resources.MSSQL_SetUserActionLog, usrID, If(logActionID, String.Empty).Replace("'", "''"), If(parameters, String.Empty).Replace("'", "''"), forUserID)
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            rdr = _connection.ThreadSafeQueryCommand(command, True).CreateDataReader()
            While (rdr.Read())
                tempret = SafeReaders.GetValueAsUlongOrError(rdr, "logID")
            End While
            rdr.Close()
        Catch ex As Exception

            If (rdr IsNot Nothing) Then
                rdr.Close()
            End If
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return 0UL
        End Try
        Return tempret
    End Function

    ''' <summary>
    ''' Stores a user's annual leave for one year and then queues an ABSENCE sync entry for that
    ''' user, credited to `LoggedUser`. The sync entry is only written when the update did not
    ''' throw.
    ''' </summary>
    Public Function SetAnnualLeave(ByVal userId As ULong, ByVal year As Integer, ByVal leave As Decimal, Optional manuallySet As Boolean = False) As Boolean
        Dim cmd As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' `Decimal.ToString()` follows the current culture, so a comma separator is
                ' swapped for a dot. For example, 12,5 days becomes "12.5" in the SQL text.
                cmd = String.Format(My.Resources.MSSQL_SetAnnualLeave, userId, year, leave.ToString().Replace(",", "."))
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(cmd, True)

            SyncManager.UpdateSyncObject(New SyncObject() With {
                                         .SyncTyp = SyncTypEnum.ABSENCE,
                                         .UserId = userId
                                         }, LoggedUser.ID)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Convenience overload that forwards the user's ID and all other arguments.
    ''' </summary>
    Public Function SetAnnualLeave(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal leave As Decimal, Optional manuallySet As Boolean = False) As Boolean
        Return SetAnnualLeave(usr.ID, year, leave, manuallySet)
    End Function

    ''' <summary>
    ''' Sets the date after which a year's leave expires. Year 0 stands for the global default,
    ''' which is kept under year 1900.
    ''' </summary>
    Public Function SetAnnualLeaveExpiration(ByVal userId As ULong, ByVal year As Integer, ByVal vacationExpiryDate As Date?) As Boolean
        ' For year 0 the caller's date is ignored. The year becomes 1900 and the date is replaced
        ' by the global expiration value for 1900.
        If (year = 0) Then
            year = 1900
            vacationExpiryDate = Get_Global_ANNUAL_LEAVE_EXPIRATION(year)

            ' Any global value that falls on 1 January 1900 is moved one minute later, so
            ' 1900-01-01 00:00 is stored as 1900-01-01 00:01.
            If (vacationExpiryDate.HasValue AndAlso vacationExpiryDate.Value.Year = 1900 AndAlso
                vacationExpiryDate.Value.Month = 1 AndAlso
                vacationExpiryDate.Value.Day = 1) Then

                vacationExpiryDate = vacationExpiryDate.Value.AddMinutes(1)
            End If
        End If

        Dim success = EvroLor.Utils.Data.BL.StoredProceduresManager.SetVacationExpiryDate(userId, year, vacationExpiryDate)
        Dim result As Boolean

        ' A Nothing result from `SetVacationExpiryDate` gets the fallback handling below. A True
        ' or False result is returned as it is.
        If (success.HasValue) Then
            result = success.Value
        Else

            ' For the 1900 default, a vacation year running to the end of 1900 is created first
            ' and the store is tried once more. If the retry also gives Nothing, `result` stays at
            ' its Boolean default of False.
            If (year = 1900) Then

                Dim usr = GetUser(userId, False, False, True, False, False, 1)
                CreateVacationYear(usr, 1900, AbsenceManagementUtil.EndOfYear(1900))

                success = EvroLor.Utils.Data.BL.StoredProceduresManager.SetVacationExpiryDate(userId, 1900, vacationExpiryDate)
                If (success.HasValue) Then
                    result = success.Value
                End If
            Else
                ' For any other year, the date goes into the user setting
                ' `SUITE_FUTURE_VACATION_EXPIRY_DATE` in sortable "s" format, for example
                ' "2030-03-31T00:00:00". A missing date is written as 2200-01-01, and the method
                ' reports success.
                Dim value As String
                If (vacationExpiryDate.HasValue) Then
                    value = vacationExpiryDate.Value.ToString("s")
                Else
                    value = New Date(2200, 1, 1).ToString("s")
                End If

                SetUserSettings(userId, "SUITE_FUTURE_VACATION_EXPIRY_DATE", value)

                result = True
            End If

        End If

        ' Unlike `SetAnnualLeave`, the sync entry is queued on every path, including when `result`
        ' is False.
        SyncManager.UpdateSyncObject(New SyncObject() With {
                                     .SyncTyp = SyncTypEnum.ABSENCE,
                                     .UserId = userId
                                     }, LoggedUser.ID)
        Return result
    End Function

    ''' <summary>
    ''' Convenience overload that forwards the user's ID.
    ''' </summary>
    Public Function SetAnnualLeaveExpiration(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal vacationExpiryDate As Date?) As Boolean
        Return SetAnnualLeaveExpiration(usr.ID, year, vacationExpiryDate)
    End Function

    ''' <summary>
    ''' Overload that passes 0 as the vacation limit.
    ''' </summary>
    Public Function SetRemainingLeaveOfPrevYear(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal leave As Decimal, Optional manuallySet As Boolean = False) As Boolean
        Return SetRemainingLeaveOfPrevYear(usr, year, leave, 0D, manuallySet)
    End Function

    ''' <summary>
    ''' Stores the leave carried over from the previous year, together with a vacation limit.
    ''' </summary>
    Public Function SetRemainingLeaveOfPrevYear(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal leave As Decimal, ByVal vacationLimit As Decimal, Optional manuallySet As Boolean = False) As Boolean
        Dim cmd As String = String.Empty

        ' A call without `manuallySet` does not overwrite data that `IsManualVacationData` reports
        ' for this user and year. It returns True without writing anything.
        If (Not manuallySet AndAlso IsManualVacationData(usr, year)) Then
            Return True
        End If

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The leave uses the comma-to-dot swap, while the limit uses `InvariantCulture`.
                ' Both produce a dot separator, so 3,5 and 10 become "3.5" and "10".
                cmd = String.Format(My.Resources.MSSQL_SetPrevLeave, usr.ID, year, leave.ToString().Replace(",", "."), vacationLimit.ToString(CultureInfo.InvariantCulture))
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try

        ' The manual marker is updated only after the write succeeded. It receives `manuallySet`
        ' as passed, which can be False.
        MarkAsManuallySet(usr, year, manuallySet)

        Return True
    End Function


    ''' <summary>
    ''' Sets the value in a way so you can know if it was modified or not for that specified year. (Used when leaveOfPrevYear is changed).
    ''' </summary>
    Public Sub SetCarriedLeaveFromPrevYear(ByVal userID As UInt64, ByVal year As Integer, ByVal value As Decimal, ByVal flagAsModified As Boolean)
        Dim cmd As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = $"UPDATE [VacationLimit] SET [leaveOfPrevYear] = '{value.ToString(CultureInfo.InvariantCulture)}', [carriedLeaveIsModified] = '{If(flagAsModified, 1, 0)}', [setByUserID] = '{If(flagAsModified, LoggedUser.ID, 0)}' WHERE [userID] = '{userID}' AND [vacationYear] = '{year}'"
            Case Else
                Throw New NotImplementedException
        End Select

        ' This is a Sub, so a failed update is only logged and the caller never learns about it.
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, "Year stats error", LogAppModul.AbsenceManager)
        End Try
    End Sub


    ''' <summary>
    ''' Same flag and user columns as `SetCarriedLeaveFromPrevYear`, but the carried amount itself
    ''' is left unchanged. Errors are likewise only logged.
    ''' </summary>
    Public Sub SetCarriedLeaveFromPrevYearAsModified(ByVal userID As UInt64, ByVal year As Integer, ByVal flagAsModified As Boolean)
        Dim cmd As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = $"UPDATE [VacationLimit] SET [carriedLeaveIsModified] = '{If(flagAsModified, 1, 0)}', [setByUserID] = '{If(flagAsModified, LoggedUser.ID, 0)}' WHERE [userID] = '{userID}' AND [vacationYear] = '{year}'"
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
        End Try
    End Sub


    ''' <summary>
    ''' Stores the previous year's overtime leave. The value uses the same comma-to-dot formatting
    ''' as the other leave amounts.
    ''' </summary>
    Public Function SetRemainingOverTimeLeaveOfPrevYear(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal leave As Decimal) As Boolean
        Dim cmd As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format(My.Resources.MSSQL_SetPrevOverTimeLeave, usr.ID, year, leave.ToString().Replace(",", "."))
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes the paid leave for the period after expiry using invariant decimal formatting. It has
    ''' no sync or change log step.
    ''' </summary>
    Public Function SetAnnualPaidLeaveAfterExpiry(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal paidLeave As Decimal) As Boolean
        Dim cmd As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format(My.Resources.MSSQL_SetAnnualPaidLeave, usr.ID, year, paidLeave.ToString(CultureInfo.InvariantCulture))
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Counterpart of `SetAnnualPaidLeaveAfterExpiry` that uses the before-expiry template.
    ''' </summary>
    Public Function SetAnnualPaidLeaveBeforeExpiry(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal paidLeave As Decimal) As Boolean
        Dim cmd As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format(My.Resources.MSSQL_SetAnnualPaidLeaveBeforeExp, usr.ID, year, paidLeave.ToString(CultureInfo.InvariantCulture))
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Stores special leave and then writes a Vacation change log entry. The entry records the
    ''' amount, `LoggedUser.ID`, the machine name, and the info text "vacationYear:" followed by the
    ''' year.
    ''' </summary>
    Public Function SetAnnualSpecialLeave(ByVal userId As ULong, ByVal year As Integer, ByVal specialLeave As Decimal, ByVal comment As String) As Boolean
        Dim cmd As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The comment text is doubled at each single quote so it stays one SQL string
                ' literal. A null comment becomes an empty string.
                cmd = String.Format(My.Resources.MSSQL_SetAnnualSpecialLeave, userId, year, specialLeave.ToString.Replace(",", "."), If(comment, String.Empty).Replace("'", "''"))
            Case Else
                Throw New NotImplementedException()
        End Select
        ' Both steps share one Try block. An exception while saving the change log also returns
        ' False, even though the update has already run.
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
            Dim changeInfo As String = String.Format("vacationYear:{0}", year)
            Dim cl As Utils.ChangeLog.ChangeLog = New Utils.ChangeLog.ChangeLog(ChangeLogTyp.Vacation, ChangeLogProperty.SPECIALLEAVE, specialLeave, LoggedUser.ID, Environment.MachineName, changeInfo, ChangeLogSubTyp.User, userId, ChangeLogApp.AbsenceManager, "")
            ChangeLogManager.SaveChangeLog(cl)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Convenience overload that forwards the user's ID.
    ''' </summary>
    Public Function SetAnnualSpecialLeave(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal specialLeave As Decimal, ByVal comment As String) As Boolean
        Return SetAnnualSpecialLeave(usr.ID, year, specialLeave, comment)
    End Function

    Public Function SetVacationNote(ByVal usr As EvroLor.UserManagement.User, ByVal year As Integer, ByVal note As String) As Boolean
        Dim cmd As String = String.Empty

        Dim nt As String = String.Empty
        ' A null note becomes an empty string, and single quotes are doubled for the SQL literal.
        ' The template receives the note first, then the user ID and the year.
        If (Not IsNothing(note)) Then
            nt = note.Replace("'", "''")
        End If

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format(My.Resources.MSSQL_SetVacationNote, nt, usr.ID, year)
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes the organisation name. Null becomes empty and quotes are doubled, as in the other
    ''' text values.
    ''' </summary>
    Public Function SetOrganisationName(ByVal name As String) As Boolean
        Dim command As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                command = String.Format(My.Resources.MSSQL_SetOrganisationName, If(name, String.Empty).Replace("'", "''"))
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(command, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    Public Function SetOrgUnitExStoreID(ByVal org As OrganisationalUnit, ByVal EXSID As String) As Boolean
        Dim command As String = String.Empty

        Select Case Me._connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The placeholders are numbered out of order: `{1}` is the store ID value and
                ' `{0}` is the unit ID in the WHERE clause.
                command = String.Format("UPDATE OrganisationalUnit SET exchangeStoreID = '{1}' WHERE organisationalUnitID = '{0}'", org.ID, If(EXSID, String.Empty).Replace("'", "''"))
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(command, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the `exchangeStoreID` of the unit, or an empty string when no row matches or the
    ''' query fails.
    ''' </summary>
    Public Function GetOrgUnitExStoreID(ByVal org As OrganisationalUnit) As String
        Dim command As String = String.Empty
        Select Case Me._connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                command = String.Format("SELECT * FROM OrganisationalUnit WHERE organisationalUnitID = '{0}'", org.ID)
            Case Else
                Throw New NotImplementedException()
        End Select
        Dim ret As String = String.Empty
        Try

            Dim rdr As DataTableReader = Me._connection.ThreadSafeQueryCommand(command, True).CreateDataReader()
            ' If several rows match, the last one read wins. An error while reading one row is
            ' logged and the loop goes on to the next row.
            While (rdr.Read())
                Try
                    ret = SafeReaders.GetValueAsString(rdr, "exchangeStoreID")
                Catch ex As Exception
                    AppLogManager.Error(ex, LogAppModul.AbsenceManager)
                End Try
            End While
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' The database receives only the output of `Cryptor.Encrypt` for `pwd`, inserted into the
    ''' resource template.
    ''' </summary>
    Public Function SetAdminPassword(ByVal pwd As String) As Boolean
        Dim cmd As String = String.Empty

        Dim uc As New Cryptor

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format(My.Resources.MSSQL_SetAdminPassword, uc.Encrypt(pwd))
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Stores a notification rule for a user, unit and calendar entry type. The change text is
    ''' quote-doubled.
    ''' </summary>
    Public Function SetExtendedNotification(ByVal usr As EvroLor.UserManagement.User, ByVal orgUnit As EvroLor.UserManagement.OrganisationalUnit, ByVal calType As Utils.CalendarEntryType, _
                                            ByVal change As String, ByVal sendMail As Boolean) As Boolean
        Dim cmd As String = String.Empty

        ' The Boolean is converted to 1 or 0 before being inserted into the SQL text.
        Dim sendMailInt As Integer = 0
        If (sendMail) Then
            sendMailInt = 1
        End If

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format(My.Resources.MSSQL_SetExtendedNotification, usr.ID, orgUnit.ID, calType.ID, If(change, String.Empty).Replace("'", "''"), sendMailInt)
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManager)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Gets all leader of a specific user
    ''' </summary>
    Public Function GetLeadersForUser(ByVal u As User) As List(Of EvroLor.Utils.AbsenceUser)
        ' Gathers level 2 users of the unit, both main and sub assignments, then climbs to parent
        ' units while inheritance is on.
        Dim al As List(Of EvroLor.Utils.AbsenceUser) = New List(Of EvroLor.Utils.AbsenceUser)

        Dim attAdmins As List(Of EvroLor.Utils.AbsenceUser)
        Dim a As EvroLor.Utils.AbsenceUser

        Dim currOrgUnit As OrganisationalUnit = u.OrgUnit
        ' The loop ends only when the unit ID is negative. With inheritance off, the unit is
        ' replaced by ID -1 after the first pass. With inheritance on, it ends when the parent
        ' lookup returns a negative ID.
        While (currOrgUnit.ID >= 0)
            attAdmins = GetUserListByUnitAndLevel(currOrgUnit, 2, UnitUserType.MainUnit)
            attAdmins.AddRange(GetUserListByUnitAndLevel(currOrgUnit, 2, UnitUserType.SubUnit))

            'Sort by priority
            attAdmins.Sort(Function(x As User, y As User) x.Priority.CompareTo(y.Priority))

            For Each a In attAdmins
                ' Deduplication is by user ID, so a user found in several units is kept once, in
                ' the entry met first.
                If Not al.Exists(Function(au As User) au.ID = a.ID) Then
                    al.Add(a)
                End If
            Next
            ' The whole collected list is re-sorted by `Priority` after each unit. The final order
            ' therefore follows priority across all units, not closeness to the user's own unit.
            ' `List.Sort` is not stable, so users with equal priority can come in any order.
            al.Sort(Function(x As User, y As User) x.Priority.CompareTo(y.Priority))

            ' The inheritance parameter is read again on every pass, not once before the loop.
            If GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then
                currOrgUnit = New OrganisationalUnit(GetParentOrganisationalUnitID(currOrgUnit.ID), "")
            Else
                currOrgUnit = New OrganisationalUnit(-1, "")
            End If

        End While
        Return al
    End Function


    ''' <summary>
    ''' Returns the responsible users for the given user. It takes the permission inheritance into account.
    ''' </summary>
    ''' <param name="u">The user of which you need the responsible users.</param>
    ''' <returns>A list of responsible users for the given user.</returns>
    Public Function GetResponsibleUsersForUser(u As User) As List(Of AbsenceUser)
        ' Works like `GetLeadersForUser` but with level 1 users, and it reads the inheritance flag
        ' once.
        Dim responsibleUsers = New List(Of AbsenceUser)

        Dim currentOrgUnit As OrganisationalUnit = u.OrgUnit

        Dim inherit = GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1"

        Do While (currentOrgUnit.ID >= 0)
            Dim responsibleAdmins = New List(Of AbsenceUser)
            responsibleAdmins.AddRange(GetUserListByUnitAndLevel(currentOrgUnit, 1, UnitUserType.MainUnit))
            responsibleAdmins.AddRange(GetUserListByUnitAndLevel(currentOrgUnit, 1, UnitUserType.SubUnit))

            ' Only each unit's own group is sorted, with `LvlAndPriorityComparer`. Because the
            ' combined list is never re-sorted, users from the starting unit come before users
            ' from its parents.
            responsibleAdmins.Sort(New LvlAndPriorityComparer())

            For Each respUser In responsibleAdmins
                If Not (responsibleUsers.Exists(Function(res) res.ID = respUser.ID)) Then
                    responsibleUsers.Add(respUser)
                End If
            Next

            ' Without inheritance only the user's own unit is searched.
            If Not inherit Then
                Exit Do
            End If

            currentOrgUnit = New OrganisationalUnit(GetParentOrganisationalUnitID(currentOrgUnit.ID), "")
        Loop
        Return responsibleUsers
    End Function

    ''' <summary>
    ''' Works like `GetResponsibleUsersForUser` but starts from a given unit. For each user it
    ''' records the unit where that user was first found, so the nearest unit wins for a user who
    ''' appears in several.
    ''' </summary>
    Public Function GetUserLevelAssignmentsForOrgUnit(ou As OrganisationalUnit, withUnitNames As Boolean) As List(Of UserLevelAssignment)
        Dim usrLevelAssignments As New List(Of UserLevelAssignment)

        Dim currentOu = ou

        Dim inherit = GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1"

        While (currentOu.ID >= 0)
            Dim respUsrs As New List(Of AbsenceUser)
            respUsrs.AddRange(GetUserListByUnitAndLevel(currentOu, 1, UnitUserType.MainUnit))
            respUsrs.AddRange(GetUserListByUnitAndLevel(currentOu, 1, UnitUserType.SubUnit))

            respUsrs.Sort(New LvlAndPriorityComparer())

            For Each respUser In respUsrs
                If Not (usrLevelAssignments.Exists(Function(u) u.User.ID = respUser.ID)) Then
                    usrLevelAssignments.Add(New UserLevelAssignment(respUser, currentOu))
                End If
            Next

            If Not inherit Then
                Exit While
            End If

            ' `withUnitNames` decides how the parent is loaded. It uses
            ' `GetParentOrganisationalUnitLight` when True; otherwise it builds a unit from the
            ' parent ID with an empty name, so the recorded assignment units have empty names.
            If (withUnitNames) Then
                currentOu = GetParentOrganisationalUnitLight(currentOu.ID)
            Else
                currentOu = New OrganisationalUnit(GetParentOrganisationalUnitID(currentOu.ID), "")
            End If
        End While

        Return usrLevelAssignments
    End Function

End Class
