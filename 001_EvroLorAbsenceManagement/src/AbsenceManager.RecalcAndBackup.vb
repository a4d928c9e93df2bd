' Handles the background upkeep around vacation-deducting absences: recalculating them, backing up
' the database beforehand, locking old years and applying a one-off schema and data correction.
' NeuCalc_DoWork runs the main sequence. It backs up through DBBackup and BackupDataBase, then
' signs in with the admin password. It collects entries whose recalculated charge differs from the
' stored one, saves and logs each of them, and then rewrites carried-over leave per user and year.
' Progress goes out through UpdateDbProgress in separate phases, each restarting at zero with its
' own total. Lock state per year is read and written through IsLockedYear and SetYearLock.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Reflection
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Partial Public Class AbsenceManager

#Region "Custom Events"

#End Region

#Region "Recalc"
    ''' <summary>
    ''' Adds the four audit parameters to an insert command, using the logged user as both creator
    ''' and last changer and one shared timestamp for both dates. When no user is logged in it
    ''' returns before adding anything, so the command then carries none of these parameters.
    ''' </summary>
    Private Sub AddTrackingDataInsert(command As SqlCommand)
        Dim _user = LoggedUser
        If _user Is Nothing Then Exit Sub
        Dim insID As ULong = _user.ID
        Dim changeID As ULong = _user.ID
        Dim insDate As DateTime = DateTime.Now

        Dim paramInsertID As SqlParameter = command.Parameters.Add("@ERSTELLT_USER_ID", SqlDbType.BigInt)
        Dim paramInsertDate As SqlParameter = command.Parameters.Add("@ERSTELLT_DATUM", SqlDbType.DateTime)
        Dim paramChangeID As SqlParameter = command.Parameters.Add("@GEAENDERT_USER_ID", SqlDbType.BigInt)
        Dim paramChangeDate As SqlParameter = command.Parameters.Add("@GEAENDERT_DATUM", SqlDbType.DateTime)

        paramInsertID.Value = insID
        paramInsertDate.Value = insDate
        paramChangeID.Value = changeID
        paramChangeDate.Value = insDate
    End Sub

    ''' <summary>
    ''' Alle Jahre die < (aktuelle Jahr -1) sind, wird gesperrt! 
    ''' </summary>
    ''' @since 4.0.417
    Private Sub JahreDavorSperren()

        ' Locks every year with calendar entries that is at least two years old. With current year
        ' Y, years up to Y-2 are locked while Y-1 and Y stay open, and years that are already
        ' locked are left alone and not logged again.
        Dim allYearsList = GetCalendarEntriesYearsList()

        For Each yearRange In allYearsList
            If yearRange <= DateTime.Now.Year - 2 Then
                If Not IsLockedYear(yearRange) Then
                    SetYearLock(yearRange, True)
                    AppLogManager.Info("Jahr " & yearRange & " gesperrt!")
                End If
            End If
        Next

        If SetYearLock(1899, True) Then
            AppLogManager.Info("Jahr 1899 gesperrt!...???")
        End If

    End Sub

    ''' <summary>
    ''' Runs the full recalculation in three phases, each with its own progress range: collect
    ''' changed entries, save and log them, then rewrite carried-over leave per user and year. If
    ''' AlleJahreVerarbeiten is False, only the previous and current year are recalculated. Manuell
    ''' only changes the wording of the start and end log lines.
    ''' </summary>
    Public Sub NeuCalc_DoWork(AlleJahreVerarbeiten As Boolean, Optional Manuell As Boolean = False)

        Dim Jahre_Sperren As Boolean = False
        Dim comment As String = ""

        ' A failed backup is only logged; the recalculation still goes ahead without one.
        Try
            DBBackup()
        Catch ex As Exception
            AppLogManager.Error(ex, "Backup der Datenbank vor Neukalkulation der Abwesenheiten mit Urlaubsabzug war nicht erfolgreich und wurde abgebrochen...")
        End Try

        ' Signs in as user 0 with the admin password so that the saves and log entries below run
        ' under that account.
        AuthenticateUser(0, GetAdminPassword(), comment, False, False, False)
        comment = If(Manuell, "Manuelle", "Automatische") & " Neukalkulation der Abwesenheiten mit Urlaubsabzug gestartet. " & " / Version: " & Assembly.GetExecutingAssembly().GetName().Version.ToString() & " / " & DateTime.Now.ToLongTimeString()
        AddLog(comment, 0, LogKontextTyp.APP, LogKategorie.BACKUP)

        Dim changedReviews As New List(Of ReviewEntry)
        Dim yearsList As New List(Of Integer)()
        Dim yearsNotLockedList As New List(Of Integer)()
        Dim yearsLockedList As New List(Of Integer)()

        Dim allYearsList = GetCalendarEntriesYearsList()

        ' Every year with entries lands in exactly one of the locked or not-locked lists, so their
        ' combined count is the phase total. yearsList is the subset that is actually
        ' recalculated.
        For Each yearRange In allYearsList
            If AlleJahreVerarbeiten Then
                yearsList.Add(yearRange)
            Else
                If yearRange >= DateTime.Now.Year - 1 Then
                    yearsList.Add(yearRange)
                End If
            End If
            If Not IsLockedYear(yearRange) Then
                yearsNotLockedList.Add(yearRange)
            Else
                yearsLockedList.Add(yearRange)
            End If
        Next

        Dim userList As List(Of AbsenceUser) = GetUserList(2, 0)
        Dim cntEntries As Integer = 0
        Dim sumCountEntries As Integer = 0
        Dim cntYears As Integer = 0
        Dim sumYears As Integer = yearsNotLockedList.Count + yearsLockedList.Count
        ' Sends progress roughly every 1% of the total. With 250 years, 250/100 = 2.5 and
        ' Convert.ToInt32 rounds to 2, so every second year reports. With 50 years the Max keeps
        ' the step at 1, which also avoids Mod by zero.
        Dim pbUpdateAfter As Integer = Convert.ToInt32(Math.Max(1.0, sumYears / 100.0))
        RaiseEvent UpdateDbProgress(0, sumYears)

        If Jahre_Sperren = True Then
            For Each year In yearsLockedList

                If Not yearsList.Contains(year) Then
                    cntYears += 1
                    If cntYears Mod pbUpdateAfter = 0 Then RaiseEvent UpdateDbProgress(cntYears, sumYears)
                    Continue For
                Else
                    SetYearLock(year, False)
                End If

                Dim start As DateTime = New DateTime(year, 1, 1)
                Dim eEnd As DateTime = New DateTime(year, 12, 31)
                Dim calendarReviewEntries As CalendarEntryList = GetCalendarEntriesOfUsers(userList, start, eEnd, False, True, True, False, False)
                sumCountEntries += calendarReviewEntries.Count

                For Each entry As CalendarEntry In calendarReviewEntries


                    Dim old = entry.ShallowClone()
                    Dim newEntry As New CalendarEntry
                    newEntry = entry.ShallowClone()
                    newEntry.EntryDays = EntryDaysCalculate(newEntry)

                    Dim valueNEW As Decimal = newEntry.TotalChargeValueInDays
                    Dim valueOLD As Decimal = old.TotalChargeValueInDays
                    Dim differenceValueDays As Boolean = (valueNEW <> valueOLD)

                    If (old.ActualStatus = "PLAN" Or old.ActualStatus = "APPLICATION" Or old.ActualStatus = "APPROVAL" Or old.ActualStatus = "DEPUTYAPPROVAL") AndAlso old.Type.CalClass = "LEAVESUB_ABSENCE" Then
                        If differenceValueDays Then
                            Dim re As New ReviewEntry
                            re.ID = old.ID
                            re.CalEntry = old
                            re.Start = old.EntryStart
                            re.Ende = old.EntryEnd
                            re.FuerNeuberechnungSelektiert = False
                            re.Mitarbeiter = old.User.GetFormattedName(True)
                            re.UrlaubsabzugNeu = valueNEW
                            re.UrlaubsabzugAlt = valueOLD
                            re.Status = old.ActualStatusString
                            changedReviews.Add(re)

                        End If
                    End If

                Next

                'Fortschritt aktualisieren
                cntYears += 1
                If cntYears Mod pbUpdateAfter = 0 Then RaiseEvent UpdateDbProgress(cntYears, sumYears)
            Next
        End If

        ' Years outside yearsList are skipped, but they still advance the counter so the progress
        ' bar reaches its total.
        For Each year In yearsNotLockedList

            If Not yearsList.Contains(year) Then
                cntYears += 1
                If cntYears Mod pbUpdateAfter = 0 Then RaiseEvent UpdateDbProgress(cntYears, sumYears)
                Continue For
            End If

            Dim start As DateTime = New DateTime(year, 1, 1)
            Dim eEnd As DateTime = New DateTime(year, 12, 31)
            ' The entries are fetched for the calendar year. An entry crossing a year boundary can
            ' come back for both years; the EntryStart check below counts it only in its starting
            ' year.
            Dim calendarReviewEntries As CalendarEntryList = GetCalendarEntriesOfUsers(userList, start, eEnd, False, True, True, False, False)
            sumCountEntries += calendarReviewEntries.Count

            For Each entry As CalendarEntry In calendarReviewEntries
                ' Both copies come from the same entry, but only newEntry gets EntryDays
                ' reassigned. old therefore keeps the stored day values, and comparing their
                ' TotalChargeValueInDays shows whether recalculation changes the vacation charge.
                Dim old = entry.ShallowClone()
                Dim newEntry As New CalendarEntry
                newEntry = entry.ShallowClone()
                newEntry.EntryDays = EntryDaysCalculate(newEntry)

                Dim valueNEW As Decimal = newEntry.TotalChargeValueInDays
                Dim valueOLD As Decimal = old.TotalChargeValueInDays
                Dim differenceValueDays As Boolean = (valueNEW <> valueOLD)

                If old.EntryStart.Year = year Then
                    ' Only open or pending statuses (plan, application, approval, deputy approval)
                    ' of absences in class LEAVESUB_ABSENCE become review entries, and only when
                    ' the charge changed. For example, a stored charge of 2.5 that recalculates to
                    ' 2 is collected; an unchanged one is not.
                    If (old.ActualStatus = "PLAN" Or old.ActualStatus = "APPLICATION" Or old.ActualStatus = "APPROVAL" Or old.ActualStatus = "DEPUTYAPPROVAL") AndAlso old.Type.CalClass = "LEAVESUB_ABSENCE" Then
                        If differenceValueDays Then
                            Dim re As New ReviewEntry
                            re.ID = old.ID
                            ' The review stores old, the copy whose EntryDays were not
                            ' recalculated, together with both charge values for the log line.
                            re.CalEntry = old
                            re.Start = old.EntryStart
                            re.Ende = old.EntryEnd
                            re.FuerNeuberechnungSelektiert = False
                            re.Mitarbeiter = old.User.GetFormattedName(True)
                            re.UrlaubsabzugNeu = valueNEW
                            re.UrlaubsabzugAlt = valueOLD
                            re.Status = old.ActualStatusString
                            changedReviews.Add(re)
                        End If
                    End If
                End If
            Next

            'Fortschritt aktualisieren
            cntYears += 1
            If cntYears Mod pbUpdateAfter = 0 Then RaiseEvent UpdateDbProgress(cntYears, sumYears)
        Next
        RaiseEvent UpdateDbProgress(sumYears, sumYears)

        ' The second phase reuses the counters: its total is the number of collected changes, and
        ' the progress step is recomputed for it.
        sumYears = changedReviews.Count
        cntYears = 0
        pbUpdateAfter = Convert.ToInt32(Math.Max(1.0, sumYears / 100.0))
        RaiseEvent UpdateDbProgress(0, sumYears)
        Dim entryCNT As Integer = 0
        For Each review In changedReviews
            entryCNT += 1
            If review.CalEntry IsNot Nothing Then
                ' Each collected entry is passed to SetCalendarEntry with the RECALCULATION
                ' marker. A log line for the entry's ID follows, showing the old and new charge as
                ' absolute values.
                SetCalendarEntry(review.CalEntry, "RECALCULATION", False, "", False, "", Nothing, False, False, Nothing, True)
                ' A single-day absence is written as "am <date>", otherwise as a "zw. <start> und
                ' <end>" range.
                Dim von_bis As String = If(Not review.Start = review.Ende(), "zw. " & review.Start.ToShortDateString() & " und " & review.Ende.ToShortDateString(), "am " & review.Start.ToShortDateString())
                comment = review.Mitarbeiter & " - Korrektur der Abwesenheit mit Urlaubsabzug " & von_bis & ". Alt: " + Math.Abs(review.UrlaubsabzugAlt).ToString() & " Neu: " + Math.Abs(review.UrlaubsabzugNeu).ToString() & " Status: " & review.Status
                AddLog(comment, review.CalEntry.ID, LogKontextTyp.ABSENCE, LogKategorie.INFO)
            End If
            'Fortschritt aktualisieren
            cntYears += 1
            If cntYears Mod pbUpdateAfter = 0 Then RaiseEvent UpdateDbProgress(cntYears, sumYears)
        Next
        RaiseEvent UpdateDbProgress(sumYears, sumYears)

        ' The third phase counts progress per user. The user list is fetched again here, after the
        ' entries have been saved.
        Dim userList2 As List(Of AbsenceUser) = GetUserList(2, 0)
        sumYears = userList2.Count
        cntYears = 0
        pbUpdateAfter = Convert.ToInt32(Math.Max(1.0, sumYears / 100.0))
        RaiseEvent UpdateDbProgress(0, sumYears)

        ' sortierte Liste von yearsLockedList + yearsNotLockedList
        Dim recalcYears As New List(Of Integer)
        recalcYears.AddRange(yearsLockedList)
        recalcYears.AddRange(yearsNotLockedList)

        ' Sorting ascending makes each user's years run oldest first, so a year's carried-over
        ' value is written before the next year's value is calculated.
        recalcYears.Sort()

        Dim calculatedCarriedLeave As Decimal = 0
        For Each user As AbsenceUser In userList2 ' liste von User

            For Each year In recalcYears
                ' Years whose carried-over leave was modified are kept as they are; all others get
                ' the calculated value written back.
                If Not IsCarriedLeaveModfied(user, year) Then
                    calculatedCarriedLeave = GetCalculatedCarriedLeaveIntoYear(user.ID, year)
                    SetCarriedLeaveFromPrevYear(user.ID, year, calculatedCarriedLeave, False)
                End If
            Next


            'Fortschritt aktualisieren
            cntYears += 1
            If cntYears Mod pbUpdateAfter = 0 Then RaiseEvent UpdateDbProgress(cntYears, sumYears)
        Next
        RaiseEvent UpdateDbProgress(sumYears, sumYears)

        comment = If(Manuell, "Manuelle", "Automatische") & " Neukalkulation der Abwesenheiten mit Urlaubsabzug beendet. " & " / Version: " & Assembly.GetExecutingAssembly().GetName().Version.ToString() & " / " & DateTime.Now.ToLongTimeString()
        AddLog(comment, 0, LogKontextTyp.APP, LogKategorie.INFO)


        ' Wiederherstellen des Sperrzustands, die vorher eigestellt sind alle Jahre gesperrte 
        If Jahre_Sperren = True Then
            For Each jahr In yearsLockedList
                SetYearLock(jahr, True)
            Next
        End If

    End Sub

    Public Sub DBBackup()

        ' Quotes are stripped so the SMO connection and the catalog lookup both work on the plain
        ' key=value string.
        Dim szConnString As String = Connection.ConnectionString.Replace("""", "")

        Dim arrConParams() As String
        arrConParams = Split(szConnString, ";")

        Dim srvConnection As ServerConnection
        Dim srv As Server
        Dim db As Database
        srvConnection = New ServerConnection(New SqlConnection(szConnString))
        Try
            srv = New Server(srvConnection)

            Dim dbName As String = String.Empty
            ' The database name is taken from the first segment containing "Catalog", such as
            ' "Initial Catalog=Abs", which yields "Abs" after the "=". The segment is split only
            ' on "=", and its second part is trimmed.
            For Each p As String In arrConParams
                If p.Contains("Catalog") Then
                    dbName = p.Split(New [Char]() {"="c})(1).Trim()
                    Exit For
                End If
            Next
            db = New Database()
            db = srv.Databases(dbName)

            AppLogManager.Info("Automatischer Backup der Datenbank " & dbName & " im Ordner '" & srv.BackupDirectory & "' wird durchgeführt ...")

            ' Any failure here propagates to the caller after the Finally has closed the
            ' connection. NeuCalc_DoWork catches and logs it.
            BackupDataBase(srv, db)

            AppLogManager.Info("... Backup der Datenbank " & dbName & " erstellt ...")
        Finally
            ' The connection is disconnected and its SqlConnection disposed whether the backup
            ' succeeded or not.
            srvConnection.Disconnect()
            srvConnection.SqlConnectionObject.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' BackupDataBase - Backup database in separate/own file
    ''' </summary>
    ''' <param name="srv"></param>
    ''' <param name="db"></param>
    ''' <remarks></remarks>
    Private Sub BackupDataBase(ByVal srv As Server, ByVal db As Database)

        Dim dbRecoveryModel = db.DatabaseOptions.RecoveryModel

        'Das Backup Objekt initialisieren
        Dim dbBackup As New Backup
        ' Sets up a full, non-incremental database backup whose set name and description carry the
        ' database name.
        dbBackup.Action = BackupActionType.Database
        dbBackup.Database = db.Name
        dbBackup.BackupSetDescription = "Full backup of " + db.Name
        dbBackup.BackupSetName = db.Name
        'Backup Device angeben
        Dim dbBackupFile = New BackupDeviceItem(db.Name & "-" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".bak", DeviceType.File)
        dbBackup.Devices.Add(dbBackupFile)

        dbBackup.Incremental = False
        ' Initialize overwrites any existing backup sets on the device, and RetainDays 0 sets no
        ' expiry on the written set.
        dbBackup.Initialize = True
        dbBackup.RetainDays = 0
        dbBackup.LogTruncation = BackupTruncateLogType.TruncateOnly
        dbBackup.SqlBackup(srv)
    End Sub

    Private Sub NeuCalc_RunWorkerCompleted()
        Dim succes As Boolean
        ' Writes "1" into global parameter CALCULATE_METHOD_MIGRATION_OVER.
        succes = SetGlobalParameter("CALCULATE_METHOD_MIGRATION_OVER", "1")
    End Sub

    Public Function GetRecalcChanges() As String
        Dim returnText As String = String.Empty
        Dim qGetAdminPassword As String = String.Empty
        Dim Cryptor As New Cryptor

        ' Only MSSQL has a query here; any other engine throws NotImplementedException before the
        ' database is touched.
        Select Case _connection.Engine
            Case DbEngine.MSSQL
                qGetAdminPassword = My.Resources.MSSQL_GetAdminPassword
            Case DbEngine.MySQL
                Throw New NotImplementedException
            Case Else
                Throw New NotImplementedException
        End Select

        Dim drAdminPW = _connection.ThreadSafeQueryCommand(qGetAdminPassword, True).CreateDataReader
        ' Each row overwrites returnText, so the decrypted loginPassword of the last row read is
        ' returned. If the query returns no rows, the result is an empty string.
        While drAdminPW.Read
            returnText = Cryptor.Decrypt(SafeReaders.GetValueAsString(drAdminPW, "loginPassword"))
        End While
        drAdminPW.Close()
        Return returnText
    End Function

    ''' <summary>
    ''' Korrektur der Falschen Ersterfassung der Abwesenheiten für die der Tagesmultiplikator = 5 
    ''' wurde aufgrund der Anpassung des Codes zum tagesmultiplikator = 0.5 geändert werden. 
    ''' geändert worden waren.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <since>4.0.414</since>
    Private Sub ConvertDayMultiplier5ToZero5()

        Try
            ' Adds a CorrectionInfo column, defaulting to 0, to each table that exists and does
            ' not have one yet. This lets the marking updates below run on older schemas.
            If DatabaseTableExists("CalendarEntry") AndAlso Not DatabaseColumnExists("CalendarEntry", "CorrectionInfo") Then
                Dim qString = "ALTER TABLE [dbo].[CalendarEntry] ADD [CorrectionInfo] int NOT NULL DEFAULT (0)"
                _connection.ThreadSafeQueryCommand(qString, True)
            End If

            If DatabaseTableExists("Calculation") Then
                If Not DatabaseColumnExists("Calculation", "CorrectionInfo") Then
                    Dim qString = "ALTER TABLE [dbo].[Calculation] ADD [CorrectionInfo] int NOT NULL DEFAULT (0)"
                    _connection.ThreadSafeQueryCommand(qString, True)
                End If
                If DatabaseColumnExists("Calculation", "dayMultiplier") Then
                    ' Only rows with a multiplier of exactly 5 on or after the cutoff in the query
                    ' are changed. They become 0.5 and are marked with CorrectionInfo 11. Rows
                    ' already changed no longer match, so running this again leaves them
                    ' untouched.
                    Dim queryString As String = "UPDATE [dbo].[Calculation] SET [dayMultiplier] = 0.5, [CorrectionInfo] = 11 WHERE dayMultiplier = 5 AND dayDate >= Convert(datetime,'2018-01-01')"
                    _connection.ThreadSafeQueryCommand(queryString, True)
                End If
                ' The same correction is applied to dayMultiplierNeu, but only where that column
                ' exists.
                If DatabaseColumnExists("Calculation", "dayMultiplierNeu") Then
                    Dim queryString As String = "UPDATE [dbo].[Calculation] SET [dayMultiplierNeu] = 0.5, [CorrectionInfo] = 11 WHERE dayMultiplierNeu = 5 AND dayDate >= Convert(datetime,'2018-01-01')"
                    _connection.ThreadSafeQueryCommand(queryString, True)
                End If
            End If

        Catch ex As Exception
            ' Errors are logged with the running assembly version and not rethrown. Once one step
            ' throws, the steps after it in the Try are skipped for this run.
            AppLogManager.Error(ex, String.Format("Correct wrong day multiplier (5 to 0.5) (version {0})", Assembly.GetExecutingAssembly.GetName.Version.ToString))
        End Try

    End Sub


#End Region

End Class
