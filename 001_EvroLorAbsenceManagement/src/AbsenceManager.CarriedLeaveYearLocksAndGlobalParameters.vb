' Keeps each user's vacation years in the VacationLimit table and chains carried leave from one
' year to the next, where a year's carried leave is the previous year's remaining leave. It also
' manages year locks in YearLock, per-user settings, global parameters and the in-memory
' calendar-entry caches. Every database method branches on _connection.Engine: only MSSQL builds
' SQL, and Access or any other engine throws NotImplementedException. Saving a year's statistics
' triggers UpdateCarriedLeaveForUser from the following year on, which walks the years in
' ascending order so each year reads a predecessor already handled in that pass. Locked years and
' manually modified carried leave are left alone unless the forced variant is used.
Imports System.Globalization
Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Linq
Imports EvroLor.Utils
Imports EvroLor.Utils.Security
Imports EvroLor.Utils.NotifyObjects
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils.Data.BO
Imports EvroLor.UserManagement

Imports System.ComponentModel
Imports System.Drawing

Imports System.Security.Principal
Imports System.Threading


Partial Public Class AbsenceManager

#Region "Declarations"
#End Region


    ''' <summary>
    ''' Checks if a year was already created for a user and if not it creates it
    ''' </summary>
    ''' <param name="usr"></param>
    ''' <param name="targetYear"></param>
    ''' <param name="isCancel"></param>
    Public Sub EnsureVacationYearForUser(usr As AbsenceUser, targetYear As Integer, ByRef isCancel As Boolean, Optional sender As Object = Nothing)
        ' A user with ID 0 is skipped entirely, so no year is created or deleted for them.
        If usr.ID <> 0 Then
            Dim userYears = GetUsersYearsList(usr, False)
            Try
                ' A user with no years at all gets only the target year, with no entry or
                ' retirement check. The method then returns, and a failure here is logged and also
                ' ends the method.
                If Not userYears.Any Then
                    CreateVacationYear(usr, targetYear, AbsenceManagementUtil.EndOfYear(targetYear))
                    Return
                End If
            Catch ex As Exception
                AppLogManager.Error(ex)
                Return
            End Try
            Dim curCount As Integer = 0
            ' The span runs from the smaller of the earliest existing year and the target year to
            ' the larger of the two. For example, existing years 2018 to 2020 and target 2023 give
            ' 2018..2023, so totalYearsAviable is 6 and only drives the progress percentage.
            Dim totalYearsAviable As Integer = CInt(Math.Max(userYears.Max, targetYear) - Math.Min(userYears.Min, targetYear) + 1)
            For year As Integer = Math.Min(userYears.Min, targetYear) To Math.Max(userYears.Max, targetYear)
                ' isCancel is checked before each year. When it is set, the loop stops and the
                ' years already processed stay as they are.
                If isCancel Then Exit For
                curCount += 1
                'create year
                If Not userYears.Contains(year) Then
                    If year >= usr.EntryDate.Year Then
                        If year <= usr.RetirementDate.Year Then
                            Try
                                AppLogManager.Info(String.Format("EnsureVacationYearForUser, create, start, UserID:{0}; year:{1}", usr.ID, year))
                                If sender IsNot Nothing Then
                                    ' The percentage is based on years visited, not years created.
                                    ' For example, the 3rd year of 6 gives Round(3 / 6 * 100) =
                                    ' 50.
                                    Dim percent As Integer = Decimal.ToInt32(Math.Round((CDec(curCount) / CDec(totalYearsAviable)) * 100, 0))
                                    Dim loadText As String = "Erstellt das " & year.ToString & " Urlaubsjahr"
                                    ' sender must be a BackgroundWorker. Any other object makes
                                    ' CType throw inside this Try, so the error is logged and that
                                    ' year is not created.
                                    CType(sender, System.ComponentModel.BackgroundWorker).ReportProgress(percent, loadText)
                                End If
                                CreateVacationYear(usr, year, AbsenceManagementUtil.EndOfYear(year))
                            Catch ex As Exception
                                AppLogManager.Error(ex)
                            End Try
                        End If
                    End If
                End If
                ' userYears is not reloaded after creation, so this block only sees years that
                ' existed before the call. Such a year is kept inside the entry and retirement
                ' range and deleted outside it.
                If userYears.Contains(year) Then
                    If year >= usr.EntryDate.Year Then
                        If year <= usr.RetirementDate.Year Then
                            'everything is fine
                            Continue For
                        End If
                    End If
                    'When we landed here
                    'the user has a year that shall actually not exist because its before entry date or after retirement date
                    'delete year
                    Try
                        AppLogManager.Info("EnsureVacationYearForUser, delete," & String.Format("UserID:{0}; year:{1}", usr.ID, year))
                        ' A failed delete is logged with the user ID, and the loop moves on to the
                        ' next year.
                        DeleteVacationYear(usr.ID, year)
                    Catch ex As Exception
                        AppLogManager.Error(ex, "UserId:" & usr.ID.ToString)
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' creates or updates a vacation and holds carriedLeave untouched
    ''' </summary>
    ''' <param name="stats"></param>
    Public Sub SaveVacationYearStatistics(stats As VacationYearStatistics, recalculateCarriedLeave As Boolean)
        If stats.User.ID <> 0 Then
            ' The calculation date is forced to the year's end date before anything is saved.
            stats.CalculationDate = stats.YearEndDate
            'check if user changed the carriedLeave (if then do update only (manually overwrite)
            Try
                ' For a locked year, the exception thrown here is caught by the handler below,
                ' logged and rethrown. As a result nothing is written for that year.
                If IsLockedYear(stats.YearNumber) Then
                    Dim heading As String = My.Resources.MSG_Year_Locked
                    Dim caption As String = My.Resources.MSG_Error
                    Throw New Exception(My.Resources.MSG_Year_Locked)
                Else
                    ' Unless the carried leave was marked as manually modified, the caller's value
                    ' is replaced by the previous year's remaining leave.
                    If Not stats.CarriedLeaveIsModified Then
                        'get leaveremaining from prev year as carried leave
                        stats.CarriedLeave = GetCalculatedCarriedLeaveIntoYear(stats.User.ID, stats.YearNumber)
                    End If
                End If
            Catch ex As Exception
                AppLogManager.Error(ex)
                Throw ex
            End Try

            Dim sql As String = String.Empty
            Dim rdr As DataTableReader
            'update when exists (this doesnt touch carriedLeave)
            Dim oldSpecialLeave As Decimal = 0
            Dim oldZusatzurlaub As Decimal = 0
            Dim exists As Boolean = False
            ' If this check throws a SqlException, the error is logged and the save stops with an
            ' exception.
            Try
                ' The engine check throws NotImplementedException, which is not a SqlException.
                ' That exception therefore passes straight out of this handler.
                Select Case _connection.Engine
                    Case DataManagement.DbEngine.Access
                        Throw New NotImplementedException
                    Case DataManagement.DbEngine.MSSQL
                        sql = String.Format("SELECT 1 FROM [VacationLimit] WHERE userID = '{0}' AND vacationYear = '{1}' ", stats.User.ID, stats.YearNumber)
                    Case Else
                        Throw New NotImplementedException
                End Select
                rdr = _connection.ThreadSafeQueryCommand(sql).CreateDataReader()
                ' exists becomes True when the VacationLimit row for this user and year returns at
                ' least one row. It decides both the change logging and the Zusatzurlaub default
                ' below.
                While rdr.Read
                    exists = True
                End While
            Catch ex As SqlException
                AppLogManager.Error(ex)
                Throw New Exception("Error when saving data! " & ex.Message)
            End Try

            Try
                ' The old extraLeave and zusatzurlaub values are read only for comparison in the
                ' change log. A SqlException here is just logged, which leaves both old values at
                ' 0.
                If exists Then
                    Select Case _connection.Engine
                        Case DataManagement.DbEngine.Access
                            Throw New NotImplementedException
                        Case DataManagement.DbEngine.MSSQL
                            sql = String.Format("SELECT extraLeave, zusatzurlaub FROM [VacationLimit] WHERE userID = '{0}' AND vacationYear = '{1}' ", stats.User.ID, stats.YearNumber)
                        Case Else
                            Throw New NotImplementedException
                    End Select
                    rdr = _connection.ThreadSafeQueryCommand(sql).CreateDataReader
                    While rdr.Read
                        oldSpecialLeave = SafeReaders.GetValueAsDecimal(rdr, "extraLeave").GetValueOrDefault
                        oldZusatzurlaub = SafeReaders.GetValueAsDecimal(rdr, "zusatzurlaub").GetValueOrDefault
                    End While
                End If
            Catch ex As SqlException
                AppLogManager.Error(ex)
            End Try

            Try
                Select Case _connection.Engine
                    Case DataManagement.DbEngine.Access
                        Throw New NotImplementedException
                    Case DataManagement.DbEngine.MSSQL
                        ' When no expiry date is set, this fixed fallback date is stored in its
                        ' place.
                        Dim expiryV As Date = New Date(2200, 1, 1)
                        If stats.ExpiryDate.HasValue Then
                            expiryV = stats.ExpiryDate.Value
                        End If
                        ' The template receives, in order: user ID, year, annual leave, special
                        ' leave, leave paid after expiry, leave paid before expiry, carried leave,
                        ' expiry date in sortable "s" format, both comments with single quotes
                        ' doubled, and the modified flag as 1 or 0. Decimals use the invariant
                        ' culture, so the decimal point does not depend on the machine locale.
                        sql = String.Format(My.Resources.MSSQL_UpsertVacationLimit, {stats.User.ID, stats.YearNumber, stats.AnnualLeave.ToString(CultureInfo.InvariantCulture), stats.SpecialLeave.ToString(CultureInfo.InvariantCulture), stats.LeavePaidAfterExpiry.ToString(CultureInfo.InvariantCulture), stats.LeavePaidBeforeExpiry.ToString(CultureInfo.InvariantCulture), stats.CarriedLeave.ToString(CultureInfo.InvariantCulture), expiryV.ToString("s"), stats.SpecialLeaveComment.Replace("'", "''"), stats.VacationNote.Replace("'", "''"), If(stats.CarriedLeaveIsModified, 1, 0)})
                    Case Else
                        Throw New NotImplementedException
                End Select
                _connection.ThreadSafeQueryCommand(sql)
                ' save changed specialLeave
                If oldSpecialLeave <> stats.SpecialLeave Then
                    If exists Then
                        Dim propVal = String.Format("vacationYear:{0}", stats.YearNumber)
                        ChangeLog.ChangeLogManager.SaveChangeLog(New ChangeLog.ChangeLog(ChangeLog.ChangeLogTyp.Vacation, ChangeLog.ChangeLogProperty.extraLeave, stats.SpecialLeave, LoggedUser.ID, Environment.MachineName, propVal, ChangeLog.ChangeLogSubTyp.Employee, stats.User.ID, ChangeLog.ChangeLogApp.UserManagement) With {.OldValue = oldSpecialLeave})
                    End If
                End If
                ' save changed zusatzurlaub
                If oldZusatzurlaub <> stats.Zusatzurlaub OrElse Not exists Then
                    If Not exists Then
                        ' A new row takes its Zusatzurlaub from the user setting
                        ' Annual_Leave_Zusatzurlaub. Decimal.TryParse uses the current culture
                        ' here, and a blank or unparseable setting keeps the value already in
                        ' stats.
                        Dim sZus As String = GetUserSettings(stats.User.ID, "Annual_Leave_Zusatzurlaub")
                        If Not String.IsNullOrWhiteSpace(sZus) Then
                            Dim newZusatzurlaub As Decimal
                            If Decimal.TryParse(sZus.Trim, newZusatzurlaub) Then
                                stats.Zusatzurlaub = newZusatzurlaub
                            End If
                        End If
                    End If

                    Select Case _connection.Engine
                        Case DataManagement.DbEngine.Access
                            Throw New NotImplementedException
                        Case DataManagement.DbEngine.MSSQL
                            sql = String.Format("UPDATE VacationLimit SET zusatzurlaub = '{2}' WHERE userID = '{0}' AND vacationYear = '{1}'",
                                stats.User.ID, stats.YearNumber, stats.Zusatzurlaub.ToString(CultureInfo.InvariantCulture))
                        Case Else
                            Throw New NotImplementedException
                    End Select
                    Try
                        ' If this UPDATE fails, the error is logged and the save stops with an
                        ' exception.
                        _connection.ThreadSafeQueryCommand(sql, True)
                    Catch ex As Exception
                        AppLogManager.Error(ex)
                        Throw
                    End Try
                    ' As with special leave, a zusatzurlaub change log is written only for a row
                    ' that existed before this save.
                    If exists Then
                        Dim propVal = String.Format("vacationYear:{0}", stats.YearNumber)
                        ChangeLog.ChangeLogManager.SaveChangeLog(New ChangeLog.ChangeLog(ChangeLog.ChangeLogTyp.Vacation, ChangeLog.ChangeLogProperty.zusatzurlaub, stats.Zusatzurlaub, LoggedUser.ID, Environment.MachineName, propVal, ChangeLog.ChangeLogSubTyp.Employee, stats.User.ID, ChangeLog.ChangeLogApp.UserManagement) With {.OldValue = oldZusatzurlaub})
                    End If
                End If

                AppLogManager.Info(String.Format("SaveVacationYearStatistics saved: UserID:{0}; year:{1}", stats.User.ID, stats.YearNumber))
            Catch ex As SqlException
                AppLogManager.Error(ex)
                Throw New Exception("Error when saving data! " & ex.Message)
            End Try

            Try
                ' Recalculation starts at the next year, because this year's carried leave was
                ' already settled above. Later years take their carried leave from this year's
                ' remaining leave.
                If recalculateCarriedLeave = True Then
                    UpdateCarriedLeaveForUser(stats.User, stats.YearNumber + 1)
                End If
            Catch ex As Exception
                AppLogManager.Error(ex)
                Throw ex
            End Try

        End If
    End Sub

    ''' <summary>
    ''' identify last locked year from experimental period (faulty return if experimental period is more than 1 year)
    ''' </summary>
    ''' <param name="usr"></param>
    ''' <returns></returns>
    ''' <remarks>needed for carriedLeave when that is not set manually (referred to year when the user started)</remarks>
    Public Function GetLastLockedYear(usr As User) As Integer
        ' The years are sorted and scanned from newest to oldest, so the newest locked year wins.
        Dim lsOfYears As List(Of Integer) = GetUsersYearsList(usr, False)
        lsOfYears.Sort()
        Dim lockedYear As Integer = 0
        For lsIndex As Integer = lsOfYears.Count - 1 To 0 Step -1
            If IsLockedYear(lsOfYears.Item(lsIndex)) Then
                lockedYear = lsOfYears.Item(lsIndex)
                Exit For
            End If
        Next
        ' With no locked year, the result is one before the earliest year. For example, years 2019
        ' to 2021 with none locked give 2018. An empty year list makes Min throw
        ' InvalidOperationException.
        If lockedYear = 0 Then lockedYear = lsOfYears.Min - 1
        Return lockedYear
    End Function

    ''' <summary>
    ''' sets carriedLeave of all years starting at firstYear (if datapoint does not exist create it)
    ''' </summary>
    ''' <param name="usr"></param>
    ''' <param name="firstYear"></param>
    Public Sub UpdateCarriedLeaveForUser(usr As User, firstYear As Integer)
        Dim years = GetUsersYearsList(usr, False)
        ' Only years at or after firstYear are updated, in ascending order, so each year reads a
        ' previous year that was already recalculated in this loop.
        Dim yearsToUpdate = years.FindAll(Function(f) f >= firstYear)
        yearsToUpdate.Sort()
        For Each yr As Integer In yearsToUpdate
            ' Years with manually modified carried leave and locked years keep their stored value.
            ' The chain still continues past them, using their remaining leave.
            If Not IsCarriedLeaveModfied(usr, yr) Then
                If Not IsLockedYear(yr) Then
                    SetCarriedLeaveFromPrevYear(usr.ID, yr, GetCalculatedCarriedLeaveIntoYear(usr.ID, yr), False)
                End If
            End If
        Next
        ' After recalculation, the current year is created when it is missing and falls between
        ' the entry year and the retirement year. The user is reloaded as an AbsenceUser first,
        ' because EnsureVacationYearForUser takes that type.
        If Not years.Contains(Date.Now.Year) Then
            If Date.Now.Year >= usr.EntryDate.Year Then
                If Date.Now.Year <= usr.RetirementDate.Year Then
                    Dim isCanceled As Boolean = False
                    Dim usrA As AbsenceUser = GetUser(usr.ID, False, False, True, False, False, 1)
                    EnsureVacationYearForUser(usrA, Date.Now.Year, isCanceled)
                End If
            End If
        End If
        ' Records a sync entry of type UpdateOverTimeCarriedLeave for this user, attributed to the
        ' logged-in user.
        SyncManager.UpdateSyncObject(New SyncObject With {.SyncTyp = SyncTypEnum.UpdateOverTimeCarriedLeave, .UserId = usr.ID}, Me.LoggedUser.ID)
    End Sub

    ''' <summary>
    ''' sets carriedLeave of all years starting at firstYear (if datapoint does not exist create it)
    ''' </summary>
    ''' <param name="usr"></param>
    ''' <param name="firstYear"></param>
    Public Sub UpdateCarriedLeaveForUserForceManualOverwrite(usr As User, firstYear As Integer)
        Dim years = GetUsersYearsList(usr, False)
        Dim yearsToUpdate = years.FindAll(Function(f) f >= firstYear)
        yearsToUpdate.Sort()
        ' Unlike UpdateCarriedLeaveForUser, this loop overwrites locked years as well. It also
        ' does not create the current year.
        For Each yr As Integer In yearsToUpdate
            ' Years marked as modified first go through SetCarriedLeaveFromPrevYearAsModified with
            ' False. Then every year gets the calculated carried leave.
            If IsCarriedLeaveModfied(usr, yr) Then
                SetCarriedLeaveFromPrevYearAsModified(usr.ID, yr, False)
            End If
            SetCarriedLeaveFromPrevYear(usr.ID, yr, GetCalculatedCarriedLeaveIntoYear(usr.ID, yr), False)
        Next

        SyncManager.UpdateSyncObject(New SyncObject With {.SyncTyp = SyncTypEnum.UpdateOverTimeCarriedLeave, .UserId = usr.ID}, Me.LoggedUser.ID)
    End Sub

    ''' <summary>
    ''' Returns False both when no VacationLimit row exists and when the flag column is null. If
    ''' several rows match, the last one read wins.
    ''' </summary>
    Public Function IsCarriedLeaveModfied(usr As User, year As Integer) As Boolean
        Dim sql As String = String.Empty
        Dim rdr As DataTableReader
        Dim modifiedCarriedLeave As Boolean = False
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Access
                Throw New NotImplementedException
            Case DataManagement.DbEngine.MSSQL
                sql = String.Format("SELECT [carriedLeaveIsModified] FROM [VacationLimit] WHERE userID = '{0}' AND vacationYear = '{1}' ", usr.ID, year)
            Case Else
                Throw New NotImplementedException
        End Select
        rdr = _connection.ThreadSafeQueryCommand(sql).CreateDataReader
        While rdr.Read
            modifiedCarriedLeave = SafeReaders.GetValueAsBooleanOrDefault(rdr, "carriedLeaveIsModified", False)
        End While
        rdr.Close()
        Return modifiedCarriedLeave
    End Function

    ''' <summary>
    ''' leaveremaining of prev year is (virtual) carried leave for given year
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="year"></param>
    ''' <returns></returns>
    Public Function GetCalculatedCarriedLeaveIntoYear(userID As ULong, year As Integer) As Decimal
        ' The carried leave into a year is the previous year's remaining leave, evaluated at that
        ' year's end. For example, year 2024 reads the 2023 statistics as of the end of 2023, and
        ' 0 is returned when no previous year exists.
        Dim expYear = GetVacationYearStatisticsForUserWithID(userID, year - 1, AbsenceManagementUtil.EndOfYear(year - 1))
        If expYear IsNot Nothing Then
            Return expYear.LeaveRemaining
        End If
        Return 0
    End Function

    Public Sub SetDefaultLeaveValuesOfUser(ByVal userID As ULong, ByVal annualLeave As Decimal, ByVal expiryDate As Nullable(Of Date))
        Dim sql As String = String.Empty
        Try
            Select Case _connection.Engine
                Case DataManagement.DbEngine.Access
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.MSSQL
                    ' The template receives the user ID, the annual leave in invariant culture and
                    ' the expiry date in "s" format. A missing expiry date is replaced by the same
                    ' fixed fallback date used when saving a year.
                    sql = String.Format(My.Resources.MSSQL_UpsertDefaultVacationLimit, {userID, annualLeave.ToString(CultureInfo.InvariantCulture), If(expiryDate.HasValue, expiryDate.GetValueOrDefault, New Date(2200, 1, 1)).ToString("s")})
                Case Else
                    Throw New NotImplementedException
            End Select
            _connection.ThreadSafeQueryCommand(sql)
        Catch ex As SqlException
            AppLogManager.Error(ex)
            Throw New Exception("Error when saving data! " & ex.Message)
        End Try
    End Sub

    Public Sub RecalculateAllCarriedLeave(startYear As Integer?, forceManualOverwrite As Boolean)
        ' The start year is clamped to at least 1901. For example, Nothing or 1850 gives 1901,
        ' while 2022 stays 2022.
        Dim recalcStartYear As Integer = Math.Max(1901, If(startYear.HasValue, startYear.GetValueOrDefault, 1901))
        For Each usr In GetUserList(Sorting.SortAttribute.Name_Prename)
            If forceManualOverwrite = True Then
                UpdateCarriedLeaveForUserForceManualOverwrite(usr, recalcStartYear)
            Else
                UpdateCarriedLeaveForUser(usr, recalcStartYear)
            End If
        Next
    End Sub
    Public Sub RecalculateAllCarriedLeaveAndCreateYears(startYear As Integer?, forceManualOverwrite As Boolean)
        Dim recalcStartYear As Integer = Math.Max(1901, If(startYear.HasValue, startYear.GetValueOrDefault, 1901))
        For Each usr In GetUserList(Sorting.SortAttribute.Name_Prename)
            Dim curYear As Integer = Date.Now.Year
            ' The current year is ensured only for users employed during some part of it, meaning
            ' retirement on or after its first day and entry on or before its last day.
            If usr.RetirementDate >= AbsenceManagementUtil.StartOfYear(curYear) AndAlso usr.EntryDate <= AbsenceManagementUtil.EndOfYear(curYear) Then
                Dim isCanceled As Boolean = False
                EnsureVacationYearForUser(usr, curYear, isCanceled)
            End If
            If forceManualOverwrite = True Then
                UpdateCarriedLeaveForUserForceManualOverwrite(usr, recalcStartYear)
            Else
                UpdateCarriedLeaveForUser(usr, recalcStartYear)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns False when the year has no YearLock row. If several rows match, the last one read
    ''' decides the result.
    ''' </summary>
    Public Function IsLockedYear(ByVal year As Integer) As Boolean
        Dim isLocked As Boolean = False
        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Access
                Throw New NotImplementedException
            Case DataManagement.DbEngine.MSSQL
                sql = String.Format("SELECT [locked] FROM YearLock WHERE [year] = '{0}'", year)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader

        While rdr.Read
            isLocked = SafeReaders.GetValueAsBooleanOrError(rdr, "locked")
        End While
        rdr.Close()
        Return isLocked
    End Function

    Public Function IsBeforeOrSameLockedYear(ByVal year As Integer) As Boolean
        'Implementiert für MUS-61
        Dim ReturnValue As Boolean = False
        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Access
                Throw New NotImplementedException
            Case DataManagement.DbEngine.MSSQL
                ' Only the highest year with locked = 1 is read; lower locked years do not affect
                ' the result.
                sql = String.Format("SELECT MAX([year]) as [year] FROM YearLock WHERE locked = 1")
            Case Else
                Throw New NotImplementedException
        End Select
        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader

        Dim iLastYear As Integer? = Nothing
        While rdr.Read
            iLastYear = SafeReaders.GetValueAsInteger(rdr, "year")
        End While
        rdr.Close()
        ' Returns False when the highest locked year is at or after the given year, and True
        ' otherwise, including when no year is locked. For example, with 2022 as the highest
        ' locked year, 2021 gives False and 2023 gives True.
        If iLastYear.HasValue AndAlso iLastYear.Value >= year Then
            ReturnValue = False
        Else
            ReturnValue = True
        End If
        Return ReturnValue
    End Function

    Public Function SetYearLock(ByVal year As Integer, ByVal lock As Boolean) As Boolean
        Dim sql As String = String.Empty
        Dim locked As Integer = 0
        If lock Then
            locked = 1
        End If
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Access
                Throw New NotImplementedException
            Case DataManagement.DbEngine.MSSQL
                ' The template receives the year and the lock state as 1 or 0.
                sql = String.Format(My.Resources.MSSQL_SetYearLock, year, locked)
            Case Else
                Throw New NotImplementedException
        End Select
        Try
            _connection.ThreadSafeQueryCommand(sql)
            ' After a successful write, ResetUMWebFromVisible runs and the _firstUnLockedYear
            ' field is reset. A failure is logged and reported as False, and those two steps are
            ' skipped.
            ResetUMWebFromVisible()
            _firstUnLockedYear = 1900
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex)
            Return False
        End Try
    End Function

    Public Function HatBerechtigung(ByVal Berechtigung As String) As Boolean
        Dim blnValue As Boolean = False
        ' Returns False when no user is logged in or when the authorisation name is null or empty.
        If LoggedUser IsNot Nothing Then
            If Berechtigung IsNot Nothing AndAlso Berechtigung.Length > 0 Then
                If LoggedUser.Authorisations.AuthorisationExists(Berechtigung) Then
                    blnValue = True
                End If
            End If
        End If
        Return blnValue
    End Function

    Public Function SetUserSettings(ByVal usrID As ULong, ByVal Setting As String, ByVal Value As String) As Boolean
        Dim sql As String = String.Empty
        Dim blnValue As Boolean = False
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Access
                Throw New NotImplementedException
            Case DataManagement.DbEngine.MSSQL
                ' Null setting names and values are sent as empty strings with single quotes
                ' doubled. The cache, however, is refreshed with the original arguments.
                sql = String.Format(My.Resources.MSSQL_SetUserSettings, usrID, If(Setting, String.Empty).Replace("'", "''"), If(Value, String.Empty).Replace("'", "''"))
            Case Else
                Throw New NotImplementedException
        End Select
        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader
        ' The result is True only when the command returns rows. The cache is refreshed either
        ' way.
        If rdr.HasRows Then
            blnValue = True
        End If
        rdr.Close()
        ' set userSetting in cache
        UserSettingsManager.RefreshItem(usrID, Setting, Value)
        Return blnValue
    End Function


    Public Function GetUserSettings(ByVal usrID As ULong, ByVal Setting As String) As String
        Dim dtStart As DateTime = DateTime.Now
        ' The value is read only from the UserSettingsManager cache, with no direct database
        ' query.
        Dim strValue As String = UserSettingsManager.GetUserSettings(usrID, Setting)
        ' Blank values fall back to fixed defaults for the four UM4 colour keys, and to an empty
        ' string for every other key.
        If String.IsNullOrWhiteSpace(strValue) Then
            Select Case Setting
                Case "UM4_ColorFreeDays"
                    strValue = "-7490590"
                Case "UM4_ColorLine"
                    strValue = "-11235884"
                Case "UM4_ColorSelectionLine"
                    strValue = "-65536"
                Case "UM4_ColorWorkDays"
                    strValue = "-3745296"
                Case Else
                    strValue = String.Empty
            End Select
        End If
        Return strValue
    End Function

#Region "Einstellungen GlobalParameter"

    Public Function GetGlobalParameter(ByVal parameter As String, Optional ByVal withCache As Boolean = True) As String
        ' With the cache switched on and withCache left True, the value comes from
        ' GlobalParameterManager. Otherwise it is read straight from the database.
        If GlobalParameterManager.DataCacheOnOff() AndAlso withCache <> False Then
            Return GlobalParameterManager.GetItem(parameter, False).value
        Else
            Dim strValue As String = String.Empty
            Dim sql As String = String.Empty
            Select Case _connection.Engine
                Case DataManagement.DbEngine.Access
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.MSSQL
                    sql = String.Format(My.Resources.MSSQL_GetGlobalParameter, If(parameter, String.Empty).Replace("'", "''"))
                Case Else
                    Throw New NotImplementedException
            End Select
            Try
                ' If several rows are returned, the last value read wins. A SqlException is logged
                ' and yields an empty string.
                Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader
                If rdr.HasRows Then
                    While rdr.Read
                        strValue = SafeReaders.GetValueAsString(rdr, "value")
                    End While
                End If
                rdr.Close()
            Catch ex As SqlException
                AppLogManager.Error(ex)
            End Try
            Return strValue
        End If
    End Function

    Public Function SetGlobalParameter(ByVal parameter As String, ByVal val As String) As Boolean
        Dim gp As New GlobalParameter
        gp.parameter = parameter : gp.value = val

        ' With the cache on, the result of GlobalParameterManager.Save is returned. Otherwise the
        ' SetGlobalParameter procedure runs, and a failure is logged and returns False.
        If GlobalParameterManager.DataCacheOnOff() Then
            Return GlobalParameterManager.Save(gp)
        Else
            Dim sql As String = String.Empty
            Select Case _connection.Engine
                Case DataManagement.DbEngine.Access
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.MSSQL
                    sql = String.Format("EXEC SetGlobalParameter '{0}', '{1}'", If(parameter, String.Empty).Replace("'", "''"), If(val, String.Empty).Replace("'", "''"))
                Case Else
                    Throw New NotImplementedException
            End Select
            Try
                _connection.ChangeCommand(sql)
                Return True
            Catch ex As Exception
                AppLogManager.Error(ex, String.Format(My.Resources.ERR_SavingParameter, parameter))
            End Try
        End If
        Return False
    End Function

#End Region

#Region "Cache"

    Public Sub ClearCache()
        AppLogManager.Info("ClearCache")
        ' The personal and departmental calendar-entry caches get new dictionaries, fresh change
        ' timestamps and cleared changed-ID collections. The project cache is replaced as well.
        Me._calEntryCache = New Dictionary(Of ULong, CalendarEntry)
        Me._lastChangeDateTime = DateTime.Now
        Me._changedCalEntryIDs.Clear()

        Me._depCalEntryCache = New Dictionary(Of ULong, CalendarEntry)
        Me._depLastChangeDateTime = DateTime.Now
        Me._depChangedCalEntryIDs.Clear()

        Me._projectCache = New DateListCollection
    End Sub

    Public Sub ResetAMEntryCache(Optional ByVal userId As ULong = 0)
        ' A userId of 0 clears the whole cache; any other value removes only that user's entries.
        If userId = 0 Then
            Me._calEntryCache.Clear()
        Else
            Dim allRemoved As Boolean = False
            ' Each pass removes at most one matching entry and then restarts the enumeration,
            ' because removing from a Dictionary during For Each would throw
            ' InvalidOperationException. The loop ends after a full pass finds no entry for the
            ' user.
            While Not allRemoved
                allRemoved = True
                For Each pair In Me._calEntryCache
                    If pair.Value.User.ID = userId Then
                        Me._calEntryCache.Remove(pair.Key)
                        allRemoved = False
                        Exit For
                    End If
                Next
            End While
        End If
    End Sub
#End Region

End Class
