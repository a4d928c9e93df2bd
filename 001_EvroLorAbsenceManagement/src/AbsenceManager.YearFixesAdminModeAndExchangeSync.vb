' Rewrites each user's carried-over leave and overtime for the current year and every later year,
' and runs two one-off database updates. The class also keeps the logged-in and represented users,
' from which it derives the look-back limit and half-day permission, and it reads and writes
' per-user Exchange calendar sync flags in the User table. Leave repair flows from
' GetUsersYearsList through the leave calculation into GetVacationLimit and SetVacationLimit, with
' UpdateDbProgress raised along the way. Every SQL command here is built only for MSSQL, and any
' other engine throws NotImplementedException before a query runs. Two comparers order
' organisational units and users, and a small container holds days plus date spans keyed by ID.
Imports System.Security
Imports EvroLor.Utils.Data.DAL.Contect
Imports ICSharpCode.SharpZipLib.Zip
Imports System.ComponentModel
Imports System.Reflection
Imports System.Security.Cryptography
Imports EvroLor.Utils.Data.DAL
Imports EvroLor.Utils
Imports EvroLor.UserManagement
Imports EvroLor.DataManagement

Partial Public Class AbsenceManager

    ''' <summary>
    ''' Processes users one at a time. A user without an entry for currentYear is handed to
    ''' VacationTool.FixDbEntries and skipped. For any other user, each year from currentYear onward
    ''' gets the leave left at the end of the year before it as LeaveOfPrevYear, so each written
    ''' year feeds the next one.
    ''' </summary>
    Public Sub FixRemainingLeaveOfFutureYears(ByVal currentYear As Integer)
        Dim absenceUsers As List(Of AbsenceUser) = GetUserList(1, 0)
        ' Recalculation is on only when the global parameter is exactly "1".
        Dim recalc As Boolean = (GetGlobalParameter("CALCULATE_APPLICATIONS", True) = "1")
        Dim enumCount As Integer = absenceUsers.Count
        Dim userCount As Integer = 0
        ' Progress is reported about every hundredth of the users. With 250 users the step is 2.5,
        ' which CType rounds to even, giving 2. With 350 it gives 4, and with 50 the Max keeps it
        ' at 1, so the Mod below never divides by zero.
        Dim step1 As Integer = CType(Math.Max(1.0, enumCount / 100.0), Integer)
        ' Tells listeners the total before any user is touched.
        RaiseEvent UpdateDbProgress(0, enumCount)
        For Each user As AbsenceUser In absenceUsers
            Try
                Dim allYears As List(Of Integer) = GetUsersYearsList(user, False)
                If Not allYears.Contains(currentYear) Then
                    VacationTool.Instance.FixDbEntries(user, currentYear)
                    Continue For
                End If

                ' The first window is the whole year before currentYear.
                Dim prevYearStart As New DateTime(currentYear - 1, 1, 1, 0, 0, 0)
                ' Ends at the last second of Dec 31. The AddDays(1) below moves the cut-off to the
                ' last second of Jan 1 of the following year.
                Dim prevYearEnd As New DateTime(currentYear - 1, 12, 31, 23, 59, 59)
                Dim remLeave As Decimal = 0

                ' Years keep the order GetUsersYearsList returns them in. The window chain below
                ' reads each year's true predecessor only if that order is ascending.
                Dim relevantYears As List(Of Integer) = allYears.FindAll(Function(dm As Integer) dm >= currentYear)
                For Each y As Integer In relevantYears
                    ' Reads the leave remaining at the end of the window set in the previous pass.
                    ' The first pass covers the year before currentYear. The window moves only after year y
                    ' is written, so the next listed year reads the end of y. With a gap in the
                    ' years, the window is the last listed year, while the overtime below always
                    ' uses y - 1.
                    remLeave = GetUserWithFullCalculationDetailsEx(user.ID, prevYearStart, prevYearEnd, True, True, True).ActualCalendarEntries.LeaveRemainingTill(prevYearEnd.AddDays(1), recalc)
                    ' The stored limit for year y is loaded, its two carry-over fields are
                    ' overwritten, and it is written back. Other fields stay as loaded.
                    Dim limit As VacationLimitItem = GetVacationLimit(user, y)
                    limit.LeaveOfPrevYear = remLeave
                    limit.OverTimeLeaveOfPrevYear = VacationTool.Instance.CalculateOverTimeSumOfPrevYear(user, y - 1)
                    SetVacationLimit(user, y, limit, False)

                    prevYearStart = New DateTime(y, 1, 1, 0, 0, 0)
                    prevYearEnd = New DateTime(y, 12, 31, 23, 59, 59)
                Next

                userCount += 1
                ' Users skipped by the Continue For above never reach this count, so progress
                ' between the start and the final event can stay below enumCount.
                If userCount Mod step1 = 0 Then
                    RaiseEvent UpdateDbProgress(userCount, enumCount)
                End If

            Catch ex As Exception
                ' A failing user is logged and skipped, so the remaining users are still fixed.
                EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            End Try
        Next

        ' Runs after every user was processed, so listeners see completion.
        RaiseEvent UpdateDbProgress(enumCount, enumCount)
    End Sub

    ''' <summary>
    ''' Runs an MSSQL script taken from the project resources. It returns True when the command ran
    ''' and False after logging a failure, and it throws before touching the database on any other
    ''' engine.
    ''' </summary>
    Private Function AddUserZeroUnitAssociation() As Boolean
        Dim cmd As String = String.Empty
        Select Case _connection.Engine
            Case Is = DbEngine.ORACLE
                Throw New NotImplementedException()
            Case Is = DbEngine.MSSQL
                cmd = My.Resources.MSSQL_AddUserZeroUnitAssociation
            Case Else
                Throw New NotImplementedException()
        End Select
        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Setzt die Urlaubsübertragung aller Jahre zwischen 1901 und 2016 auf manuell gesetzt
    ''' </summary>
    Private Sub SetOldYearsToManuallySet()
        ' Marks both the carried leave and the whole limit as manually set for vacation years 1901
        ' through 2016, both inclusive under BETWEEN. A failure is logged and not reported to the
        ' caller.
        Dim cmd As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = "UPDATE [VacationLimit] SET [carriedLeaveIsModified] = 1, [manuallySet] = 1 WHERE [vacationYear] BETWEEN 1901 AND 2016 "
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts a sub-unit after its parent: if x lies under y the result is 1, and if y lies under x
    ''' it is -1. Units in separate branches compare equal. Each comparison makes up to two database
    ''' checks, so sorting a long list costs many queries.
    ''' </summary>
    Private Class treeHeightComparer : Implements IComparer(Of OrganisationalUnit)

        Private _manager As AbsenceManager

        Public Sub New(ByVal manager As AbsenceManager)
            _manager = manager


        End Sub

        Public Function Compare(ByVal x As OrganisationalUnit, ByVal y As OrganisationalUnit) As Integer Implements IComparer(Of OrganisationalUnit).Compare

            If _manager.IsSubOrgUnitOfViaDB(x.ID, y) Then
                Return 1
            ElseIf _manager.IsSubOrgUnitOfViaDB(y.ID, x) Then
                Return -1
            Else
                Return 0
            End If
        End Function
    End Class

    ''' <summary>
    ''' Sorts users of assistant level after all others, then by ascending Priority. If only x is an
    ''' assistant, c is 1 and x goes after y. If both or neither are assistants, c is 0 and Priority
    ''' decides.
    ''' </summary>
    Private Class LvlAndPriorityComparer : Implements IComparer(Of User)

        Public Function Compare(ByVal x As User, ByVal y As User) As Integer Implements IComparer(Of User).Compare

            Dim c As Integer = 0

            If x.OrgUnitLevel = User.LVL_ASSISTANT Then
                c += 1
            End If
            If y.OrgUnitLevel = User.LVL_ASSISTANT Then
                c -= 1
            End If

            If c <> 0 Then
                Return c
            End If

            Return x.Priority.CompareTo(y.Priority)

        End Function
    End Class

    ''' <summary>
    ''' Holds a list of days and, per ULong key, a list of (start, end) date pairs.
    ''' </summary>
    Public Class UserEntriesTimespans

        Public AllDays As List(Of Date) = New List(Of Date)
        Public Associations As Dictionary(Of ULong, List(Of Tuple(Of Date, Date))) = _
            New Dictionary(Of ULong, List(Of Tuple(Of Date, Date)))

        ''' <summary>
        ''' Keeps the passed list and dictionary objects themselves rather than copies, so later
        ''' changes by the caller show through these fields.
        ''' </summary>
        Public Sub New(ByVal days As List(Of Date), ByVal userTimeSpans As Dictionary(Of ULong, List(Of Tuple(Of Date, Date))))

            AllDays = days
            Associations = userTimeSpans

        End Sub
    End Class

#Region "Admin Mode"

    ''' <summary>
    ''' Setting a user recomputes the look-back limit and half-day permission from that user's
    ''' rights. Setting Nothing leaves both flags at their old values. The logged-user calendar
    ''' cache and its time stamp and range are cleared in every case, so no entries of a previous
    ''' user are reused.
    ''' </summary>
    Public Property LoggedUser As AbsenceUser
        Set(value As AbsenceUser)
            _loggedUser = value

            If _loggedUser IsNot Nothing Then

                ' The ID test keeps user 0 out of the restricted timeline even if it holds the
                ' right.
                If _loggedUser.ID > 0 AndAlso _loggedUser.HasAuthorisation("UM_USR_RESTRICTED_TIMELINE") Then
                    ZeitbegrenztesRueckblick = True
                    Dim todayFromDay As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0, 0)
                    ' Math.Abs makes the sign of MAX_TAGE_RUECKBLICK irrelevant: 30 and -30 both
                    ' give midnight today minus 30 days, so the limit is never in the future.
                    ZeitgrenzeRueckblick = todayFromDay.AddDays(Math.Abs(MAX_TAGE_RUECKBLICK) * -1)
                Else
                    ZeitbegrenztesRueckblick = False
                End If

                ' User 0 may always enter half days. Any other user needs both the global switch
                ' set to "1" and the matching right.
                If _loggedUser.ID = 0 OrElse (GetGlobalParameter("ALLOW_HALF_DAY_ENTRIES", True) = "1" AndAlso _loggedUser.HasAuthorisation("UM_ENTRY_HALF_DAYS_ALLOWED")) Then
                    HalbtageErlaubt = True
                Else
                    HalbtageErlaubt = False
                End If

            End If
            CalEntryOfLoggedUserCache.Clear()
            CalEntryOfLoggedUserTimeStamp = Nothing
            startCacheOfLogged = Nothing
            endCacheOfLogged = Nothing
        End Set
        Get
            Return _loggedUser
        End Get
    End Property

    ''' <summary>
    ''' Loads a trimmed copy of the logged user on first use and reloads it whenever LoggedUser's ID
    ''' differs from the cached one. LoggedUser must be set before this is read, or the ID access
    ''' fails with a NullReferenceException.
    ''' </summary>
    Public ReadOnly Property LoggedUserForCache As AbsenceUser
        Get
            If _loggedUserForCache Is Nothing Then
                _loggedUserForCache = GetUser(LoggedUser.ID, False, False, True, False, False, 1)
            End If
            If _loggedUserForCache.ID <> LoggedUser.ID Then
                _loggedUserForCache = GetUser(LoggedUser.ID, False, False, True, False, False, 1)
            End If
            Return _loggedUserForCache
        End Get
    End Property
    Public Property RepresentedUser As AbsenceUser
        Set(value As AbsenceUser)
            _representedUser = value
        End Set
        Get
            Return _representedUser
        End Get
    End Property

    Public Property Language As String
        Get
            Return _language
        End Get
        Set(ByVal value As String)
            _language = value
            ' Also pushes the language into the shared Contect setting, so data-layer code follows
            ' the same language.
            EvroLor.Utils.Data.DAL.Contect.Language = _language
        End Set
    End Property

    ''' <summary>
    ''' Die OrgUnits auf die der Benutzer zugriff hat
    ''' </summary>
    Public Property AuthOrgUnits As OrganisationalUnitList
        Get
            Return _authOrgUnits
        End Get
        Set(value As OrganisationalUnitList)
            _authOrgUnits = value
        End Set
    End Property

    ''' <summary>
    '''      Alle OrgUnits die der Benutzer representiert
    ''' </summary>
    Public Property RepresentedOrgUnits As OrganisationalUnitList
        Get
            Return _representedOrgUnits
        End Get
        Set(value As OrganisationalUnitList)
            _representedOrgUnits = value
        End Set
    End Property

#End Region

#Region "Properties"

    Public Shared ReadOnly Property Instance() As AbsenceManager
        Get
            Return _manager_instance
        End Get
    End Property

    Public ReadOnly Property Connection As DatabaseConnection
        Get
            Return _connection
        End Get
    End Property

    Public ReadOnly Property EnabledModules As List(Of String)
        Get
            Return _enabledModules
        End Get
    End Property

    Public Property DetailsId As ULong
        Get
            Return _DetailsId
        End Get
        Set(value As ULong)
            _DetailsId = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the AbsenceManager Version
    ''' </summary>
    Public ReadOnly Property Version As Version
        Get
            ' Reports the version of the assembly that contains this class, not that of the
            ' calling program.
            Dim a As [Assembly] = [Assembly].GetExecutingAssembly()
            Return a.GetName().Version
        End Get
    End Property

    Public Property ZeitbegrenztesRueckblick As Boolean
        Get
            Return _zeitbegrenztesRueckblick
        End Get
        Set(value As Boolean)
            _zeitbegrenztesRueckblick = Value
        End Set
    End Property

    Public Property ZeitgrenzeRueckblick As Date
        Get
            Return _zeitgrenzeRueckblick
        End Get
        Set(value As Date)
            _zeitgrenzeRueckblick = Value
        End Set
    End Property

    Public Property HalbtageErlaubt As Boolean
        Get
            Return _halbtageErlaubt
        End Get
        Set(value As Boolean)
            _halbtageErlaubt = value
        End Set
    End Property

    Public Property IsWebZETyp As Boolean
        Get
            Return _isWebZETyp
        End Get
        Set(value As Boolean)
            _isWebZETyp = value
        End Set
    End Property

    Public Function SetExchangeSyncOwnInPublic(ByVal uid As ULong, ByVal active As Boolean) As Boolean
        Dim cmd As String = String.Empty
        ' True is stored as 1 and False as 0.
        Dim syncOwn As Integer = 0
        If active Then
            syncOwn = 1
        End If

        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The flag is written as a quoted '0' or '1'. Failures are logged and give False.
                cmd = String.Format("UPDATE [User] SET [exchangeSyncOwnInPublic] = '{1}' WHERE userID = '{0}'", uid, syncOwn)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns False when no row matches the user ID. If several rows match, the last row read
    ''' decides. Query errors are not caught here and reach the caller.
    ''' </summary>
    Public Function ExchangeSyncOwnInPublic(ByVal uid As ULong) As Boolean
        Dim ret As Boolean = False
        Dim cmd As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format("SELECT [exchangeSyncOwnInPublic] FROM [User] WHERE userID = '{0}'", uid)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' The reader is closed only when reading finishes normally. An exception in the conversion
        ' skips the Close.
        Dim ds As DataTableReader = _connection.ThreadSafeQueryCommand(cmd, True).CreateDataReader
        Do While ds.Read()
            ret = SafeReaders.GetValueAsBooleanOrError(ds, "exchangeSyncOwnInPublic")
        Loop
        ds.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Reads the flag that SetUserPersonalCalendarSync writes. It uses the same rules as
    ''' ExchangeSyncOwnInPublic: False when no row matches, the last row wins, and errors reach the
    ''' caller.
    ''' </summary>
    Public Function UserHasPersonalcalendarSync(ByVal uid As ULong) As Boolean
        Dim ret As Boolean = False
        Dim cmd As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format("SELECT [exchangeSyncOwnInPersonal] FROM [User] WHERE userID = '{0}'", uid)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim ds As DataTableReader = _connection.ThreadSafeQueryCommand(cmd, True).CreateDataReader
        Do While ds.Read()
            ret = SafeReaders.GetValueAsBooleanOrError(ds, "exchangeSyncOwnInPersonal")
        Loop
        ds.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Writes the flag that UserHasPersonalcalendarSync reads, storing 1 for active and 0
    ''' otherwise.
    ''' </summary>
    Public Function SetUserPersonalCalendarSync(ByVal uid As ULong, ByVal active As Boolean) As Boolean
        Dim cmd As String = String.Empty
        Dim syncval As Integer = 0
        If active Then
            syncval = 1
        End If
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' Failures are logged and give False.
                cmd = String.Format("UPDATE [User] SET [exchangeSyncOwnInPersonal] = '{1}' WHERE userID = '{0}'", uid, syncval)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes the flag that UserHasMembersInPersonalcalendarSync reads, storing 1 for active and 0
    ''' otherwise.
    ''' </summary>
    Public Function SetUserMembersInPersonalCalendarSync(ByVal uid As ULong, ByVal active As Boolean) As Boolean
        Dim cmd As String = String.Empty
        Dim syncMembers As Integer = 0

        If active Then
            syncMembers = 1
        End If

        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' Failures are logged and give False.
                cmd = String.Format("UPDATE [User] SET [exchangeSyncMembersInPersonal] = '{1}' WHERE userID = '{0}'", uid, syncMembers)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            _connection.ThreadSafeQueryCommand(cmd, True)
        Catch ex As Exception
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns False when no row matches the user ID, and the last row wins when several match.
    ''' Query errors are not caught here.
    ''' </summary>
    Public Function UserHasMembersInPersonalcalendarSync(ByVal uid As ULong) As Boolean
        Dim ret As Boolean = False
        Dim cmd As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                cmd = String.Format("SELECT [exchangeSyncMembersInPersonal] FROM [User] WHERE userID = '{0}'", uid)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim ds As DataTableReader = _connection.ThreadSafeQueryCommand(cmd, True).CreateDataReader
        Do While ds.Read()
            ret = SafeReaders.GetValueAsBooleanOrError(ds, "exchangeSyncMembersInPersonal")
        Loop
        ds.Close()
        Return ret
    End Function

#End Region


End Class
