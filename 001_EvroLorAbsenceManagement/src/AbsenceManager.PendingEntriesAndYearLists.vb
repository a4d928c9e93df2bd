' Reads absence and overtime calendar entries and year lists from database result tables for the
' partial AbsenceManager class. Each row is turned into CalendarEntry, CalendarEntryType and
' related objects through SafeReaders column reads. GetEntriesForCurrentViewNew is the central
' reader: it shares _calEntryCache and _changedCalEntryIDs with the rest of the class, reuses
' cached entries and reloads those marked as changed. The two pending-entry filters build on its
' output and keep only entries the logged-in user may view or edit, either directly or as an
' Accepted or notified deputy. The overtime reader builds new objects on every call without
' touching the cache, and the year-list methods run SQL written for the MSSQL engine only.
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.DataManagement
Imports EvroLor.Utils.Data.BL

Partial Public Class AbsenceManager

#Region " Read Methods "
    ''' <summary>
    ''' Gibt eine Liste der Absenzeinträge für die angegebenen Benutzer und dem angegebenen Datumsbereich zurück.
    ''' </summary>
    Public Function GetOvertimeEntriesOfUsers(ByVal users As IEnumerable(Of AbsenceUser), ByVal startDate As Date, ByVal endDate As Date, Optional ByVal adjustDates As Boolean = True) As CalendarEntryList

        ' When adjustDates is set the range is widened to whole days: a start at 14:30 on day D
        ' becomes D 00:00:00, and an end at 09:00 on day E becomes E 23:59:59, so entries on the
        ' last day are included. With adjustDates False the caller's exact times go to the stored
        ' procedure.
        If adjustDates Then
            startDate = startDate.Date
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)
        End If

        Dim result As New CalendarEntryList

        ' An empty user set returns an empty list before any database call is made.
        If users.Count = 0 Then Return result

        ' Builds the semicolon-separated ID string passed to the stored procedure, with no
        ' trailing separator; users with IDs 5, 9 and 12 give "5;9;12".
        Dim userList As String = String.Empty
        Dim count As Int32 = 0

        For count = 0 To users.Count - 1
            If count < users.Count - 1 Then
                userList &= CStr(users(count).ID) & ";"
            Else
                userList &= CStr(users(count).ID)
            End If
        Next

        Dim changeUser As AbsenceUser = Nothing
        Dim toUser As AbsenceUser = Nothing
        Dim deputyUser As AbsenceUser = Nothing

        Dim table As DataTable = Data.BL.StoredProceduresManager.GetOvertimeEntriesOfUsers(_language, userList, startDate, endDate)

        Dim dataReader As DataTableReader = table.CreateDataReader

        Do While dataReader.Read()

            ' The OrError readers return non-nullable values, while the plain readers return
            ' nullable ones that the code defaults itself. Every row carries its full entry type,
            ' so a separate CalendarEntryType object is built per row rather than shared between
            ' entries of the same type.
            Dim id As Integer = SafeReaders.GetValueAsIntegerOrError(dataReader, "calendarEntryTypeID")

            Dim caption As String = SafeReaders.GetValueAsString(dataReader, "calendarEntryType")

            Dim isAbsence As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "isAbsence")

            Dim visible As Boolean? = SafeReaders.GetValueAsBoolean(dataReader, "visible")

            Dim planMode As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "planMode")

            Dim multipleApproval As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "multipleApproval")

            Dim fullAssistantRights As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "fullAssistantRights")

            Dim outOfOfficeEmail As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "outOfOfficeEmail")

            Dim doExchangeEntry As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "doExchangeEntry")

            Dim chargeValue As Decimal = SafeReaders.GetValueAsDecimalOrError(dataReader, "chargeValue")

            ' A null color column falls back to these fixed integer values through the
            ' two-argument If; GetEntriesForCurrentViewNew uses the same defaults.
            Dim foreColor As Integer = If(SafeReaders.GetValueAsInteger(dataReader, "foreColor"), &HFF000000)

            Dim backColor As Integer = If(SafeReaders.GetValueAsInteger(dataReader, "backColor"), &HFFADD8E6)

            Dim entryType As CalendarEntryType = New CalendarEntryType(id, caption, isAbsence, visible, planMode, multipleApproval, fullAssistantRights, outOfOfficeEmail, doExchangeEntry, chargeValue, foreColor, backColor,
                                                                  SafeReaders.GetValueAsString(dataReader, "calendarEntryClassID"), SafeReaders.GetValueAsString(dataReader, "calendarEntryDayTypeID"),
                                                                  SafeReaders.GetValueAsDecimalOrError(dataReader, "dayValue"), SafeReaders.GetValueAsDecimalOrError(dataReader, "hourValue"))
            ' Optional type settings get explicit fallbacks: a null sendEmail becomes False, a
            ' null sortingNumber becomes -2, and a null deputyActivation becomes 2 before the cast
            ' to DeputyTypesOfActivation.
            entryType.SendEmail = If(SafeReaders.GetValueAsBoolean(dataReader, "sendEmail"), False)
            entryType.IsCustom = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "isCustom", True)
            entryType.VisibleInApp = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "visibleInApp", True)
            entryType.ShortName = SafeReaders.GetValueAsString(dataReader, "shortName")
            entryType.RequestMode = SafeReaders.GetValueAsBooleanOrError(dataReader, "requestMode")
            entryType.ApprovalRequired = SafeReaders.GetValueAsBooleanOrError(dataReader, "approvalRequired")
            entryType.IgnoreVisibleALTA = SafeReaders.GetValueAsBooleanOrError(dataReader, "ignoreVisibleALTA")
            entryType.SortingNumber = SafeReaders.GetValueAsIntegerOrDefault(dataReader, "sortingNumber", -2)
            entryType.prioritaet = SafeReaders.GetValueAsIntegerOrDefault(dataReader, "prioritaet", 0)
            entryType.DeputyActivation = CType(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "deputyActivation", 2), DeputyTypesOfActivation)
            entryType.DefaultStatus = New Utils.CalendarEntryChange(SafeReaders.GetValueAsString(dataReader, "defaultStatus"))
            entryType.IsDeleted = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "isDeleted", False)
            entryType.istVerfuegbar = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "istVerfuegbar", False)
            entryType.IsCommentVisible = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "isCommentVisible", True)


            Dim dayTime As New CalendarEntryDayTime(SafeReaders.GetValueAsString(dataReader, "calendarEntryDayTimeID"), SafeReaders.GetValueAsString(dataReader, "calendarEntryDayTime"))

            Dim entry As CalendarEntry
            ' The row's user must be one of the supplied users; First throws
            ' InvalidOperationException if the result holds a row for any other ID. The userID
            ' column is read again for each user compared.
            Dim entryUser As AbsenceUser = users.First(Function(u) u.ID = SafeReaders.GetValueAsULongOrError(dataReader, "userID"))

            ' Unlike GetEntriesForCurrentViewNew, the overtime minutes go straight into the
            ' constructor, and no deputy chain, cut range or cache update is set up.
            entry = New CalendarEntry(SafeReaders.GetValueAsDateTimeOrError(dataReader, "entryStart"), SafeReaders.GetValueAsDateTimeOrError(dataReader, "entryEnd"), SafeReaders.GetValueAsULongOrError(dataReader, "calendarEntryID"), entryType, entryUser, SafeReaders.GetValueAsString(dataReader, "caption"), toUser, dayTime, SafeReaders.GetValueAsIntegerOrDefault(dataReader, "overTimeMinutes", 0), Nothing, "")

            entry.EntryTimeStamp = SafeReaders.GetValueAsDateTimeOrError(dataReader, "entryTimeStamp")

            ' Each row yields exactly one change record, so an entry built here carries only the
            ' change reported in its own row.
            Dim change As CalendarEntryChange = New CalendarEntryChange(SafeReaders.GetValueAsString(dataReader, "calendarEntryChangeTypeID"),
                                                                               SafeReaders.GetValueAsString(dataReader, "calendarEntryChangeType"),
                                                                               SafeReaders.GetValueAsDateTimeOrError(dataReader, "changeDateTime"), changeUser)

            entry.ChangeEntries.Add(change)
            entry.Comment = SafeReaders.GetValueAsString(dataReader, "comment")

            ' A null serial ID or group ID becomes 0.
            entry.SerialID = SafeReaders.GetValueAsULong(dataReader, "serialCalendarEntryID").GetValueOrDefault()
            entry.GroupId = SafeReaders.GetValueAsIntegerOrDefault(dataReader, "groupId", 0)

            result.Add(entry)

        Loop

        Return result

    End Function

    ''' <summary>
    ''' Gibt die Absenzeinträge der angegebenen Benutzer zurück, für die der aktuelle Benutzer einen ausstehenden Eintrag sehen kann.
    ''' </summary>
    Public Function GetPendingEntriesCanView(ByVal users As IEnumerable(Of AbsenceUser), ByVal startDate As Date, ByVal endDate As Date) As CalendarEntryList
        ' Years before FirstUnLockedYear are excluded. If that year is Y and startDate falls in
        ' Y-2, the range starts on 1 January of Y instead; a startDate in Y or later is kept as
        ' is.
        If Me.FirstUnLockedYear > startDate.Year Then
            startDate = New Date(Me.FirstUnLockedYear, 1, 1)
        End If

        ' Loads through the cache-aware reader, which also widens the range to whole days and
        ' applies its own sickness visibility check.
        Dim originalList As CalendarEntryList = GetEntriesForCurrentViewNew(users, startDate, endDate)
        Dim ret As New CalendarEntryList

        For Each entry In originalList
            ' Own entries and entries of users the logged-in user may view are kept outright;
            ' OrElse skips the permission check for own entries.
            If entry.User.ID = LoggedUser.ID OrElse MayViewEntriesOfUser(entry.User) Then
                ret.Add(entry)
            Else
                ' Otherwise the entry is kept only for a deputy whose status is Accepted or
                ' unknownnotified. That status is read from the entry returned by
                ' GetCalendarEntryByID, not from the list's own object, which costs one extra
                ' lookup per such entry.
                If entry.isDeputy(LoggedUser.ID) Then
                    Dim deputyEntry As CalendarEntry = GetCalendarEntryByID(entry.ID, True)
                    If deputyEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.Accepted) OrElse deputyEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.unknownnotified) Then
                        ret.Add(entry)
                    End If
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Gibt die Absenzeinträge der angegebenen Benutzer zurück, für die der aktuelle Benutzer einen ausstehenden Eintrag bearbeiten kann.
    ''' </summary>
    Public Function GetPendingEntriesCanEdit(ByVal users As IEnumerable(Of AbsenceUser), ByVal startDate As Date, ByVal endDate As Date) As CalendarEntryList
        ' Unlike GetPendingEntriesCanView, no FirstUnLockedYear clamp is applied here, so the
        ' range reaches as far back as the caller's startDate.
        Dim originalList As CalendarEntryList = GetEntriesForCurrentViewNew(users, startDate, endDate)
        Dim ret As New CalendarEntryList

        For Each entry In originalList
            ' Own entries pass without calling MayEditEntry; other entries need edit rights or the
            ' same deputy status test used for viewing.
            If entry.User.ID = LoggedUser.ID OrElse MayEditEntry(entry, True) Then
                ret.Add(entry)
            Else
                If entry.isDeputy(LoggedUser.ID) Then
                    Dim deputyEntry As CalendarEntry = GetCalendarEntryByID(entry.ID, True)
                    If deputyEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.Accepted) OrElse deputyEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.unknownnotified) Then
                        ret.Add(entry)
                    End If
                End If
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Gibt die Kalendereinträge der angegebenen Benutzer im angegebenen Datumsbereich zurück und hält sie im Cache.
    ''' </summary>
    Public Function GetEntriesForCurrentViewNew(ByVal users As IEnumerable(Of AbsenceUser), ByVal startDate As Date, ByVal endDate As Date) As CalendarEntryList
        ' With no users nothing is read, and neither cache is touched.
        If Not users.Any() Then Return New CalendarEntryList

        Dim result As New CalendarEntryList
        Dim dataReader As DataTableReader
        Dim rowCount As Integer = 0

        Try
            ' A start in year 1900 is replaced by the date from GetVisibleDateInWeb; any other
            ' start is truncated to midnight.
            If startDate.Year = 1900 Then
                startDate = GetVisibleDateInWeb()
            Else
                startDate = startDate.Date
            End If

            ' The end always becomes the last second of its day, so an end at 08:00 on day E
            ' covers all of E.
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)

            ' Runs before _calEntryCache and _changedCalEntryIDs are consulted in the loop below.
            RefreshCacheUpdateInfo()

            ' Distinct with AbsenceUserByIDComparer removes users sharing an ID, which
            ' ToDictionary would otherwise reject with a duplicate-key exception.
            Dim userCache As Dictionary(Of ULong, AbsenceUser) = users.Distinct(New AbsenceUserByIDComparer).ToDictionary(Function(usr) usr.ID)
            ' ID 0 is seeded so that rows whose deputyID or changerUserID column is null, and
            ' therefore read as 0, resolve from this dictionary.
            If Not userCache.ContainsKey(0UL) Then
                userCache.Add(0UL, GetUser(0UL, False, False, True, False, False, 1))
            End If

            ' These variables live outside the loop. TryGetValue resets its output to Nothing on a
            ' miss, so no user or entry carries over from one row to the next.
            Dim entry As New CalendarEntry
            Dim entryUser As AbsenceUser = Nothing
            Dim deputyUser As AbsenceUser = Nothing
            Dim changeUser As AbsenceUser = Nothing
            Dim table As DataTable
            Dim allUsers As Boolean

            ' Above 20 users one all-users query is run and rows are filtered in memory. Up to 20
            ' users, their IDs are passed to the procedure as a semicolon list. For 21 users,
            ' every row whose userID is not among them is skipped below.
            If users.Count > 20 Then
                table = StoredProceduresManager.GetEntriesForCurrentViewForAllUsers(_language, startDate, endDate, True)
                allUsers = True
            Else
                Dim userList As String = String.Join(";", users.Select(Function(usr) usr.ID))
                table = StoredProceduresManager.GetEntriesForCurrentView(_language, userList, startDate, endDate, LoggedUser.ID, True)
                allUsers = False
            End If

            dataReader = table.CreateDataReader

            Do While dataReader.Read()
                rowCount += 1

                If allUsers Then
                    Dim rowUserID As ULong = SafeReaders.GetValueAsULongOrError(dataReader, "userID")
                    ' Needed only in all-users mode, since that result set also contains rows of
                    ' users outside the requested set.
                    If Not users.Any(Function(u) u.ID = rowUserID) Then Continue Do
                End If

                Dim entryID As ULong = SafeReaders.GetValueAsULongOrError(dataReader, "calendarEntryID")

                ' A cache miss builds a complete entry from the row. A hit reuses the cached
                ' object and reloads it only when its ID is marked as changed.
                If Not _calEntryCache.TryGetValue(entryID, entry) Then
                    Dim id As Integer = SafeReaders.GetValueAsIntegerOrError(dataReader, "calendarEntryTypeID")
                    Dim caption As String = SafeReaders.GetValueAsString(dataReader, "calendarEntryType")
                    Dim isAbsence As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "isAbsence")
                    Dim visible As Boolean? = SafeReaders.GetValueAsBoolean(dataReader, "visible")
                    Dim planMode As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "planMode")
                    Dim multipleApproval As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "multipleApproval")
                    Dim fullAssistantRights As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "fullAssistantRights")
                    Dim outOfOfficeEmail As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "outOfOfficeEmail")
                    Dim doExchangeEntry As Boolean = SafeReaders.GetValueAsBooleanOrError(dataReader, "doExchangeEntry")
                    Dim chargeValue As Decimal = SafeReaders.GetValueAsDecimalOrError(dataReader, "chargeValue")
                    Dim foreColor As Integer = If(SafeReaders.GetValueAsInteger(dataReader, "foreColor"), &HFF000000)
                    Dim backColor As Integer = If(SafeReaders.GetValueAsInteger(dataReader, "backColor"), &HFFADD8E6)

                    Dim entryType As CalendarEntryType = New CalendarEntryType(id, caption, isAbsence, visible, planMode, multipleApproval, fullAssistantRights, outOfOfficeEmail, doExchangeEntry, chargeValue, foreColor, backColor,
                                                                          SafeReaders.GetValueAsString(dataReader, "calendarEntryClassID"), SafeReaders.GetValueAsString(dataReader, "calendarEntryDayTypeID"),
                                                                          SafeReaders.GetValueAsDecimalOrError(dataReader, "dayValue"), SafeReaders.GetValueAsDecimalOrError(dataReader, "hourValue"))
                    entryType.SendEmail = If(SafeReaders.GetValueAsBoolean(dataReader, "sendEmail"), False)
                    entryType.IsCustom = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "isCustom", True)
                    entryType.VisibleInApp = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "visibleInApp", True)
                    entryType.ShortName = SafeReaders.GetValueAsString(dataReader, "shortName")
                    entryType.ClassLabel = SafeReaders.GetValueAsString(dataReader, "calendarEntryClass")
                    entryType.RequestMode = SafeReaders.GetValueAsBooleanOrError(dataReader, "requestMode")
                    entryType.ApprovalRequired = SafeReaders.GetValueAsBooleanOrError(dataReader, "approvalRequired")
                    entryType.IgnoreVisibleALTA = SafeReaders.GetValueAsBooleanOrError(dataReader, "ignoreVisibleALTA")
                    entryType.SortingNumber = SafeReaders.GetValueAsIntegerOrDefault(dataReader, "sortingNumber", -2)
                    entryType.prioritaet = SafeReaders.GetValueAsIntegerOrDefault(dataReader, "prioritaet", 0)
                    entryType.DeputyActivation = CType(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "deputyActivation", 2), DeputyTypesOfActivation)
                    entryType.DefaultStatus = New Utils.CalendarEntryChange(SafeReaders.GetValueAsString(dataReader, "defaultStatus"))
                    entryType.IsDeleted = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "isDeleted", False)
                    entryType.istVerfuegbar = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "istVerfuegbar", False)
                    entryType.IsCommentVisible = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "isCommentVisible", True)
                    ' This path reads more type columns than the overtime reader, including limit,
                    ' notification and rate settings and the class label.
                    entryType.LimitPossible = SafeReaders.GetValueAsBooleanOrError(dataReader, "limitPossible")
                    entryType.LimitValue = SafeReaders.GetValueAsDecimal(dataReader, "limitValue")
                    entryType.LimitType = SafeReaders.GetValueAsIntegerOrError(dataReader, "limitType")
                    entryType.NotificationType = SafeReaders.GetValueAsIntegerOrError(dataReader, "notificationType")
                    entryType.workdayRate = SafeReaders.GetValueAsDecimal(dataReader, "workdayRate")
                    entryType.noWorkdayRate = SafeReaders.GetValueAsDecimal(dataReader, "noWorkdayRate")
                    ' SollZeit is set only when the column holds a value; otherwise the type keeps
                    ' its own default. A value of 480 becomes a TimeSpan of 8 hours.
                    If SafeReaders.GetValueAsInteger(dataReader, "sollZeit").HasValue Then
                        entryType.SollZeit = TimeSpan.FromMinutes(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "sollZeit", 0))
                    End If

                    Dim dayTime As New CalendarEntryDayTime(SafeReaders.GetValueAsString(dataReader, "calendarEntryDayTimeID"), SafeReaders.GetValueAsString(dataReader, "calendarEntryDayTime"))

                    ' A user missing from the cache is loaded once and added, so later rows for
                    ' the same ID reuse that object.
                    Dim entryUserID As ULong = SafeReaders.GetValueAsULongOrError(dataReader, "userID")
                    userCache.TryGetValue(entryUserID, entryUser)
                    If entryUser Is Nothing Then
                        entryUser = GetUser(entryUserID, False, False, True, False, False, 1)
                        userCache.Add(entryUserID, entryUser)
                    End If

                    ' A null deputyID reads as 0 and resolves to the seeded user 0. A new deputy
                    ' is loaded with GetUserOrDefault and stored with Add; the key was just
                    ' reported absent, so Add cannot collide.
                    Dim deputyID As ULong = SafeReaders.GetValueAsULong(dataReader, "deputyID").GetValueOrDefault()
                    If Not userCache.TryGetValue(deputyID, deputyUser) Then
                        deputyUser = GetUserOrDefault(deputyID, False, False)
                        userCache.Add(deputyID, deputyUser)
                    End If

                    Dim changerUserID As ULong = SafeReaders.GetValueAsULong(dataReader, "changerUserID").GetValueOrDefault()
                    ' Unlike the deputy lookup, a key that is present with a Nothing value is
                    ' loaded again here, and the indexer assignment overwrites it instead of
                    ' throwing.
                    userCache.TryGetValue(changerUserID, changeUser)
                    If changeUser Is Nothing Then
                        changeUser = GetUserOrDefault(changerUserID, False, False)
                        userCache(changerUserID) = changeUser
                    End If

                    entry = New CalendarEntry(SafeReaders.GetValueAsDateTimeOrError(dataReader, "entryStart"), SafeReaders.GetValueAsDateTimeOrError(dataReader, "entryEnd"), entryID, entryType, entryUser, SafeReaders.GetValueAsString(dataReader, "caption"), deputyUser, dayTime, 0, Nothing, "")

                    ' Further deputies are read as a chain. deputy2Id is checked only when a first
                    ' deputy exists, deputy3Id only when deputy2Id has a value, and so on up to
                    ' deputy5Id. The first null ID ends the chain, and a missing status column
                    ' becomes DeputyStatus 0.
                    If deputyUser IsNot Nothing Then
                        entry.deputyStatus1 = CType(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "status1", 0), DeputyStatus)
                        Dim nextDeputyID As ULong? = SafeReaders.GetValueAsULong(dataReader, "deputy2Id")
                        If nextDeputyID.HasValue Then
                            entry.Deputy2 = GetUser(nextDeputyID.Value, False, False, True, False, False, 1)
                            entry.deputyStatus2 = CType(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "status2", 0), DeputyStatus)
                            nextDeputyID = SafeReaders.GetValueAsULong(dataReader, "deputy3Id")
                            If nextDeputyID.HasValue Then
                                entry.Deputy3 = GetUser(nextDeputyID.Value, False, False, True, False, False, 1)
                                entry.deputyStatus3 = CType(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "status3", 0), DeputyStatus)
                                nextDeputyID = SafeReaders.GetValueAsULong(dataReader, "deputy4Id")
                                If nextDeputyID.HasValue Then
                                    entry.Deputy4 = GetUser(nextDeputyID.Value, False, False, True, False, False, 1)
                                    entry.deputyStatus4 = CType(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "status4", 0), DeputyStatus)
                                    nextDeputyID = SafeReaders.GetValueAsULong(dataReader, "deputy5Id")
                                    If nextDeputyID.HasValue Then
                                        entry.Deputy5 = GetUser(nextDeputyID.Value, False, False, True, False, False, 1)
                                        entry.deputyStatus5 = CType(SafeReaders.GetValueAsIntegerOrDefault(dataReader, "status5", 0), DeputyStatus)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    Dim change As New CalendarEntryChange(SafeReaders.GetValueAsString(dataReader, "calendarEntryChangeTypeID"),
                                                          SafeReaders.GetValueAsString(dataReader, "calendarEntryChangeType"),
                                                          SafeReaders.GetValueAsDateTimeOrError(dataReader, "changeDateTime"), changeUser)
                    entry.ChangeEntries.Add(change)
                    entry.Comment = SafeReaders.GetValueAsString(dataReader, "comment")
                    ' Null approve count, subtraction flag, overtime, serial and group values
                    ' default to 0 or False.
                    entry.ApproveCount = SafeReaders.GetValueAsInteger(dataReader, "approveCount").GetValueOrDefault()
                    entry.SubtractedFromZE = SafeReaders.GetValueAsBoolean(dataReader, "subtractedFromZE").GetValueOrDefault()
                    entry.OverTime = SafeReaders.GetValueAsIntegerOrDefault(dataReader, "overTimeMinutes", 0)
                    entry.EntryTimeStamp = SafeReaders.GetValueAsDateTimeOrError(dataReader, "entryTimeStamp")
                    entry.SerialID = SafeReaders.GetValueAsULong(dataReader, "serialCalendarEntryID").GetValueOrDefault()
                    entry.GroupId = SafeReaders.GetValueAsIntegerOrDefault(dataReader, "groupId", 0)
                    entry.IstOverTimeCustom = SafeReaders.GetValueAsBooleanOrDefault(dataReader, "isOverTimeCustom", False)

                    ' The return value replaces entry, and EntryDays are then calculated on the
                    ' returned object.
                    entry = ReplaceWithAbsencePresence(entry)
                    entry.EntryDays = GetEntryDaysWithCalculation(entry)

                    ' The cut range clips the entry to the requested window while EntryStart and
                    ' EntryEnd stay unchanged. For example, an entry from day 1 to day 10 read for
                    ' days 3 to 5 gets CutStart at day 3 00:00 and CutEnd at day 5 23:59:59.
                    If entry.EntryStart < startDate Then
                        entry.CutStart = startDate
                    Else
                        entry.CutStart = entry.EntryStart
                    End If
                    If entry.EntryEnd > endDate Then
                        entry.CutEnd = endDate
                    Else
                        entry.CutEnd = entry.EntryEnd
                    End If

                    ' Sickness entries the user may not view are neither cached nor returned.
                    ' Every other entry with a nonzero ID is added to or overwritten in the cache,
                    ' and an entry with ID 0 is returned without being cached.
                    If (entry.Type.IsSickness AndAlso MayViewSicknessEntry(entry)) OrElse Not entry.Type.IsSickness Then
                        If entry.ID <> 0 Then
                            If _calEntryCache.ContainsKey(entry.ID) Then
                                _calEntryCache(entry.ID) = entry
                            Else
                                _calEntryCache.Add(entry.ID, entry)
                            End If
                        End If
                        result.Add(entry)
                    End If

                    ' The ID is cleared from the changed set because the entry was just rebuilt
                    ' from current row data.
                    _changedCalEntryIDs.Remove(entryID)
                Else
                    ' A cached entry marked as changed is reloaded through GetCalendarEntryByID
                    ' and written back to the cache before use.
                    If _changedCalEntryIDs.Contains(entryID) Then
                        entry = GetCalendarEntryByID(entryID, True)
                        _calEntryCache(entry.ID) = entry
                        _changedCalEntryIDs.Remove(entryID)
                    End If

                    ' The cut range is recomputed on the cached object itself, so an entry already
                    ' handed out by an earlier call gets this call's CutStart and CutEnd.
                    If entry.EntryStart < startDate Then
                        entry.CutStart = startDate
                    Else
                        entry.CutStart = entry.EntryStart
                    End If
                    If entry.EntryEnd > endDate Then
                        entry.CutEnd = endDate
                    Else
                        entry.CutEnd = entry.EntryEnd
                    End If

                    ' On this path MayViewSicknessEntry decides for every cached entry, not only
                    ' for sickness types.
                    If MayViewSicknessEntry(entry) Then
                        result.Add(entry)
                    End If
                End If
            Loop
        Catch ex As Exception
            ' Any exception while reading is logged and turned into an empty list, so callers
            ' cannot tell a failure apart from a range without entries.
            AppLogManager.Error(ex, LogAppModul.General)
            Return New CalendarEntryList
        End Try

        Return result
    End Function

#End Region

#Region "Get List of Years"

    ''' <summary>
    ''' Returns the distinct years that have calendar entries in ascending order, always including
    ''' the current year even when no entry exists for it.
    ''' </summary>
    Public Function GetCalendarEntriesYearsList() As SortedSet(Of Integer)
        Dim startTime As DateTime = DateTime.Now
        Dim result As New SortedSet(Of Integer)

        Dim currentYear As Integer = Date.Now.Year

        Dim sql As String = String.Empty

        ' Only the MSSQL engine has a query; Unknown and every other engine throw
        ' NotImplementedException before the database is queried.
        Select Case _connection.Engine
            Case DbEngine.Unknown
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_GetCalendarEntriesYearsList)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dt As DataTable = _connection.ThreadSafeQueryCommand(sql, True)
        Dim dr As DataTableReader = dt.CreateDataReader

        While dr.Read
            result.Add(SafeReaders.GetValueAsIntegerOrError(dr, "Year"))
        End While

        ' SortedSet ignores duplicates and keeps ascending order, so adding the current year only
        ' fills a gap.
        If Not result.Contains(currentYear) Then result.Add(currentYear)
        ' The call count and total elapsed time are accumulated across calls in UtilsGlobalCache
        ' and written to the console after each call.
        UtilsGlobalCache.counttest += 1
        UtilsGlobalCache.timetest += (DateTime.Now - startTime)
        If result IsNot Nothing Then
            Console.WriteLine($"****************** GetCalendarEntriesYearsList: {UtilsGlobalCache.counttest};  {Math.Round(UtilsGlobalCache.timetest.TotalMilliseconds)}; result.count = {result.Count} ")
        Else
            Console.WriteLine($"****************** GetCalendarEntriesYearsList: {UtilsGlobalCache.counttest};  {Math.Round(UtilsGlobalCache.timetest.TotalMilliseconds)}; result is null")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Lists the years that have VacationLimit rows between 1901 and 2199. It covers one user when
    ''' usr.ID is positive and all users otherwise.
    ''' </summary>
    Public Function GetUsersYearsList(ByVal usr As User, Optional dontAddMissingDbEntries As Boolean = False) As List(Of Integer)
        Dim result As New List(Of Integer)

        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Unknown
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                If usr.ID > 0 Then
                    sql = "SELECT DISTINCT vacationYear FROM VacationLimit WHERE vacationYear BETWEEN 1901 AND 2199 AND userID = " & CStr(usr.ID) & " ORDER BY vacationYear ASC"
                Else
                    sql = "SELECT DISTINCT vacationYear FROM VacationLimit WHERE vacationYear BETWEEN 1901 AND 2199 ORDER BY vacationYear ASC"
                End If
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dt As DataTable = _connection.ThreadSafeQueryCommand(sql, True)
        Dim dr As DataTableReader = dt.CreateDataReader

        While dr.Read
            result.Add(SafeReaders.GetValueAsIntegerOrError(dr, "vacationYear"))
        End While

        ' For a specific user, past years and the current year always stay, but a future year
        ' stays only if _dbinfo.VacationLimitExists confirms it. With current year C and rows for
        ' C-1, C and C+1, C+1 is dropped unless that check returns True.
        If usr.ID > 0 Then
            result = result.FindAll(Function(y) y <= Date.Now.Year OrElse _dbinfo.VacationLimitExists(usr, y, Nothing))
        End If
        ' The list is sorted after the filter, so callers always receive years in ascending order.
        result.Sort()
        Return result
    End Function
#End Region

#Region "Get List of Entry Change Types"

    ''' <summary>
    ''' Builds one CalendarEntryChange per change type in the current language, each with
    ''' Date.MinValue as its time and no changing user, so the items describe types rather than real
    ''' changes.
    ''' </summary>
    <Obsolete("Useless")>
    Public Function GetCalendarEntryChangeTypes() As CalendarEntryChangeList
        Dim result As New CalendarEntryChangeList


        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Unknown
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The current language is inserted into the resource query as its first format
                ' argument.
                sql = String.Format(My.Resources.MSSQL_GetCalendarEntryChangeTypes, _language)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim dt As DataTable = _connection.ThreadSafeQueryCommand(sql, True)
        Dim dr As DataTableReader = dt.CreateDataReader

        While dr.Read
            Dim entry As New CalendarEntryChange(SafeReaders.GetValueAsString(dr, "calendarEntryChangeTypeID"), SafeReaders.GetValueAsString(dr, "calendarEntryChangeType"), Date.MinValue, Nothing)
            result.Add(entry)

        End While

        Return result
    End Function

#End Region

End Class
