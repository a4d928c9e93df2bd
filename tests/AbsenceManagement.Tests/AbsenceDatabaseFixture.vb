Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports EvroLor.UserManagement

''' <summary>
''' The SQL Server stand-in (stubs/SqlServer, built by the solution) on a free loopback port with a
''' fresh data folder and one database created from the base schema
''' (001_EvroLorAbsenceManagement/src/Database/BaseSchema.sql), and an AbsenceManager started on
''' it the way the programs start it: constructor, LoadModules, UpdateDatabase, login of the
''' administrator. One database for the whole test class; the stand-in is stopped and its folder
''' deleted on dispose.
''' </summary>
Public Class AbsenceDatabaseFixture
    Implements IDisposable

    Public Const DatabaseName As String = "UM4"
    Public Const SqlUser As String = "sa"
    Public Const SqlPassword As String = "Fixture#2024"
    ''' <summary>The administrator's password, as the base schema's header gives it.</summary>
    Public Const AdminPassword As String = "Admin#2026"

    Private ReadOnly _data As String = Path.Combine(Path.GetTempPath(), "AbsenceDatabaseFixture-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _process As Process
    Private ReadOnly _output As New StringBuilder()

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property ConnectionString As String
    Public ReadOnly Property Manager As AbsenceManager

    ''' <summary>What each step of the start-up wrote into the application log as an error (see LogErrors).</summary>
    Public ReadOnly Property StartErrors As New Dictionary(Of String, List(Of String))
    Public ReadOnly Property LoginResult As Boolean
    Public ReadOnly Property LoginMessage As String = String.Empty
    Public ReadOnly Property AdminIdByLoginName As ULong?

    Public Sub New()
        Dim root As String = RepositoryRoot()
        Dim dll As String = Path.Combine(root, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServerStandIn.dll")
        If Not File.Exists(dll) Then
            Throw New FileNotFoundException("Build the solution first: the SQL Server stand-in is missing.", dll)
        End If
        Dim schema As String = Path.Combine(root, "001_EvroLorAbsenceManagement", "src", "Database", "BaseSchema.sql")
        Directory.CreateDirectory(_data)
        Port = FreePort()

        Dim args As String = Quote(dll) & " --data " & Quote(_data) & " --port " & Port &
                             " --user " & SqlUser & " --password " & Quote(SqlPassword) &
                             " --create " & DatabaseName & " " & Quote(schema)
        Dim start As New ProcessStartInfo("dotnet", args) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        ' Without the runtime's debug pipes and diagnostic socket, which a killed process leaves behind.
        start.EnvironmentVariables("DOTNET_EnableDiagnostics") = "0"
        _process = Process.Start(start)
        AddHandler _process.OutputDataReceived, Sub(s, e) AppendOutput(e.Data)
        AddHandler _process.ErrorDataReceived, Sub(s, e) AppendOutput(e.Data)
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()

        Dim until As Date = Date.Now.AddSeconds(90)
        While Not Accepts(Port)
            If Date.Now > until OrElse _process.HasExited Then
                Dispose()
                SyncLock _output
                    Throw New InvalidOperationException("The SQL Server stand-in did not start:" & vbLf & _output.ToString())
                End SyncLock
            End If
            Thread.Sleep(100)
        End While

        ConnectionString = "Data Source=127.0.0.1," & Port & ";Initial Catalog=" & DatabaseName &
                           ";User ID=" & SqlUser & ";Password=" & SqlPassword

        ' As the programs start: the Utils managers' connection first, then the manager.
        Try
            EvroLor.Utils.Data.DAL.Contect.ConnectionString = ConnectionString
            Dim mgr As AbsenceManager = Nothing
            StartErrors("New") = LogErrors.During(Sub() mgr = New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, ConnectionString))
            Manager = mgr
            StartErrors("LoadModules") = LogErrors.During(Sub() Manager.LoadModules())
            StartErrors("UpdateDatabase") = LogErrors.During(Sub() Manager.UpdateDatabase(False))
            Dim message As String = String.Empty
            Dim ok As Boolean
            Dim id As ULong?
            StartErrors("GetUserIDByLoginName") = LogErrors.During(Sub() id = Manager.GetUserIDByLoginName("ADMIN"))
            AdminIdByLoginName = id
            StartErrors("AuthenticateUser") = LogErrors.During(Sub() ok = Manager.AuthenticateUser(If(id, 0UL), AdminPassword, message))
            LoginResult = ok
            LoginMessage = message
        Catch
            ' xUnit does not dispose a fixture whose constructor failed.
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>The password of the users the tests create.</summary>
    Public Const UserPassword As String = "Team#2026"

    ''' <summary>A unit below the root with a leader and a member (both working Monday to Friday), and an own entry type.</summary>
    Public Class TeamData
        Public Unit As AbsenceOrganisationalUnit
        Public Leader As AbsenceUser
        Public Member As AbsenceUser
        Public HomeOfficeType As CalendarEntryType
    End Class

    Private _team As TeamData
    Private ReadOnly _sessions As New Dictionary(Of ULong, AbsenceManager)

    ''' <summary>
    ''' The team, made on first use through the manager's own methods, as the administration does:
    ''' SetOrganisationalUnit, SetUser, SetUserOrganisationalUnit (leader level), SetUserWorkDays,
    ''' SetCalendarEntryType.
    ''' </summary>
    Public Function Team() As TeamData
        If _team IsNot Nothing Then Return _team
        Dim errors = LogErrors.During(
            Sub()
                Dim t As New TeamData()
                t.Unit = New AbsenceOrganisationalUnit(-1, "Test department") With {.Parent = Manager.GetOrganisationalUnitByID(0)}
                t.Unit.ID = Manager.SetOrganisationalUnit(t.Unit)
                If t.Unit.ID <= 0 Then Throw New InvalidOperationException("SetOrganisationalUnit gave " & t.Unit.ID)
                t.Leader = NewUser("Leiter", "Lena", "lena.leiter", t.Unit, User.LVL_LEADER)
                t.Member = NewUser("Muster", "Erika", "erika.muster", t.Unit, User.LVL_STANDARD)
                t.HomeOfficeType = New CalendarEntryType() With {
                    .AbsName = "Home office", .ShortName = "H", .CalClass = "PRESENCE", .IsAbsence = False,
                    .Visible = True, .DayTypeX = "WORKDAY", .prioritaet = 3, .SortingNumber = 20,
                    .ApprovalRequired = True, .istVerfuegbar = True, .ForeColor = -16777216, .BackColor = -5383962,
                    .DefaultStatus = New CalendarEntryChange("APPLICATION")}
                t.HomeOfficeType.ID = Manager.SetCalendarEntryType(t.HomeOfficeType)
                If t.HomeOfficeType.ID <= 0 Then Throw New InvalidOperationException("SetCalendarEntryType gave " & t.HomeOfficeType.ID)
                _team = t
            End Sub)
        If errors.Count > 0 Then Throw New InvalidOperationException("Making the team logged errors:" & vbLf & String.Join(vbLf, errors))
        Return _team
    End Function

    Private Function NewUser(surname As String, firstname As String, login As String, unit As AbsenceOrganisationalUnit, level As Integer) As AbsenceUser
        Dim u As New AbsenceUser(0UL, surname, firstname) With {
            .LoginName = login, .Email = login & "@example.org", .OrgUnit = unit,
            .EntryDate = New Date(2000, 1, 1), .RetirementDate = New Date(2200, 1, 1), .Birthday = New Date(1980, 5, 17)}
        u.ID = Manager.SetUser(u, UserPassword)
        If u.ID = 0UL Then Throw New InvalidOperationException("SetUser gave 0 for " & login)
        u.OrgUnitLevel = level
        If Not Manager.SetUserOrganisationalUnit(u, unit) Then Throw New InvalidOperationException("SetUserOrganisationalUnit failed for " & login)
        For Each dayOfWork As WorkWeekDay In {WorkWeekDay.Montag, WorkWeekDay.Dienstag, WorkWeekDay.Mittwoch, WorkWeekDay.Donnerstag, WorkWeekDay.Freitag}
            u.WorkDays.Add(New WorkDay(dayOfWork, 480))
        Next
        If Not Manager.SetUserWorkDays(u) Then Throw New InvalidOperationException("SetUserWorkDays failed for " & login)
        Return u
    End Function

    ''' <summary>A manager of its own logged in as the user, as a web session has one.</summary>
    Public Function LoggedIn(u As AbsenceUser) As AbsenceManager
        Dim mgr As AbsenceManager = Nothing
        If _sessions.TryGetValue(u.ID, mgr) Then Return mgr
        mgr = New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, ConnectionString)
        Dim message As String = String.Empty
        If Not mgr.AuthenticateUser(u.ID, UserPassword, message) Then Throw New InvalidOperationException("Login of " & u.LoginName & ": " & message)
        _sessions(u.ID) = mgr
        Return mgr
    End Function

    ''' <summary>A whole-day entry of the first type of the class, as the request form builds it.</summary>
    Public Function NewEntry(mgr As AbsenceManager, u As AbsenceUser, calClass As String, first As Date, last As Date) As CalendarEntry
        Dim entry As New CalendarEntry()
        entry.User = mgr.GetUser(u.ID, False, False, True, False, False, 1)
        entry.Type = mgr.GetCalendarEntryTypeByID(mgr.GetCalendarEntryTypes().First(Function(t) t.CalClass = calClass).ID)
        entry.EntryDayTime = New CalendarEntryDayTime("ALL_DAY", "")
        entry.EntryStart = first
        entry.EntryEnd = last
        entry.BeatragtStatus = entry.Type.DefaultStatus.ChangeID
        Return entry
    End Function

    ''' <summary>An entry created and approved at once by the administrator; its ID.</summary>
    Public Function Approved(u As AbsenceUser, calClass As String, first As Date, last As Date) As ULong
        Dim entry = NewEntry(Manager, u, calClass, first, last)
        Dim message As String = String.Empty
        entry.ID = Manager.SetCalendarEntry(entry, "CREATE", False, message, False)
        If entry.ID = 0UL Then Throw New InvalidOperationException("CREATE: " & message)
        If Manager.SetCalendarEntry(entry, "APPROVAL", False, message, False) <> entry.ID Then Throw New InvalidOperationException("APPROVAL: " & message)
        Return entry.ID
    End Function

    ''' <summary>The Monday of the given week of next year; each test keeps to weeks of its own.</summary>
    Public Shared Function MondayOfWeek(week As Integer) As Date
        Dim d As Date = New Date(Date.Today.Year + 1, 1, 1).AddDays(7 * week)
        While d.DayOfWeek <> DayOfWeek.Monday
            d = d.AddDays(-1)
        End While
        Return d
    End Function

    Private Sub AppendOutput(line As String)
        SyncLock _output
            _output.AppendLine(line)
        End SyncLock
    End Sub

    ''' <summary>A check query on a connection of its own: the first column of the first row.</summary>
    Public Function Scalar(sql As String, ParamArray parameters() As SqlClient.SqlParameter) As Object
        Using connection As New SqlClient.SqlConnection(ConnectionString)
            Using command As New SqlClient.SqlCommand(sql, connection)
                command.Parameters.AddRange(parameters)
                connection.Open()
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _process IsNot Nothing Then
            If Not _process.HasExited Then
                _process.Kill()
                _process.WaitForExit(10000)
            End If
            _process.Dispose()
        End If
        If Directory.Exists(_data) Then
            Directory.Delete(_data, True)
        End If
    End Sub

    Private Shared Function Quote(arg As String) As String
        Return """" & arg & """"
    End Function

    ''' <summary>The folder holding Zeiterfassung.sln, found upwards from the test assembly.</summary>
    Public Shared Function RepositoryRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing
            If File.Exists(Path.Combine(dir.FullName, "Zeiterfassung.sln")) Then Return dir.FullName
            dir = dir.Parent
        End While
        Throw New InvalidOperationException("Zeiterfassung.sln not found above " & AppDomain.CurrentDomain.BaseDirectory)
    End Function

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim p As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return p
    End Function

    Private Shared Function Accepts(p As Integer) As Boolean
        Try
            Using client As New TcpClient()
                client.Connect(IPAddress.Loopback, p)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

End Class

<CollectionDefinition(NameOf(AbsenceDatabase), DisableParallelization:=True)>
Public Class AbsenceDatabase
    Implements ICollectionFixture(Of AbsenceDatabaseFixture)
End Class

''' <summary>
''' The ERROR entries the application log (EvroLor.Utils AppLogManager: Log/AppLog-date.txt beside
''' the test assembly) receives while an action runs, and the entries of a column a reader missed
''' (SafeReaders logs "Missing value: column"). Many managers catch a failed query and only log it;
''' this shows them.
''' </summary>
Public Module LogErrors

    Private ReadOnly Property LogFolder As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
        End Get
    End Property

    Public Function During(action As Action) As List(Of String)
        Dim before As Dictionary(Of String, Long) = Mark()
        action()
        Return Since(before)
    End Function

    ''' <summary>Where the log files end now.</summary>
    Public Function Mark() As Dictionary(Of String, Long)
        Dim result As New Dictionary(Of String, Long)
        If Directory.Exists(LogFolder) Then
            For Each f In New DirectoryInfo(LogFolder).GetFiles("*.txt")
                result(f.FullName) = f.Length
            Next
        End If
        Return result
    End Function

    ''' <summary>The error entries written after the mark.</summary>
    Public Function Since(before As Dictionary(Of String, Long)) As List(Of String)
        Dim errors As New List(Of String)
        For Each pair In Mark()
            Dim start As Long = 0
            before.TryGetValue(pair.Key, start)
            If pair.Value <= start Then Continue For
            Using stream As New FileStream(pair.Key, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                stream.Position = start
                Using reader As New StreamReader(stream, Encoding.UTF8)
                    Dim entry As StringBuilder = Nothing
                    Dim line As String = reader.ReadLine()
                    While line IsNot Nothing
                        ' An entry starts with its time stamp; the lines after it (stack traces) belong to it.
                        If line.Length > 24 AndAlso line(4) = "-"c AndAlso line(23) = ";"c Then
                            If entry IsNot Nothing Then errors.Add(entry.ToString())
                            Dim rest As String = line.Substring(24)
                            entry = If(rest.StartsWith("ERROR;") OrElse rest.Contains("Missing value"), New StringBuilder(line), Nothing)
                        ElseIf entry IsNot Nothing Then
                            entry.AppendLine().Append(line)
                        End If
                        line = reader.ReadLine()
                    End While
                    If entry IsNot Nothing Then errors.Add(entry.ToString())
                End Using
            End Using
        Next
        Return errors
    End Function

End Module
