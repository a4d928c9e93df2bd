Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Multilang
Imports System.ComponentModel
Imports EvroLor.Utils
Imports EvroLor.Zeiterfassung.DataAccess
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Linq
Imports Microsoft.SqlServer.Management.Smo
Imports EvroLor.Utils.Data.BL

Partial Public Class AbsenceManager


#Region "Member"

    ''' <summary>
    ''' Builds the tree of user-defined date lists. Every row becomes a Datelist with its dates and
    ''' users loaded, the lists are linked to their parents by ID, and only the top-level lists are
    ''' returned with their children attached.
    ''' </summary>
    Public Function GetUserDefinedDateLists() As DateListCollection
        Dim ud As New DateListCollection
        Dim sql As String = String.Empty
        ' Only MSSQL has a query resource; ORACLE and any other engine throw
        ' NotImplementedException before anything is read.
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = My.Resources.Resources.MSSQL_GetUserDefinedDateLists
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        Dim lst As New DateListCollection
        While reader.Read
            Dim d As New Datelist
            d.DateListID = SafeReaders.GetValueAsInteger(reader, "dateListID").GetValueOrDefault
            d.DateListName = SafeReaders.GetValueAsString(reader, "dateListName")
            d.DateListType = CType(SafeReaders.GetValueAsInteger(reader, "dateListTypeID").GetValueOrDefault, DateListType)
            ' GetDateList and GetDateListUsers are called once per row with their default
            ' withCache = True, so each list is served from DateListManager when it can be.
            d.Dates = GetDateList(d)
            d.UserList = GetDateListUsers(d)
            ' The If operator uses the fallback colour only when the column is null; any stored
            ' value, including 0, is kept.
            d.BackColor = If(SafeReaders.GetValueAsInteger(reader, "backColor"), -5383962)
            d.ForeColor = If(SafeReaders.GetValueAsInteger(reader, "foreColor"), -16777216)  'Default-Schwarz
            ' The parent here is a temporary Datelist that carries only the parent ID. The loop
            ' below swaps it for the real list object. A null parentDateListID becomes 0 through
            ' GetValueOrDefault.
            d.Parent = New Datelist(SafeReaders.GetValueAsInteger(reader, "parentDateListID").GetValueOrDefault, "", Nothing, Nothing, Nothing, Nothing, -5383962, -16777216, Nothing)
            d.LaenderRegionCode = SafeReaders.GetValueAsString(reader, "LaenderISOCode")
            ' Each list goes into two collections so that the removal pass can walk lst while it
            ' takes items out of ud.
            lst.Add(d)
            ud.Add(d)
        End While

        ' Kindliste wiederherstellen
        For Each dl As Datelist In ud
            ' For each list, this finds the loaded list whose ID equals the temporary parent's ID.
            ' It adds the child to that list and replaces the temporary parent with the real
            ' object, so both directions of the link point to shared instances.
            For Each dLstCompare As Datelist In ud
                If dLstCompare.DateListID = dl.Parent.DateListID Then
                    dLstCompare.Children.Add(dl)
                    dl.Parent = dLstCompare
                    Exit For
                End If
            Next
        Next

        ' Eltern entfernen
        For Each dl As Datelist In lst
            ' Any list whose parent ID is positive is taken off the top level. Its parent does not
            ' have to have been found among the loaded rows. Lists with parent ID 0 stay as roots.
            If dl.Parent IsNot Nothing AndAlso dl.Parent.DateListID > 0 Then ud.Remove(dl)
        Next

        Return ud
    End Function

    ''' <summary>
    ''' Gathers every date from the holiday lists, flattened through all levels, whose user list
    ''' contains usr. A user who belongs to several lists gets the dates of each one, so the same
    ''' holiday can appear more than once.
    ''' </summary>
    Public Function GetHolidayListOfUser(usr As User) As List(Of CalendarDate)
        Dim lstStandard As DateListCollection = GetHolidays(0, False, True).GetAllDateListsRecursive()
        Dim lstUser As New DateListCollection
        Dim datesOfUser As New List(Of CalendarDate)
        For Each dlist As Datelist In lstStandard
            ' Matching uses the User equality operator, not a lookup by ID.
            If dlist.UserList.Exists(Function(u) u = usr) Then
                datesOfUser.AddRange(dlist.GetAllDates)
            End If
        Next

        Return datesOfUser
    End Function
    ''' <summary>
    ''' Expands the user's holiday templates into concrete dates inside startDate..endDate, with
    ''' both ends inclusive.
    ''' </summary>
    Public Function GetHolidays(usr As AbsenceUser, startDate As Date, endDate As Date) As CalendarDateList

        ' As a side effect, this overwrites usr.DefaultHolidayDateList with a fresh result of
        ' GetHolidaysByUser.
        usr.DefaultHolidayDateList = GetHolidaysByUser(usr)
        Dim dates As CalendarDateList = usr.DefaultHolidayDateList.GetAllDates

        Dim holidays As New CalendarDateList
        ' Every calendar year touched by the range is evaluated. For example,
        ' 2023-12-01..2024-01-31 checks 2023 and 2024, so a holiday that resolves to Jan 1 yields
        ' 2023-01-01 (dropped) and 2024-01-01 (kept).
        For y As Integer = startDate.Year To endDate.Year
            For Each ld As CalendarDate In dates
                If ld.VacationSubtractionValue = 0 Then ' Feiertage mit Acutal-Value (negativer Urlaubsabzug werden hier ignoriert)
                    Dim tmpHolidayValue As DateTime = ld.GetHolidayValue(y)
                    If startDate <= tmpHolidayValue AndAlso tmpHolidayValue <= endDate Then
                        ' The template is copied so that setting DateValue for one year leaves the
                        ' shared template, and the other years' results, unchanged.
                        Dim yearDate As CalendarDate = CopyCalendarDate(ld)
                        yearDate.DateValue = tmpHolidayValue
                        holidays.Add(yearDate)
                    End If
                End If
            Next
        Next


        Return holidays
    End Function
    ''' <summary>
    ''' Builds a field-by-field copy of src. Properties not listed here keep the defaults of a new
    ''' CalendarDate.
    ''' </summary>
    Private Shared Function CopyCalendarDate(src As CalendarDate) As CalendarDate
        Dim cd As New CalendarDate
        cd.ID = src.ID
        cd.Name = src.Name
        cd.DateValue = src.DateValue
        cd.CalendarDateType = src.CalendarDateType
        cd.OffsetDays = src.OffsetDays
        cd.SwitchWeekDay1 = src.SwitchWeekDay1
        cd.OffsetDaysSWD1 = src.OffsetDaysSWD1
        cd.SwitchWeekDay2 = src.SwitchWeekDay2
        cd.OffsetDaysSWD2 = src.OffsetDaysSWD2
        cd.CalendarWeekOffset = src.CalendarWeekOffset
        cd.ComplexMonth = src.ComplexMonth
        ' The related date is assigned by reference, so the copy and the source point to the same
        ' RelatedCalendarDate object.
        cd.RelatedCalendarDate = src.RelatedCalendarDate
        cd.VacationSubtractionValue = src.VacationSubtractionValue
        Return cd
    End Function
    ''' <summary>
    ''' Works the same way as GetUserDefinedDateLists, but the query is limited to the given
    ''' organisational unit.
    ''' </summary>
    Public Function GetUserDefinedDateListsOfOrganisationalUnit(orgUnit As OrganisationalUnit) As DateListCollection
        Dim ud As New DateListCollection
        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                ' The unit ID is inserted into the query text with String.Format.
                sql = String.Format(My.Resources.Resources.MSSQL_GetUserDefinedDateListsOfOrganisationalUnit, orgUnit.ID)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        Dim lst As New DateListCollection
        While reader.Read
            Dim d As New Datelist
            d.DateListID = SafeReaders.GetValueAsInteger(reader, "dateListID").GetValueOrDefault
            d.DateListName = SafeReaders.GetValueAsString(reader, "dateListName")
            d.DateListType = CType(SafeReaders.GetValueAsInteger(reader, "dateListTypeID").GetValueOrDefault, DateListType)
            d.Dates = GetDateList(d)
            d.UserList = GetDateListUsers(d)
            d.BackColor = If(SafeReaders.GetValueAsInteger(reader, "backColor"), -5383962)
            d.ForeColor = If(SafeReaders.GetValueAsInteger(reader, "foreColor"), -16777216)  'Default-Schwarz
            ' Unlike GetUserDefinedDateLists, this variant does not read LaenderRegionCode, so the
            ' lists it returns leave that property unset.
            d.Parent = New Datelist(SafeReaders.GetValueAsInteger(reader, "parentDateListID").GetValueOrDefault, "", Nothing, Nothing, Nothing, Nothing, -5383962, -16777216, Nothing)
            lst.Add(d)
            ud.Add(d)
        End While

        ' Kindliste wiederherstellen
        For Each dl As Datelist In ud
            For Each dLstCompare As Datelist In ud
                If dLstCompare.DateListID = dl.Parent.DateListID Then
                    dLstCompare.Children.Add(dl)
                    dl.Parent = dLstCompare
                    Exit For
                End If
            Next
        Next

        ' Eltern entfernen
        For Each dl As Datelist In lst
            If dl.Parent IsNot Nothing AndAlso dl.Parent.DateListID > 0 Then ud.Remove(dl)
        Next

        Return ud
    End Function
    ''' <summary>
    ''' Returns the calendar dates of one list. By default it asks DateListManager first. It reads
    ''' from the database when withCache is False or when the cache call throws.
    ''' </summary>
    Public Function GetDateList(dl As Datelist, Optional withCache As Boolean = True) As CalendarDateList
        Dim lst As CalendarDateList

        If withCache Then
            Try
                lst = DateListManager.GetDateList(dl.DateListID)
                Return lst
            Catch ex As Exception
                EvroLor.Utils.Data.BL.AppLogManager.Important("Backgroundworker conflict. Windows message: " & ex.Message, LogAppModul.AbsenceManagement)
            End Try
        End If


        lst = New CalendarDateList
        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.Resources.MSSQL_GetDateList, dl.DateListID)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        Dim cd As CalendarDate
        While reader.Read
            cd = New CalendarDate
            ' The ...OrError readers are used for columns that must have a value. SwitchWeekDay2
            ' uses the nullable reader, so a null there is accepted.
            cd.ID = SafeReaders.GetValueAsUlongOrError(reader, "calendarDateID")
            cd.Name = SafeReaders.GetValueAsString(reader, "calendarDateName")
            cd.DateValue = SafeReaders.GetValueAsDateTimeOrError(reader, "calendarDate")
            cd.CalendarDateType = SafeReaders.GetValueAsString(reader, "calendarDateTypeID")
            cd.OffsetDays = SafeReaders.GetValueAsIntegerOrError(reader, "offsetDays")
            cd.SwitchWeekDay1 = SafeReaders.GetValueAsIntegerOrError(reader, "switchWeekDay1")
            cd.OffsetDaysSWD1 = SafeReaders.GetValueAsIntegerOrError(reader, "offsetDaysSWD1")
            cd.SwitchWeekDay2 = SafeReaders.GetValueAsInteger(reader, "switchWeekDay2")
            cd.OffsetDaysSWD2 = SafeReaders.GetValueAsIntegerOrError(reader, "offsetDaysSWD2")
            cd.CalendarWeekOffset = SafeReaders.GetValueAsIntegerOrError(reader, "calendarWeekOffset")
            cd.ComplexMonth = SafeReaders.GetValueAsIntegerOrError(reader, "complexMonth")
            ' Only the related ID is known at this point. The loop below replaces this temporary
            ' object with a real CalendarDate or with Nothing.
            cd.RelatedCalendarDate = New CalendarDate
            cd.RelatedCalendarDate.ID = SafeReaders.GetValueAsUlongOrError(reader, "relatedCalendarDateID")
            cd.VacationSubtractionValue = SafeReaders.GetValueAsDecimalOrError(reader, "vacationSubtractionValue")
            lst.Add(cd)
        End While

        ' Referenzen aufloesen
        For Each cdt As CalendarDate In lst
            ' A related ID of 0 means no relation, so the property becomes Nothing.
            If cdt.RelatedCalendarDate.ID = 0 Then
                cdt.RelatedCalendarDate = Nothing
                Continue For
            End If
            Dim wasAdded As Boolean = False
            ' A related date found in the same list is linked as the same instance, so no extra
            ' query is needed.
            For Each c As CalendarDate In lst
                If cdt.RelatedCalendarDate.ID = c.ID Then
                    cdt.RelatedCalendarDate = c
                    wasAdded = True
                    Exit For
                End If
            Next

            If wasAdded = False Then 'muss nachgeladen werden.
                ' A related date outside this list is loaded by ID. That lookup resolves its own
                ' relations in turn.
                Dim reworked As CalendarDate = GetCalendarDateByID(cdt.RelatedCalendarDate.ID)
                If reworked Is Nothing Then
                    ' Fallback: Es ist leider was schief gegangen.
                    UpdateRelatedCalendarDateIdToNull(cdt.ID)
                    AppLogManager.Important(String.Format("CalendarDate error, Name:{0}; Id:{1}; relatedCalendarDateID:{2}. RelatedCalendarDate not found...Gefixt!!", cdt.Name, cdt.ID, cdt.RelatedCalendarDate.ID), LogAppModul.AbsenceManagement)
                End If
                cdt.RelatedCalendarDate = reworked

            End If
        Next

        Return lst

    End Function
    ''' <summary>
    ''' Loads a single calendar date and resolves its related date by calling itself. It returns
    ''' Nothing when no row matches the ID.
    ''' </summary>
    Public Function GetCalendarDateByID(id As ULong) As CalendarDate
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.Resources.MSSQL_GetCalendarDateByID, id)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader

        ' Only the first row is read.
        If reader.Read Then
            Dim cd As New CalendarDate
            cd.ID = SafeReaders.GetValueAsUlongOrError(reader, "calendarDateID")
            cd.Name = SafeReaders.GetValueAsString(reader, "calendarDateName")
            cd.DateValue = SafeReaders.GetValueAsDateTimeOrError(reader, "calendarDate")
            cd.CalendarDateType = SafeReaders.GetValueAsString(reader, "calendarDateTypeID")
            cd.OffsetDays = SafeReaders.GetValueAsIntegerOrError(reader, "offsetDays")
            cd.SwitchWeekDay1 = SafeReaders.GetValueAsInteger(reader, "switchWeekDay1")
            cd.OffsetDaysSWD1 = SafeReaders.GetValueAsIntegerOrError(reader, "offsetDaysSWD1")
            cd.SwitchWeekDay2 = SafeReaders.GetValueAsInteger(reader, "switchWeekDay2")
            cd.OffsetDaysSWD2 = SafeReaders.GetValueAsIntegerOrError(reader, "offsetDaysSWD2")
            cd.CalendarWeekOffset = SafeReaders.GetValueAsIntegerOrError(reader, "calendarWeekOffset")
            cd.ComplexMonth = SafeReaders.GetValueAsIntegerOrError(reader, "complexMonth")
            cd.RelatedCalendarDate = New CalendarDate()
            cd.RelatedCalendarDate.ID = SafeReaders.GetValueAsUlongOrError(reader, "relatedCalendarDateID")
            cd.VacationSubtractionValue = SafeReaders.GetValueAsDecimalOrError(reader, "vacationSubtractionValue")

            ' Referenzen aufloesen
            If cd.RelatedCalendarDate.ID = 0 Then
                cd.RelatedCalendarDate = Nothing
            Else
                ' Each level of the relation chain costs one more query. The recursion stops at a
                ' date whose related ID is 0 or whose related row is missing.
                Dim reworked As CalendarDate = GetCalendarDateByID(cd.RelatedCalendarDate.ID)
                If reworked Is Nothing Then
                    ' Fallback: Es ist leider was schief gegangen.
                    UpdateRelatedCalendarDateIdToNull(cd.ID)
                End If
                cd.RelatedCalendarDate = reworked
            End If

            Return cd
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the users assigned to a date list. On the database path, it also sets dl.Leader from
    ''' the rows flagged isLeader.
    ''' </summary>
    Public Function GetDateListUsers(dl As Datelist, Optional withCache As Boolean = True) As List(Of EvroLor.UserManagement.User)
        Dim lstUsr As List(Of EvroLor.UserManagement.User)
        If withCache Then
            ' On the cache path, the result comes straight from DateListManager, no exception is
            ' caught, and dl.Leader is not touched here.
            lstUsr = DateListManager.GetDateListUsers(dl)
            Return lstUsr
        End If

        lstUsr = New List(Of EvroLor.UserManagement.User)
        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.Resources.MSSQL_GetProjectUsers, dl.DateListID)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        Dim usr As EvroLor.UserManagement.User
        While reader.Read
            ' A null userID turns into 0 through GetValueOrDefault, so such rows are skipped.
            Dim id = SafeReaders.GetValueAsUlong(reader, "userID").GetValueOrDefault
            If id > 0 Then
                usr = New EvroLor.UserManagement.User
                usr.ID = id
                usr.FirstName = SafeReaders.GetValueAsString(reader, "firstname")
                usr.SurName = SafeReaders.GetValueAsString(reader, "surname")

                ' If several rows are flagged isLeader, the last one read becomes dl.Leader.
                If SafeReaders.GetValueAsBoolean(reader, "isLeader").GetValueOrDefault() Then
                    dl.Leader = usr
                End If

                lstUsr.Add(usr)
            End If
        End While
        Return lstUsr
    End Function

    ''' <summary>
    ''' Lists plugin records. The optional GUID and version are passed unchanged into the query
    ''' resource's placeholders, and Nothing formats as an empty string.
    ''' </summary>
    Public Function GetPlugins(Optional pluginGUID As String = Nothing,
                               Optional version As String = Nothing) As List(Of PluginData)
        Dim lst As New List(Of PluginData)
        Dim p As PluginData

        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.Resources.MSSQL_GetPlugins, pluginGUID, version)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader

        While reader.Read
            p = New PluginData
            p.PluginID = SafeReaders.GetValueAsIntegerOrError(reader, "pluginID")
            p.PluginGUID = SafeReaders.GetValueAsString(reader, "pluginGUID")
            p.Name = SafeReaders.GetValueAsString(reader, "name")
            ' Version.TryParse sets p.Version to Nothing when the stored text is not a valid
            ' version, so no exception is raised.
            System.Version.TryParse(SafeReaders.GetValueAsString(reader, "version"), p.Version)
            p.Type = SafeReaders.GetValueAsIntegerOrError(reader, "type")
            p.InstallCount = SafeReaders.GetValueAsIntegerOrError(reader, "installCount")
            p.AutoInstall = SafeReaders.GetValueAsBooleanOrError(reader, "autoInstall")
            p.AutoUpdate = SafeReaders.GetValueAsBooleanOrError(reader, "autoUpdate")
            p.UrlPath = SafeReaders.GetValueAsStringOrNull(reader, "url")
            p.Description = SafeReaders.GetValueAsStringOrNull(reader, "description")

            lst.Add(p)
        End While
        ' Unlike most readers in this class, this one is closed explicitly once all rows are read.
        reader.Close()

        Return lst
    End Function

    ''' <summary>
    ''' Builds a map from plugin GUID to that plugin's parameter/value pairs for one user,
    ''' optionally limited to a single plugin.
    ''' </summary>
    Public Function GetPluginUserConfig(userID As ULong,
                                        Optional pluginGUID As String = Nothing) As Dictionary(Of String, Dictionary(Of String, String))
        Dim dict As New Dictionary(Of String, Dictionary(Of String, String))
        Dim parameters As Dictionary(Of String, String) = Nothing

        Dim oldPluginGUID As String = String.Empty
        Dim newPluginGUID As String = String.Empty
        Dim parameter As String

        Dim sql As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ORACLE
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.Resources.MSSQL_GetPluginUserConfig, userID, pluginGUID)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader

        While reader.Read
            ' Neues Plugin
            newPluginGUID = SafeReaders.GetValueAsString(reader, "pluginGUID")
            ' Rows are grouped by watching for a change of GUID, so rows for one plugin must
            ' arrive next to each other. A GUID that reappears after another one would hit
            ' Dictionary.Add with an existing key.
            If newPluginGUID <> oldPluginGUID Then
                If Not IsNothing(parameters) Then
                    dict.Add(oldPluginGUID, parameters)
                End If
                parameters = New Dictionary(Of String, String)
                oldPluginGUID = newPluginGUID
            End If

            parameter = SafeReaders.GetValueAsString(reader, "parameter")
            ' If a parameter repeats within one plugin, the first value read is kept.
            If Not parameters.ContainsKey(parameter) Then
                parameters.Add(parameter, SafeReaders.GetValueAsString(reader, "value"))
            End If
        End While

        ' The last group is never closed by a GUID change inside the loop, so it is added here.
        ' With no rows, parameters stays Nothing and the dictionary comes back empty.
        If Not IsNothing(parameters) AndAlso Not dict.ContainsKey(newPluginGUID) Then
            dict.Add(newPluginGUID, parameters)
        End If

        reader.Close()

        Return dict
    End Function
    ''' <summary>
    ''' Returns one single-day, work-free CalendarEntry for each non-working day of the given users
    ''' in the range. Each entry's User is a new AbsenceUser that carries only the ID.
    ''' </summary>
    Public Function GetFreeWorkDays(users As IEnumerable(Of AbsenceUser), startDate As DateTime, endDate As DateTime) As CalendarEntryList
        Dim sql As String = String.Empty
        Dim reader As DataTableReader
        Dim entry As New CalendarEntry
        Dim result As New CalendarEntryList

        ' An empty user set skips the query and returns an empty list.
        If users.Count > 0 Then
            Try
                ' User IDs are joined into a comma list for the IN clause. For example, IDs 3 and
                ' 7 give "3,7".
                Dim userIDs As String = String.Join(",", users.Select(Function(usr) usr.ID))

                Select Case _connection.Engine
                    Case DbEngine.ORACLE
                        Throw New NotImplementedException
                    Case DbEngine.MSSQL
                        ' The invariant culture and the yyyy-MM-ddTHH:mm:ss pattern make the date
                        ' text independent of the machine's regional settings. Both bounds are
                        ' inclusive.
                        sql = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT userID, datum FROM [WorkDaysShadowNew] where datum >='{0:yyyy-MM-ddTHH:mm:ss}' and datum <= '{1:yyyy-MM-ddTHH:mm:ss}' and isWorkDay=0 and UserID in ({2})", startDate, endDate, userIDs)
                    Case Else
                        Throw New NotImplementedException
                End Select
                reader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader

                While reader.Read()
                    Dim newUsr As New AbsenceUser()
                    entry = New CalendarEntry
                    ' A null userID becomes 0 instead of raising an error.
                    entry.UserID = SafeReaders.GetValueAsUlongOrDefault(reader, "userID", 0)
                    entry.EntryStart = SafeReaders.GetValueAsDateTimeOrError(reader, "datum")
                    entry.EntryEnd = entry.EntryStart
                    entry.IsWorkFree = True
                    newUsr.ID = entry.UserID
                    entry.User = newUsr
                    result.Add(entry)
                End While
            Catch ex As Exception
                ' Errors are logged and not rethrown, so the caller gets whatever entries were
                ' read before the failure, possibly none.
                AppLogManager.Error(ex, LogAppModul.AbsenceManagement)
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Clearing the cached value makes the next GetVisibleDateInWeb call read the user setting
    ''' again.
    ''' </summary>
    Public Sub ResetUMWebFromVisible()
        UMWebFromVisible = Nothing
    End Sub
    ''' <summary>
    ''' Returns the first date shown in the web view. The value is read once and cached in
    ''' UMWebFromVisible until ResetUMWebFromVisible is called.
    ''' </summary>
    Public Function GetVisibleDateInWeb() As Date

        If UMWebFromVisible.HasValue = False Then
            Dim tmp As String = GetUserSettings(LoggedUser.ID, "UMWeb_FromVisible")
            Dim parsedValue As New Date(1900, 1, 1)
            ' The stored setting is parsed with the current culture's date rules.
            If Date.TryParse(tmp, parsedValue) Then
                UMWebFromVisible = parsedValue
            Else
                ' With no valid setting, the view starts on Jan 1 of the year after the last
                ' locked year. For example, a last locked year of 2022 gives 2023-01-01.
                Dim yearToAdd As Integer = GetLastLockedYear(LoggedUser) + 1
                UMWebFromVisible = New Date(yearToAdd, 1, 1)
            End If
        End If

        Return UMWebFromVisible.Value

    End Function
#End Region

End Class
