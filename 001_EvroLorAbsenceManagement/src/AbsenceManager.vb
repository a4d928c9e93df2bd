' Part of the AbsenceManager class. It holds per-session state: logged and represented user,
' language, licence flags, and calendar-entry and holiday caches with change timestamps. It also
' holds a few shared values, such as the licence and the most recently created instance. The
' constructor sets the language, sets up the database connection through SetDatabaseConnection,
' creates an empty logged user and registers itself as the shared instance. TestConnection checks
' the connection by running a trivial query. CheckSQLServerVersion checks the connection string's
' server by reading its version. FirstUnLockedYear scans the calendar-entry years once and caches
' the first one that is not locked.
Imports EvroLor.Utils
Imports System.Globalization
Imports System.Reflection
Imports EvroLor.Utils.Html
Imports EvroLor.Utils.Data.BL
Imports EvroLor.UserManagement
Imports System.Data.Common
Imports System.Net.Mail
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports EvroLor.Utils.Data.DAL
Imports EvroLor.DataManagement

Partial Public Class AbsenceManager

    Public Stellvertreter As String = String.Empty

    ''' <summary>
    ''' Shared, so every AbsenceManager in the process sees the same licence details.
    ''' </summary>
    Public Shared License As New LicDetails

    Public Shared ExpiratioCount As Integer = 0
    Public Shared ExpiratioTime As TimeSpan = New TimeSpan()

    Public Event SendMail As SendMailEventHandler

    Public Event UpdateDbProgress As UpdateDbProgressEventHandler
    Dim MIN_ENTRY_DATE As DateTime = New DateTime(1900, 1, 1)
    Dim MAX_RETIREMENT_DATE As DateTime = New DateTime(2200, 1, 1)
    ''' <summary>
    ''' The value 30 is the same day count named in the comment on _zeitbegrenztesRueckblick.
    ''' </summary>
    Dim MAX_TAGE_RUECKBLICK As Integer = 30
    ''' <summary>
    ''' Every constructor call overwrites this, so it refers to the most recently created manager.
    ''' </summary>
    Private Shared _manager_instance As AbsenceManager
    Private _connection As DatabaseConnection
    Private _holidaysChanged As Boolean = True
    Private _holidays As DateListCollection = Nothing
    Private _lastCalendarDateID As ULong = 0
    Private _availableUnits As OrganisationalUnitList = New OrganisationalUnitList
    ''' <summary>
    ''' Calendar entries keyed by their ULong ID.
    ''' </summary>
    Private _calEntryCache As Dictionary(Of ULong, CalendarEntry) = New Dictionary(Of ULong, CalendarEntry)

    ''' <summary>
    ''' The constructor replaces this default with the creation time, while _lastChangeDateTimeCheck
    ''' keeps its default.
    ''' </summary>
    Private _lastChangeDateTime As Date = New DateTime(1980, 1, 1)

    Private _lastChangeDateTimeCheck As Date = New DateTime(1980, 1, 1)
    Private _changedCalEntryIDs As HashSet(Of ULong) = New HashSet(Of ULong)
    Private _depCalEntryCache As Dictionary(Of ULong, CalendarEntry) = New Dictionary(Of ULong, CalendarEntry)
    Private _depLastChangeDateTime As Date = New DateTime(1980, 1, 1)
    Private _depChangedCalEntryIDs As HashSet(Of ULong) = New HashSet(Of ULong)
    Private _projectCache As DateListCollection = New DateListCollection
    ''' <summary>
    ''' The constructor replaces this with Guid.NewGuid, so each instance gets its own session id.
    ''' </summary>
    Private _sessionGuid As Guid = New Guid()
    Private _loggedUser As AbsenceUser
    Private _representedUser As AbsenceUser
    Private _language As String
    Private _authOrgUnits As OrganisationalUnitList = New OrganisationalUnitList
    Private _representedOrgUnits As OrganisationalUnitList = New OrganisationalUnitList
    Private meinOrgUnit As AbsenceOrganisationalUnit
    'Darf die Person mit der gegebenen Lizenz welche Module verwenden?
    Private _enabledModules As List(Of String) = New List(Of String)
    'Darf der Benutzer dieser Lizenz mehr vergangene Zeiten als 30 Tage sehen?
    Private _zeitbegrenztesRueckblick As Boolean = False
    Private _zeitgrenzeRueckblick As Date = Date.MinValue
    'Dürfen Halbtage wählbar dargestellt werden, oder wird hierfür "8 Stunden bezahlen" aufgebrummt?
    Private _halbtageErlaubt As Boolean = False
    Private _isWebZETyp As Boolean = False
    'Ist diese Instanz Teil einer personalisierten Lizenz?
    Public PersonalLizenz As Boolean = False
    'Muss historische Arbeitszeiten gepflegt werden?
    Public _historischeArbeitszeitenLizenz As Boolean = False
    'Wurde das Programm "geschliffen"
    Public IsNeedShutdownApplication As Boolean = False
    'Ist Benutzer Assistent in der Org/Unit?
    Public LoggedUserIsAssistentInUnitIds As List(Of Integer) = New List(Of Integer)
    'Ist Benutzer Leiter in der Org/Unit?
    Public LoggedUserIsLeaderInUnitIds As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' The value 1900 marks the year as not yet computed for FirstUnLockedYear.
    ''' </summary>
    Private _firstUnLockedYear As Integer = 1900

    'list for saving last Action information 
    Private _lastActionInfo As List(Of ActionMessageEX) = New List(Of ActionMessageEX)

    ''' <summary>
    ''' Parameterised insert: the six values are supplied through the @-parameters rather than
    ''' concatenated into the text.
    ''' </summary>
    Private Const SQL_INSERT_LOG As String = "INSERT INTO TimeLog (kontextID ,kontextTypID ,kategorieID ,content ,erstelltUserID ,erstelltAm) VALUES (@kontextID, @kontextTypID, @kategorieID, @content, @erstelltUserID, @erstelltAm)"

    Public ReadOnly Property FirstUnLockedYear As Integer
        Get
            ' Computes only while the 1900 marker is still set; once a year is found, it is cached
            ' for the life of the instance.
            If _firstUnLockedYear = 1900 Then
                Dim years As SortedSet(Of Integer) = GetCalendarEntriesYearsList()
                ' SortedSet enumerates in ascending order, so the earliest unlocked year wins.
                ' With years 2021, 2022 and 2023 and only 2021 locked, the result is 2022. If the
                ' set is empty or every year is locked, 1900 is returned and the scan repeats on
                ' the next access.
                For Each year As Integer In years
                    If Not IsLockedYear(year) Then
                        _firstUnLockedYear = year
                        Exit For
                    End If
                Next
            End If
            Return _firstUnLockedYear
        End Get
    End Property

    Public Sub TestConnection()
        Try
            ' A trivial query that only proves the connection can execute commands.
            _connection.ThreadSafeQueryCommand("SELECT 1 AS Test", True)
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.Unknown)
            ' Throw without an argument rethrows after logging and keeps the original stack trace.
            Throw
        End Try

    End Sub

    Public Function TestMsgBox() As Boolean
        Dim caption As String = "MsgBox Test"
        MsgBox("MsgBox Test", MsgBoxStyle.Exclamation, caption)
        ' Returns True once the message box is dismissed.
        Return True
    End Function
    ''' <summary>
    ''' Prüft das Datenbankupdate
    ''' </summary>
    ''' <returns>Bedingung true, alles ok</returns>
    Private Function CheckSQLServerVersion() As Boolean

        Dim returnValue As Boolean = True

        ' A separate SqlClient connection is opened only to read ServerVersion and is closed right
        ' after.
        Dim con1 As New System.Data.SqlClient.SqlConnection(_connection.ConnectionString)
        con1.Open()

        Dim version1 = con1.ServerVersion
        con1.Close()

        ' ServerVersion has the form major.minor.build, so "10.50.1600" splits into 10, 50 and
        ' 1600. A string with fewer than three parts makes the indexing below throw.
        Dim Split3() As String = version1.Split(".".ToCharArray(), StringSplitOptions.None)
        Dim version1_0 = Convert.ToInt32(Split3(0))
        Dim version1_1 = Convert.ToInt32(Split3(1))
        Dim version1_2 = Convert.ToInt32(Split3(2))


        Dim sqlVersionGreaterEquals2008R2 As Integer = 10
        Dim sqlVersionGreaterEquals2008R2a As Integer = 50
        Dim sqlVersionGreaterEquals2008R2b As Integer = 2500

        ' AndAlso binds tighter than OrElse, so the check fails when major < 10, or major is 10
        ' with minor < 50, or the version is 10.50 with build < 2500. For example, 10.50.1600
        ' fails on the third clause, while 11.0.2100 passes because major is above 10.
        If version1_0 < sqlVersionGreaterEquals2008R2 OrElse
           version1_0 = sqlVersionGreaterEquals2008R2 AndAlso version1_1 < sqlVersionGreaterEquals2008R2a OrElse
           version1_0 = sqlVersionGreaterEquals2008R2 AndAlso version1_1 = sqlVersionGreaterEquals2008R2a AndAlso version1_2 < sqlVersionGreaterEquals2008R2b _
            Then

            Dim Message As String = "Das benötigte Datenbank-Update funktioniert leider nicht" & Environment.NewLine &
                                    "Ihre SQL-Server-Version ist " & version1 & Environment.NewLine &
                                    "Benötigt wird mind. SQL-Server-Version 2008 R2 (10.5.4000)" & Environment.NewLine &
                                    "Bitte sprechen Sie mit Ihrem Administrator"

            Dim Caption As String = "SQL Server Version"

            MsgBox(Message, MsgBoxStyle.Exclamation, Caption)

            ' The user has already seen the message, so callers get False rather than an
            ' exception.
            returnValue = False

        End If

        Return returnValue

    End Function

#Region "CalEntryOfLoggedUser"


    ''' <summary>
    ''' The logged user's cached entries, kept together with a time stamp and the nullable start and
    ''' end of the cached range.
    ''' </summary>
    Public CalEntryOfLoggedUserCache As New List(Of CalendarEntry)

    Public CalEntryOfLoggedUserTimeStamp As Date?

    Public startCacheOfLogged As Date?
    Public endCacheOfLogged As Date?

#End Region

#Region "GetCalendarEntriesYearsList"

    Private _loggedUserForCache As AbsenceUser = Nothing
    Public GetVacationYearStatisticsForUserWithIDReturnNotNull As Boolean

#End Region

#Region "SQLQuery"


#Region "Zeitmessung"

    ''' <summary>
    ''' Accumulators for timing measurements.
    ''' </summary>
    Dim t1 As New TimeSpan(0)
    Dim t2 As New TimeSpan(0)
    Dim count As Integer = 0

#End Region

#End Region

#Region "Uberarbeitung CalendarDays"

#Region "Constructor"

    Private UMWebFromVisible As Nullable(Of DateTime) = Nothing

    Private _DetailsId As ULong

    ''' <summary>
    ''' Creating a new AbsenceManager instance
    ''' </summary>
    ''' <param name="db_engine"></param>
    ''' <param name="connStr"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal db_engine As DataManagement.DbEngine, connStr As String)

        ' A process-wide counter, incremented once for each manager constructed.
        EvroLor.Utils.Data.BL.UtilsGlobalCache.amInstancesCounter += 1

        _sessionGuid = Guid.NewGuid()
        ' Keeps only the two-letter language part, for example "de-DE" becomes "de"; the
        ' invariant culture (a machine without a language set) gives "iv".
        _language = CultureInfo.CurrentCulture.TwoLetterISOLanguageName
        ' Copies the language into Contect so it matches this instance.
        Contect.Language = _language

        SetDatabaseConnection(db_engine, connStr)
        LoggedUser = New AbsenceUser()
        _manager_instance = Me

        ' Both change timestamps are set to the creation time, replacing the field defaults.
        _depLastChangeDateTime = Date.Now
        _lastChangeDateTime = Date.Now

    End Sub


#Region "Data Management"

#End Region

#End Region

#End Region

End Class
