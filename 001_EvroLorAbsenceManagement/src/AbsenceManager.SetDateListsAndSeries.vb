#Region "Imports"

Imports System.Data.SqlClient
Imports EvroLor.AbsenceManagement.Constants
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports Zeiterfassung.DataAccess
Imports System.Data.Common
Imports EvroLor.Utils.Exceptions
Imports System.Runtime.InteropServices

Imports System.Globalization

#End Region ' Imports

Partial Public Class AbsenceManager

#Region "private attributes"

#End Region

#Region "public functions"

#Region "read datelists"

#End Region ' read datelists

#Region "write datelists"

    ''' <summary>
    ''' Saves a whole date list in one statement. It joins the list's users and each of its dates'
    ''' fields into strings separated by semicolons, puts them into the MSSQL_SetDateList resource
    ''' template, runs it and reads back the dateListID. After that it caches the list through
    ''' DateListManager. It returns 0 if the query fails or returns no rows; failures are logged and
    ''' not rethrown. Any engine other than MSSQL throws NotImplementedException before the database
    ''' is touched.
    ''' </summary>
    Public Function SetDateList(dl As Datelist) As Integer

        Dim result As Integer = 0
        Dim sql As String = String.Empty
        Dim reader As DataTableReader = Nothing

        Dim userIDList As String = String.Empty
        Dim CalendarDateDateList As String = String.Empty
        Dim CalendarDateNameList As String = String.Empty
        Dim CalendarDateTypeList As String = String.Empty
        Dim calendarDateOffSetList As String = String.Empty
        Dim CalendarDateSWD1List As String = String.Empty
        Dim CalendarDateOffSetSWD1List As String = String.Empty
        Dim CalendarDateSWD2List As String = String.Empty
        Dim CalendarDateOffSetSWD2List As String = String.Empty
        Dim CalendarWeekOffSetList As String = String.Empty
        Dim ComplexMonthList As String = String.Empty
        Dim relatedDateList As String = String.Empty
        Dim actualVacationSubtractionList As String = String.Empty
        ' Stays 0 when the list has no parent, so a top-level list sends 0 as its parent ID.
        Dim parentDateListId As Integer = 0
        Dim listIndex As Integer

        If dl.Parent IsNot Nothing Then
            parentDateListId = dl.Parent.DateListID
        End If

        'create lists with values
        For listIndex = 0 To dl.UserList.Count - 1
            ' Every user except the last gets a trailing ";". IDs 4, 7 and 9 give "4;7;9", and an
            ' empty UserList gives an empty string.
            If listIndex < dl.UserList.Count - 1 Then
                userIDList &= dl.UserList(listIndex).ID & ";"
            Else
                userIDList &= dl.UserList(listIndex).ID
            End If
        Next

        ' All twelve date strings grow in the same loop, so position n in each string describes
        ' the same CalendarDate and the statement can pair them up again. A new field has to be
        ' added to both branches below, or the lists fall out of step.
        For index = 0 To dl.Dates.Count - 1

            If index < dl.Dates.Count - 1 Then
                ' The "s" format gives the sortable pattern yyyy-MM-ddTHH:mm:ss whatever the
                ' current culture is, so the database receives one fixed date layout.
                CalendarDateDateList &= dl.Dates(index).DateValue.ToString("s") & ";"
                ' Single quotes are doubled because the formatted SQL puts the name inside a
                ' quoted string literal.
                CalendarDateNameList &= dl.Dates(index).Name.Replace("'", "''") & ";"
                CalendarDateTypeList &= dl.Dates(index).CalendarDateType & ";"
                calendarDateOffSetList &= dl.Dates(index).OffsetDays & ";"
                ' SwitchWeekDay1 is cast to Integer so the enum's numeric value is written rather
                ' than its name; SwitchWeekDay2 is handled the same way.
                CalendarDateSWD1List &= CInt(dl.Dates(index).SwitchWeekDay1) & ";"
                CalendarDateOffSetSWD1List &= dl.Dates(index).OffsetDaysSWD1 & ";"
                CalendarDateSWD2List &= CInt(dl.Dates(index).SwitchWeekDay2) & ";"
                CalendarDateOffSetSWD2List &= dl.Dates(index).OffsetDaysSWD2 & ";"
                CalendarWeekOffSetList &= dl.Dates(index).CalendarWeekOffset & ";"
                ComplexMonthList &= dl.Dates(index).ComplexMonth & ";"
                ' The ID is read for every date, so each date needs a non-Nothing
                ' RelatedCalendarDate; a date without one raises an exception here, outside the
                ' Try.
                relatedDateList &= dl.Dates(index).RelatedCalendarDate.ID & ";"
                ' The number is formatted with the current culture and then any comma becomes a
                ' dot. Under a culture that writes 0,5 this sends 0.5, so every value uses the dot
                ' separator.
                actualVacationSubtractionList &= dl.Dates(index).VacationSubtractionValue.ToString().Replace(",", ".") & ";"
            Else
                CalendarDateDateList &= dl.Dates(index).DateValue.ToString("s")
                CalendarDateNameList &= dl.Dates(index).Name.Replace("'", "''")
                CalendarDateTypeList &= dl.Dates(index).CalendarDateType
                calendarDateOffSetList &= dl.Dates(index).OffsetDays
                CalendarDateSWD1List &= CInt(dl.Dates(index).SwitchWeekDay1)
                CalendarDateOffSetSWD1List &= dl.Dates(index).OffsetDaysSWD1
                CalendarDateSWD2List &= CInt(dl.Dates(index).SwitchWeekDay2)
                CalendarDateOffSetSWD2List &= dl.Dates(index).OffsetDaysSWD2
                CalendarWeekOffSetList &= dl.Dates(index).CalendarWeekOffset
                ComplexMonthList &= dl.Dates(index).ComplexMonth
                relatedDateList &= dl.Dates(index).RelatedCalendarDate.ID
                actualVacationSubtractionList &= dl.Dates(index).VacationSubtractionValue.ToString().Replace(",", ".")
            End If

        Next

        ' Each engine branch only builds the SQL text. Running it happens below, so only MSSQL
        ' ever reaches the Try block.
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            ' A Nothing name is passed as Nothing, and String.Format renders that placeholder
            ' empty. A missing leader is passed as CType(Nothing, ULong), which is 0.
            Case DbEngine.MSSQL
                'store datelist itself into database
                sql = String.Format(My.Resources.MSSQL_SetDateList, dl.DateListID, If(dl.DateListName Is Nothing, Nothing, dl.DateListName.Replace("'", "''")), CInt(dl.DateListType), _
                                dl.ForeColor, dl.BackColor, userIDList, CalendarDateDateList, _
                                (If(dl.Leader Is Nothing, CType(Nothing, ULong), dl.Leader.ID)), CalendarDateNameList, _
                                CalendarDateTypeList, calendarDateOffSetList, _
                                CalendarDateSWD1List, CalendarDateOffSetSWD1List, CalendarDateSWD2List, _
                                CalendarDateOffSetSWD2List, CalendarWeekOffSetList, ComplexMonthList, relatedDateList, actualVacationSubtractionList, parentDateListId, dl.LaenderRegionCode)

            Case Else
                Throw New NotImplementedException
        End Select

        ' The reader is declared outside the Try so the Catch can close it if reading fails
        ' partway.
        Try
            'create datalist in db or modify it
            reader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader()

            'retrieve the id
            While reader.Read
                ' Each row overwrites result, so if several rows come back the last dateListID is
                ' returned.
                result = SafeReaders.GetValueAsIntegerOrError(reader, "dateListID")

                ' Only holiday lists raise _holidaysChanged. Saving project or vacation lists
                ' leaves that flag as it was.
                If dl.DateListType = DateListType.Holiday Then
                    _holidaysChanged = True
                End If
            End While

            ' The cache update below runs only after the query and the reading both succeed. Any
            ' exception jumps to the Catch, so a failed save never reaches DateListManager.
            reader.Close()

            'after store in DB, cache the datelist itself
            DateListManager.SetDateList(dl)

        Catch ex As Exception
            ' Logs a message chosen by list type and then logs the exception again without
            ' context. Nothing is rethrown, so the caller only sees the 0 result.
            If reader IsNot Nothing Then reader.Close()
            Select Case dl.DateListType
                Case DateListType.Project
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_SavingProject, dl.DateListName))
                Case DateListType.Holiday
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_SavingHolidayList, dl.DateListName))
                Case DateListType.Vacation
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_SavingVacationList, dl.DateListName))
                Case Else
                    AppLogManager.Error(ex, String.Format(My.Resources.ERR_SavingDateList, dl.DateListName))
            End Select
            AppLogManager.Error(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Upserts only the header of a holiday region: name, type, colours and parent. It sends no
    ''' users and no dates, unlike SetDateList. Any list that isn't a holiday list is rejected
    ''' before any SQL is built. It returns the dateListID from the reply, or 0 after a logged
    ''' failure.
    ''' </summary>
    Public Function SetRegionDateList(dl As Datelist) As Integer

        If Not dl.DateListType = DateListType.Holiday Then
            Throw New ArgumentException("Date list needs to be holiday region!")
        End If

        Dim result As Integer = 0
        Dim sql As String = String.Empty
        Dim reader As DataTableReader = Nothing

        Dim parentDateListId As Integer = 0

        If dl.Parent IsNot Nothing Then
            parentDateListId = dl.Parent.DateListID
        End If

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            ' Unlike SetDateList, which passes DateListID unchanged, a list whose ID is still 0 is
            ' sent as -1 here.
            Case DbEngine.MSSQL
                'store datelist itself into database
                sql = String.Format(My.Resources.MSSQL_UpsertRegionDateList,
                                    If(dl.DateListID = 0, -1, dl.DateListID), ' -1 is standard for not needed id
                                    If(dl.DateListName Is Nothing, Nothing, dl.DateListName.Replace("'", "''")),
                                    CInt(dl.DateListType),
                                    dl.ForeColor,
                                    dl.BackColor,
                                    parentDateListId)

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            'create datalist in db or modify it
            reader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader()

            'retrieve the id
            While reader.Read
                result = SafeReaders.GetValueAsIntegerOrError(reader, "dateListID")
                ' Any row that comes back marks holidays as changed, since every list that reaches
                ' this point is a holiday list.
                _holidaysChanged = True
            End While

            ' The reader is closed before caching, and DateListManager.SetRegionDateList runs only
            ' when no exception occurred.
            reader.Close()

            'after store in DB, cache the datelist itself
            DateListManager.SetRegionDateList(dl)

        Catch ex As Exception
            If reader IsNot Nothing Then reader.Close()
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_SavingHolidayList, dl.DateListName))
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Sets relatedCalendarDateID to 0, not to SQL NULL, for the given calendar date. It returns
    ''' True once the command runs without an exception; the number of affected rows is not checked,
    ''' so an unknown ID also gives True. DateListManager's cache is not updated here.
    ''' </summary>
    Public Function UpdateRelatedCalendarDateIdToNull(calendarDateID As ULong) As Boolean

        Dim sql As String
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                sql = String.Format("UPDATE CalendarDate SET relatedCalendarDateID = 0 WHERE calendarDateID = '{0}'", calendarDateID)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql)
            Return True

        Catch ex As Exception
            AppLogManager.Error(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Upserts one holiday of a region from a single CalendarDate and returns the calendarDateID
    ''' the statement reports. It returns 0 when the statement returns no rows or throws; a throw is
    ''' logged with the holiday's name. On success the cached region is refreshed with
    ''' DateListManager.CacheUpdate(cd, regionID).
    ''' </summary>
    Public Function SetRegionHoliday(cd As CalendarDate, regionID As Integer) As ULong

        Dim result As ULong = 0UL
        Dim sql As String = String.Empty
        Dim reader As DataTableReader = Nothing

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            ' The vacation subtraction value is formatted with InvariantCulture. That gives the
            ' same dot separator SetDateList reaches by replacing commas.
            Case DbEngine.MSSQL
                'store datelist itself into database
                sql = String.Format(My.Resources.MSSQL_UpsertRegionCalendarDate,
                                    cd.ID, ' when 0 insert else update
                                    cd.DateValue.ToString("s"),
                                    cd.Name.Replace("'", "''"),
                                    regionID,
                                    cd.CalendarDateType,
                                    cd.OffsetDays, ' standard 0
                                    CInt(cd.SwitchWeekDay1),
                                    cd.OffsetDaysSWD1, ' standard 0
                                    CInt(cd.SwitchWeekDay2),
                                    cd.OffsetDaysSWD2, ' standard 0
                                    cd.CalendarWeekOffset, ' standard 0
                                    cd.ComplexMonth, ' standard 0
                                    cd.RelatedCalendarDate.ID, ' standard 0
                                    cd.VacationSubtractionValue.ToString(CultureInfo.InvariantCulture))

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            'create datalist in db or modify it
            reader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader()

            'retrieve the id
            While reader.Read
                ' The ID is read as ULong here, while date list IDs above are read as Integer.
                result = SafeReaders.GetValueAsUlongOrError(reader, "calendarDateID")
                _holidaysChanged = True
            End While

            reader.Close()

            'after store in DB, cache the datelist itself
            DateListManager.CacheUpdate(cd, regionID)

        Catch ex As Exception
            If reader IsNot Nothing Then reader.Close()
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_SavingHolidayList, cd.Name))
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Deletes one calendar date through ChangeCommand rather than ThreadSafeQueryCommand. The
    ''' cached entry is dropped only after the delete succeeds. If the delete throws, the cache
    ''' stays untouched and the method returns False.
    ''' </summary>
    Public Function DeleteRegionHoliday(calendarDateID As ULong) As Boolean

        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                sql = "DELETE FROM [CalendarDate] WHERE [calendarDateID] = '" & calendarDateID & "'"

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            ' If this throws, the cache removal on the next line is skipped, so the database and
            ' the cache are never changed one without the other by this path.
            _connection.ChangeCommand(sql)
            DateListManager.DeleteCalendarDateyFromCache(calendarDateID)

        Catch ex As Exception
            AppLogManager.Error(ex)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Runs the MSSQL_ClearOrganisationalUnitDateLists statement for one organisational unit and
    ''' ignores any rows it returns. It returns False after logging with the unit's name if the
    ''' statement throws, otherwise True. DateListManager's cache is not touched.
    ''' </summary>
    Public Function ClearOrganisationalUnitDateLists(orgUnit As OrganisationalUnit) As Boolean

        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_ClearOrganisationalUnitDateLists, orgUnit.ID)

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql)
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_ClearingOrgUnitList, orgUnit.Name))
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Links an existing date list to an organisational unit using the DateListID already stored on
    ''' dl. The list itself is not saved here, so its ID must already be valid. It returns False
    ''' after logging both names if the statement throws.
    ''' </summary>
    Public Function SetDateListToOrganisationalUnit(orgUnit As OrganisationalUnit, dl As Datelist) As Boolean

        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_SetDateListToOrganisationalUnit, orgUnit.ID, dl.DateListID)

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql)
        Catch ex As Exception
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_SettingDateListToOrgUnit, dl.DateListName, orgUnit.Name))
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Writes a sync flag (1 for True, 0 for False) for a stored calendar entry. skipTrans is
    ''' passed straight through to the connection.
    ''' </summary>
    Public Function SetCalendarEntrySyncStatus(calEntry As CalendarEntry, status As Boolean, Optional skipTrans As Boolean = True) As Boolean

        ' An entry with ID 0 has no database row yet, so it returns True without running any SQL.
        If calEntry.ID = 0 Then
            Return True
        End If

        Dim sql As String = String.Empty
        Dim statusValue As Integer = If(status, 1, 0)

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_SetCalendarEntrySyncStatus, calEntry.ID, statusValue)

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql, skipTrans)
        Catch ex As Exception
            ' Unlike the other write methods in this class, a failure is logged and then rethrown,
            ' so callers must handle the exception themselves.
            AppLogManager.Error(ex)
            Throw ex
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Runs the MSSQL_SetSerialCalendarEntry statement with the serial's ID and its creation date
    ''' in "s" format. It returns the serialCalendarEntryID the statement reports. result starts at
    ''' the ULong default of 0, which is also what a failure or an empty reply returns.
    ''' </summary>
    Public Function SetSerialCalendarEntry(serial As CalendarEntrySerial) As ULong

        Dim result As ULong
        Dim sql As String = String.Empty
        Dim reader As DataTableReader = Nothing

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                'store datelist itself into database
                sql = String.Format(My.Resources.MSSQL_SetSerialCalendarEntry, serial.ID, serial.CreationDate.ToString("s"))

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            'create datalist in db or modify it
            reader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader()

            'retrieve the id
            While reader.Read
                result = SafeReaders.GetValueAsUlongOrError(reader, "serialCalendarEntryID")
            End While

            reader.Close()

        Catch ex As Exception
            If reader IsNot Nothing Then reader.Close()
            AppLogManager.Error(ex, My.Resources.ERR_SettingSerial)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Assigns a serial ID to a calendar entry and returns the calendarEntryID the statement
    ''' reports. It returns 0 when the reply is empty or the statement fails, and failures are
    ''' logged with ERR_SettingSerial.
    ''' </summary>
    Public Function SetCalendarEntrySerialID(calEntry As CalendarEntry, serialID As ULong) As ULong

        Dim result As ULong
        Dim sql As String = String.Empty
        Dim reader As DataTableReader = Nothing

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                'store datelist itself into database
                sql = String.Format(My.Resources.MSSQL_SetSerialCalendarEntrySerialID, calEntry.ID, serialID)

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            'create datalist in db or modify it
            reader = _connection.ThreadSafeQueryCommand(sql).CreateDataReader()

            'retrieve the id
            While reader.Read
                result = SafeReaders.GetValueAsUlongOrError(reader, "calendarEntryID")
            End While

            reader.Close()

        Catch ex As Exception
            If reader IsNot Nothing Then reader.Close()
            AppLogManager.Error(ex, My.Resources.ERR_SettingSerial)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Stamps this session's _sessionGuid on the entry's CalendarEntryChange rows that have no guid
    ''' yet. Rows that already carry a guid keep it, so calling this again for the same entry only
    ''' affects change rows added since the last call. It returns False after logging if the update
    ''' throws.
    ''' </summary>
    Public Function SetChangeGuid(calEntry As CalendarEntry, Optional skipTrans As Boolean = True) As Boolean

        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                sql = "UPDATE CalendarEntryChange SET changeGuid ='" & _sessionGuid.ToString & "' WHERE calendarEntryID = '" & calEntry.ID & "' AND changeGuid IS NULL"

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            _connection.ThreadSafeQueryCommand(sql, skipTrans)
        Catch ex As Exception
            AppLogManager.Error(ex)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Shrinks, splits or cancels AdjustedEntry so that it no longer overlaps CollidingEntry,
    ''' changing AdjustedEntry in place and saving it through SetCalendarEntry. Boundaries are whole
    ''' days: a trimmed part ends the day before the colliding entry starts or starts the day after
    ''' it ends. Only the split case returns a value other than 0, namely the ID of the newly copied
    ''' right-hand part. The branches are checked in order, so each later case already excludes the
    ''' earlier ones.
    ''' </summary>
    Public Function AdjustCollidingEntry(AdjustedEntry As CalendarEntry, CollidingEntry As CalendarEntry) As ULong

        ' Full containment, for example adjusted 10–12 inside colliding 5–20, leaves nothing of
        ' the adjusted entry.
        If AdjustedEntry.EntryStart >= CollidingEntry.EntryStart AndAlso
           AdjustedEntry.EntryEnd <= CollidingEntry.EntryEnd Then
            ' abgeschriebener Eintrag ist komplett im zu löschenden Eintrag enthalten; in diesem Fall setzen wir nicht ne Zeitachse
            ' gleich 0 of course, jegliche Logik welche 0 checkt, muss natürlich aktualisiert werden!

            AdjustedEntry.Comment += vbNewLine & My.Resources.MSG_EntryDeletedBecauseOfCollision
            ' The comment is appended before the save so that the cancellation stores the note
            ' explaining why the entry vanished.
            SetCalendarEntry(AdjustedEntry, "CANCELATION", False, "", False, "", Nothing, False, False, Nothing, True)
            Return 0

        ElseIf CollidingEntry.EntryStart >= AdjustedEntry.EntryStart AndAlso
               CollidingEntry.EntryEnd <= AdjustedEntry.EntryEnd Then
            ' zu löschender Eintrag ist komplett innerhalt des abgeschriebenen, im abgeschriebenen bleiben 2 neue
            ' zeitachsen links und rechts des gelöschten

            Dim newLeftEntryStart As Date = AdjustedEntry.EntryStart
            ' Split example: adjusted 1–31 with colliding 10–15 gives a left part 1–9 and a right
            ' part 16–31.
            Dim newLeftEntryEnd As Date = CollidingEntry.EntryStart.AddDays(-1)
            Dim newRightEntryStart As Date = CollidingEntry.EntryEnd.AddDays(1)
            Dim newRightEntryEnd As Date = AdjustedEntry.EntryEnd

            ' linke zeitachse
            AdjustedEntry.EntryStart = newLeftEntryStart
            AdjustedEntry.EntryEnd = newLeftEntryEnd
            ' The left part is saved with its current status and then saved again as CHANGE. The
            ' right part is never passed to SetCalendarEntry; it comes from CopyEntryWithID below.
            SetCalendarEntry(AdjustedEntry, AdjustedEntry.ActualStatus, False, "", False, "", Nothing, False, False, Nothing, True)
            Threading.Thread.Sleep(250) ' otherwise there are double chagnes somehow

            ' rechte zeitachse
            SetCalendarEntry(AdjustedEntry, "CHANGE", False, "", False, "", Nothing, False, False, Nothing, True)
            Threading.Thread.Sleep(250) ' otherwise there are double chagnes somehow

            ' The copy is made from the record of AdjustedEntry.ID, which now holds the left part,
            ' and gets the right part's dates. A failed copy returns 0, so the caller cannot tell
            ' it apart from the cases that create no new entry.
            Return CopyEntryWithID(AdjustedEntry, newRightEntryStart, newRightEntryEnd)

        ElseIf AdjustedEntry.EntryStart >= CollidingEntry.EntryStart AndAlso
               AdjustedEntry.EntryStart <= CollidingEntry.EntryEnd Then
            '  Startzeitpunkt des Abzuschreibenden liegt innerhalb des zu löschenden; hier dann einfach startzeit neu setzen

            AdjustedEntry.EntryStart = CollidingEntry.EntryEnd.AddDays(1)
            SetCalendarEntry(AdjustedEntry, AdjustedEntry.ActualStatus, False, "", False, "", Nothing, False, False, Nothing, True)
            Threading.Thread.Sleep(250) ' otherwise there are double chagnes somehow

            SetCalendarEntry(AdjustedEntry, "CHANGE", False, "", False, "", Nothing, False, False, Nothing, True)

            Return 0

        ElseIf AdjustedEntry.EntryEnd >= CollidingEntry.EntryStart AndAlso
               AdjustedEntry.EntryEnd <= CollidingEntry.EntryEnd Then
            '  Endzeitpunkt des Abzuschreibenden liegt innerhalb des zu löschenden; hier dann einfach endzeit neu setzen

            AdjustedEntry.EntryEnd = CollidingEntry.EntryStart.AddDays(-1)
            SetCalendarEntry(AdjustedEntry, AdjustedEntry.ActualStatus, False, "", False, "", Nothing, False, False, Nothing, True)
            Threading.Thread.Sleep(250) ' otherwise there are double chagnes somehow

            SetCalendarEntry(AdjustedEntry, "CHANGE", False, "", False, "", Nothing, False, False, Nothing, True)

            Return 0
        Else
            ' keine Überschneidungsszenario
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Copies the stored entry calEntry.ID into a new row with new start and end dates and returns
    ''' the copyEntryID the statement reports. It then loads the copy and writes its day records
    ''' with SetCalendarEntryDays. All of this happens between BeginTransaction and the
    ''' CloseTransaction in Finally. A failure is logged with the entry's type, user and dates and
    ''' returns 0.
    ''' </summary>
    Private Function CopyEntryWithID(calEntry As CalendarEntry, newStartDate As Date, newEndDate As Date) As ULong


        Dim sql As String = String.Empty
        Dim reader As DataTableReader = Nothing

        Dim newCalEntryID As ULong = 0UL

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException

            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_CopyEntryWithID, calEntry.ID, newStartDate.ToString("s"), newEndDate.ToString("s"))

            Case Else
                Throw New NotImplementedException

        End Select

        Try
            _connection.BeginTransaction()

            ' Passes False for the flag that callers elsewhere name skipTrans, so this statement
            ' is not excluded from the transaction opened just above.
            reader = _connection.ThreadSafeQueryCommand(sql, False).CreateDataReader()
            While reader.Read
                newCalEntryID = SafeReaders.GetValueAsUlongOrError(reader, "copyEntryID")
            End While

            ' Reads the new row back by ID so that SetCalendarEntryDays works on the copy's stored
            ' dates rather than on calEntry.
            Dim newCalEntry As CalendarEntry = GetCalendarEntryByID(newCalEntryID, True)
            SetCalendarEntryDays(newCalEntry, Nothing, False)

            Return newCalEntryID

        Catch ex As Exception
            If Not reader Is Nothing Then reader.Close()
            AppLogManager.Error(ex, String.Format(My.Resources.ERR_SettingCalendarEntry, calEntry.Type.ClassLabel, calEntry.User.FirstName & " " & calEntry.User.SurName, calEntry.EntryStart.ToShortDateString, calEntry.EntryEnd.ToShortDateString))
            Return 0
        Finally
            ' Finally runs even after the Return inside the Try, so the transaction is closed on
            ' both success and failure.
            _connection.CloseTransaction()
        End Try


    End Function

#End Region ' write datelists

#End Region

End Class
