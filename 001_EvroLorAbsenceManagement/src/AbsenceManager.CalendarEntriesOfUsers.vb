' Loads calendar entries for a set of users over a date range and turns each row from the
' stored-procedure result into a CalendarEntry with its type, day time, deputies and latest
' change. GetCalendarEntriesOfUsers sends a request for only the logged-in user over a recent
' range to GetCalendarEntriesOfLoggedUser. Other requests use the shared _calEntryCache: a cached
' entry is reused unless its ID is in _changedCalEntryIDs, and a new entry is built from the row
' and stored in the cache. GetCalendarEntriesOfLoggedUser_LocalCache reads the same procedure for
' the logged user only, builds every row afresh and never touches the cache. Both methods add
' elapsed time to the shared count, t1 and t2 fields.
Imports System.Data.SqlTypes
Imports System.Security.Cryptography
Imports EvroLor.Utils
Imports EvroLor.Common
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils.Data.DB

Partial Public Class AbsenceManager

    Public Function GetCalendarEntriesOfUsers(users As IEnumerable(Of AbsenceUser), startDate As Date, endDate As Date, Optional overrideAuthenticated As Boolean = False, Optional adjustDates As Boolean = True, Optional loadInvisibles As Boolean = True, Optional preFillCache As Boolean = False, Optional ohneAusZahlung As Boolean = False) As CalendarEntryList
        ' An empty user set returns an empty list, and so does a caller who is not authenticated
        ' unless overrideAuthenticated is True. Nothing is queried in either case.
        If Not users.Any OrElse (Not (overrideAuthenticated) AndAlso (Not (LoggedUser.Authenticated))) Then Return New CalendarEntryList
        ' With adjustDates the range is widened to whole days. A start of 14:30 becomes 00:00 on
        ' the same day, and an end of 09:00 becomes 23:59:59 on its own day. Rows ending during
        ' that last day are therefore included.
        If adjustDates Then
            startDate = startDate.Date
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)
        End If

        ' The request goes to GetCalendarEntriesOfLoggedUser only when it is for exactly the
        ' logged-in user, ohneAusZahlung is False, and the start month is later than the month
        ' twelve months before now.
        ' Older ranges, or several users, take the general path below.
        If users.Count = 1 And users(0).ID = LoggedUser.ID AndAlso Not ohneAusZahlung Then If DateTimeUtil.GetStartOfMonth(startDate) > DateTimeUtil.GetStartOfMonth(DateTime.Now.AddMonths(-12)) Then Return GetCalendarEntriesOfLoggedUser(startDate, endDate, loadInvisibles)

        ' This is called before _calEntryCache and _changedCalEntryIDs are consulted in the read
        ' loop below.
        RefreshCacheUpdateInfo()


        ' userDict maps a user ID to its AbsenceUser. It resolves each row's owner, deputy and
        ' changer without a lookup per row. Key 0 is added in every branch, because a null
        ' deputyID or changerUserID is read as 0 below.
        Dim userDict As Dictionary(Of ULong, AbsenceUser)
        ' With the data cache on, each requested user is reloaded through GetUser. The users
        ' passed in must not repeat an ID here, because Dictionary.Add throws on a duplicate key.
        If preFillCache Then
            If GlobalParameterManager.DataCacheOnOff() Then
                userDict = New Dictionary(Of ULong, AbsenceUser)
                For Each user As AbsenceUser In users
                    Dim usr As AbsenceUser = GetUser(user.ID, False, False, True, False, False, 1)
                    userDict.Add(user.ID, usr)
                    If Not userDict.ContainsKey(0) Then userDict.Add(0, GetUser(0UL, False, False, True, False, False, 1))
                Next
            Else
                ' With the data cache off, the whole list from GetUserList(1, 0) is loaded so that
                ' deputies and changers are found too. ToDictionary throws if that list holds two
                ' users with the same ID.
                Dim allUsers As List(Of AbsenceUser) = GetUserList(1, 0)
                userDict = allUsers.ToDictionary(Of ULong)(Function(usr) usr.ID)

                If Not userDict.ContainsKey(0) Then userDict.Add(0, GetUser(0UL, False, False, True, False, False, 1))
            End If
        Else
            ' Distinct with AbsenceUserByIDComparer collapses repeated IDs first, so that
            ' ToDictionary does not throw on duplicates in the caller's sequence.
            userDict = users.Distinct(New AbsenceUserByIDComparer).ToDictionary(Of ULong)(Function(usr) usr.ID)

            If Not userDict.ContainsKey(0) Then userDict.Add(0, GetUser(0UL, False, False, True, False, False, 1))
        End If

        Dim result As New CalendarEntryList

        ' The stored procedure receives the IDs as one semicolon-separated string. For example,
        ' users 5, 12 and 40 become "5;12;40". Only the caller's users are sent, even when
        ' userDict holds all users.
        Dim userIDsString As String = String.Join(";", users.Select(Function(usr) usr.ID))


        ' entry is the out target of TryGetValue and is overwritten for each row.
        Dim entry As New CalendarEntry

        Dim entryType As CalendarEntryType

        Dim dayTime As CalendarEntryDayTime

        Dim entryUser As AbsenceUser = Nothing

        Dim entryDeputy As AbsenceUser = Nothing
        Dim change As CalendarEntryChange
        Dim changerUser As AbsenceUser = Nothing


        Dim startTime As Date

        ' The timing below adds the stored-procedure time to t2 and the whole run to t1, and each
        ' call increments count.
        startTime = Date.Now

        count += 1

        ' The stored procedure runs with the current language and the adjusted range.
        ' loadInvisibles is passed on unchanged.
        Dim dt As DataTable = StoredProceduresManager.GetCalendarEntriesOfUsers(_language, userIDsString, startDate, endDate, loadInvisibles)
        t2 += Date.Now - startTime
        Dim r As DataTableReader = dt.CreateDataReader
        While r.Read
            Dim calEntryID As ULong = SafeReaders.GetValueAsUlongOrError(r, "calendarEntryID")
            ' On a cache miss the full entry is built from the row's columns. On a hit the cached
            ' object is reused and only its cut range and filters are applied.
            If _calEntryCache.TryGetValue(calEntryID, entry) = False Then

                'no cache hit, need to create new entry and maybe add it to cache

                Dim calEntryTypeID As Integer = SafeReaders.GetValueAsIntegerOrError(r, "calendarEntryTypeID")
                Dim calEntryType As String = SafeReaders.GetValueAsString(r, "calendarEntryType")
                Dim isAbsence As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "isAbsence")
                Dim visible As Boolean? = SafeReaders.GetValueAsBoolean(r, "visible")
                Dim planMode As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "planMode")
                Dim multipleApproval As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "multipleApproval")
                Dim fullAssistantRights As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "fullAssistantRights")
                Dim outOfOfficeEmail As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "outOfOfficeEmail")
                Dim doExchangeEntry As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "doExchangeEntry")
                Dim chargeValue As Decimal = SafeReaders.GetValueAsDecimalOrError(r, "chargeValue")
                ' When the colour columns are null, the fixed integer defaults shown are used
                ' instead.
                Dim foreColor As Integer = If(SafeReaders.GetValueAsInteger(r, "foreColor"), -16777216)
                Dim backColor As Integer = If(SafeReaders.GetValueAsInteger(r, "backColor"), -5383962)
                Dim calEntryClassID As String = SafeReaders.GetValueAsString(r, "calendarEntryClassID")
                Dim calEntryClass As String = SafeReaders.GetValueAsString(r, "calendarEntryClass")
                Dim calEntryDayTypeID As String = SafeReaders.GetValueAsString(r, "calendarEntryDayTypeID")
                Dim dayValue As Decimal = SafeReaders.GetValueAsDecimalOrError(r, "dayValue")
                Dim hourValue As Decimal = SafeReaders.GetValueAsDecimalOrError(r, "hourValue")
                Dim requestMode As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "requestMode")
                Dim approvalRequired As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "approvalRequired")
                ' A null sortingNumber becomes -2 and a null deputyActivation becomes 2.
                Dim calSortingNumber As Integer = SafeReaders.GetValueAsIntegerOrDefault(r, "sortingNumber", -2)
                Dim deputyActivation As DeputyTypesOfActivation = SafeReaders.GetValueAsIntegerOrDefault(r, "deputyActivation", 2)
                Dim defaultStatus As New CalendarEntryChange(SafeReaders.GetValueAsString(r, "defaultStatus"))
                Dim calIsdeleted As Boolean = SafeReaders.GetValueAsBooleanOrDefault(r, "isDeleted", False)
                Dim isVerfu As Boolean = SafeReaders.GetValueAsBooleanOrDefault(r, "istVerfuegbar", False)
                ' sollZeit stays nullable so that the type's SollZeit is set only when the column
                ' has a value.
                Dim sollZeit As Integer?
                sollZeit = SafeReaders.GetValueAsInteger(r, "sollZeit")

                Dim isCommentVisible As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "isCommentVisible")
                Dim limitPossible As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "limitPossible")
                Dim limitValue As Decimal = SafeReaders.GetValueAsDecimal(r, "limitValue")
                Dim limitType As Integer = SafeReaders.GetValueAsIntegerOrError(r, "limitType")
                Dim notificationType As Integer = SafeReaders.GetValueAsIntegerOrError(r, "notificationType")
                Dim workDayRate As Decimal = SafeReaders.GetValueAsDecimal(r, "workdayRate")
                Dim noWorkdayRate As Decimal = SafeReaders.GetValueAsDecimal(r, "noWorkdayRate")
                entryType = New CalendarEntryType(calEntryTypeID, calEntryType, isAbsence, visible, planMode, multipleApproval, fullAssistantRights, outOfOfficeEmail, doExchangeEntry,
                                                  chargeValue, foreColor, backColor, calEntryClassID, calEntryDayTypeID, dayValue, hourValue)
                ' A null sendEmail is treated as False. A null isCustom or visibleInApp is treated
                ' as True.
                entryType.SendEmail = SafeReaders.GetValueAsBoolean(r, "sendEmail").GetValueOrDefault
                entryType.IsCustom = SafeReaders.GetValueAsBooleanOrDefault(r, "isCustom", True)
                entryType.VisibleInApp = SafeReaders.GetValueAsBooleanOrDefault(r, "visibleInApp", True)
                entryType.ShortName = SafeReaders.GetValueAsString(r, "shortName")
                entryType.ClassLabel = calEntryClass
                entryType.RequestMode = requestMode
                entryType.ApprovalRequired = approvalRequired
                Dim ignoreVisibleALTA As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "ignoreVisibleALTA")
                entryType.IgnoreVisibleALTA = ignoreVisibleALTA
                entryType.SortingNumber = calSortingNumber
                entryType.prioritaet = SafeReaders.GetValueAsIntegerOrDefault(r, "prioritaet", 0)
                entryType.DeputyActivation = deputyActivation
                entryType.DefaultStatus = defaultStatus
                entryType.IsDeleted = calIsdeleted
                entryType.istVerfuegbar = isVerfu
                ' The minute count becomes a TimeSpan, so 480 gives 8 hours. When the column is
                ' null, SollZeit is not assigned.
                If (sollZeit).HasValue Then
                    entryType.SollZeit = TimeSpan.FromMinutes(SafeReaders.GetValueAsIntegerOrDefault(r, "sollZeit", 0))
                End If

                entryType.IsCommentVisible = isCommentVisible
                entryType.LimitPossible = limitPossible
                entryType.LimitValue = limitValue
                entryType.LimitType = limitType
                entryType.NotificationType = notificationType

                entryType.workdayRate = workDayRate
                entryType.noWorkdayRate = noWorkdayRate

                dayTime = New CalendarEntryDayTime(SafeReaders.GetValueAsString(r, "calendarEntryDayTimeID"), SafeReaders.GetValueAsString(r, "calendarEntryDayTime"))

                Dim entryUserID As ULong = SafeReaders.GetValueAsUlongOrError(r, "userID")
                ' An owner missing from userDict is only logged. The entry is still built with a
                ' Nothing user.
                userDict.TryGetValue(entryUserID, entryUser)
                If entryUser Is Nothing Then
                    AppLogManager.Important("GetCalendarEntriesOfUsers; entryUser is null")
                End If


                ' A null deputyID becomes 0 and is found under the prefilled key 0. An unknown ID
                ' is loaded once through GetUserOrDefault and stored in userDict, so later rows
                ' with the same deputy reuse it.
                Dim deputyID As ULong = SafeReaders.GetValueAsUlong(r, "deputyID").GetValueOrDefault
                userDict.TryGetValue(deputyID, entryDeputy)
                If entryDeputy Is Nothing Then
                    entryDeputy = GetUserOrDefault(deputyID, False, False)
                    userDict(deputyID) = entryDeputy
                End If

                ' The changer is resolved the same way as the deputy. Null becomes 0, and an
                ' unknown ID is loaded once and kept in userDict.
                Dim changerUserID As ULong = SafeReaders.GetValueAsUlong(r, "changerUserID").GetValueOrDefault
                userDict.TryGetValue(changerUserID, changerUser)
                If changerUser Is Nothing Then
                    changerUser = GetUserOrDefault(changerUserID, False, False)
                    userDict(changerUserID) = changerUser
                End If


                ' With ohneAusZahlung, rows whose type is IstAusZahlung, IstGutSchrift or
                ' IstReduzierung produce no entry and are not cached. Their ID also stays in
                ' _changedCalEntryIDs, because the Remove below runs only in the Else branch.
                If ohneAusZahlung AndAlso (entryType.IstAusZahlung OrElse entryType.IstGutSchrift OrElse entryType.IstReduzierung) Then
                    'nichts tun
                Else
                    entry = New CalendarEntry(SafeReaders.GetValueAsDateTimeOrError(r, "entryStart"), SafeReaders.GetValueAsDateTimeOrError(r, "entryEnd"), calEntryID, entryType, entryUser, SafeReaders.GetValueAsString(r, "caption"), entryDeputy, dayTime, 0, Nothing, "")
                    ' Further deputies are read in a chain and stop at the first missing one. If
                    ' deputy2Id and deputy3Id are set but deputy4Id is null, only Deputy2 and
                    ' Deputy3 are filled, even when deputy5Id has a value. Deputies 2 to 5 come
                    ' from GetUser, not from userDict.
                    If entryDeputy IsNot Nothing Then
                        entry.deputyStatus1 = SafeReaders.GetValueAsIntegerOrDefault(r, "status1", 0)
                        Dim deputy2ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy2Id")
                        If deputy2ID.HasValue Then
                            entry.Deputy2 = GetUser(deputy2ID.Value, False, False, True, False, False, 1)
                            entry.deputyStatus2 = SafeReaders.GetValueAsIntegerOrDefault(r, "status2", 0)
                            Dim deputy3ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy3Id")
                            If deputy3ID.HasValue Then
                                entry.Deputy3 = GetUser(deputy3ID.Value, False, False, True, False, False, 1)
                                entry.deputyStatus3 = SafeReaders.GetValueAsIntegerOrDefault(r, "status3", 0)
                                Dim deputy4ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy4Id")
                                If deputy4ID.HasValue Then
                                    entry.Deputy4 = GetUser(deputy4ID.Value, False, False, True, False, False, 1)
                                    entry.deputyStatus4 = SafeReaders.GetValueAsIntegerOrDefault(r, "status4", 0)
                                    Dim deputy5ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy5Id")
                                    If deputy5ID.HasValue Then
                                        entry.Deputy5 = GetUser(deputy5ID.Value, False, False, True, False, False, 1)
                                        entry.deputyStatus5 = SafeReaders.GetValueAsIntegerOrDefault(r, "status5", 0)
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Each built entry carries the single change described by this row's change
                    ' columns.
                    change = New CalendarEntryChange(SafeReaders.GetValueAsString(r, "calendarEntryChangeTypeID"), SafeReaders.GetValueAsString(r, "calendarEntryChangeType"), SafeReaders.GetValueAsDateTimeOrError(r, "changeDateTime"), changerUser)
                    entry.ChangeEntries.Add(change)
                    entry.Comment = SafeReaders.GetValueAsString(r, "comment")
                    entry.StartNachmittag = SafeReaders.GetValueAsBoolean(r, "StartNachmittag").GetValueOrDefault
                    entry.EndVormittag = SafeReaders.GetValueAsBoolean(r, "EndVormittag").GetValueOrDefault
                    entry.ApproveCount = SafeReaders.GetValueAsInteger(r, "approveCount").GetValueOrDefault
                    entry.SubtractedFromZE = SafeReaders.GetValueAsBoolean(r, "subtractedFromZE").GetValueOrDefault

                    ' EntryDays is computed once the entry's dates, type and half-day flags are
                    ' set on it.
                    entry.EntryDays = GetEntryDaysWithCalculation(entry)
                    entry.OverTime = SafeReaders.GetValueAsIntegerOrDefault(r, "overTimeMinutes", 0)
                    entry.EntryTimeStamp = SafeReaders.GetValueAsDateTimeOrError(r, "entryTimeStamp")
                    entry.SerialID = SafeReaders.GetValueAsUlong(r, "serialCalendarEntryID").GetValueOrDefault
                    entry.GroupId = SafeReaders.GetValueAsIntegerOrDefault(r, "groupId", 0)
                    entry.IstOverTimeCustom = SafeReaders.GetValueAsBooleanOrDefault(r, "isOverTimeCustom", False)
                    ' CutStart and CutEnd clamp the entry to the requested window. For example, an
                    ' entry from day 1 to day 10 queried for day 5 to day 31 gets CutStart of day
                    ' 5 at 00:00 and keeps its own end as CutEnd.
                    If entry.EntryStart < startDate Then
                        'cut down entry because it starts before selected time range
                        entry.CutStart = startDate
                    Else
                        entry.CutStart = entry.EntryStart
                    End If

                    If entry.EntryEnd > endDate Then
                        'cut down entry because it ends behind selected time range
                        entry.CutEnd = endDate
                    Else
                        entry.CutEnd = entry.EntryEnd
                    End If

                    ' The object returned by ReplaceWithAbsencePresence replaces entry. That
                    ' returned object is the one checked, cached and returned.
                    entry = ReplaceWithAbsencePresence(entry)

                    ' AndAlso binds tighter than OrElse. Non-sickness entries always pass, and a
                    ' sickness entry passes only when MayViewSicknessEntry allows it.
                    If entry.Type.IsSickness AndAlso MayViewSicknessEntry(entry) OrElse Not entry.Type.IsSickness Then
                        ' An entry with ID 0 is neither cached nor returned. An existing cache
                        ' slot is overwritten, so a rebuilt row replaces the older object.
                        If entry.ID <> 0 Then
                            'only add or replace entry in cache, if its type is visible
                            If _calEntryCache.ContainsKey(entry.ID) Then
                                _calEntryCache(entry.ID) = entry
                            Else
                                _calEntryCache.Add(entry.ID, entry)
                            End If
                            result.Add(entry)
                        End If
                    End If

                    'mark as no longer changed (at least at the start of the loop)
                    _changedCalEntryIDs.Remove(calEntryID)
                End If

            Else
                'cache hit

                If _changedCalEntryIDs.Contains(calEntryID) Then
                    ' A cached entry marked as changed is reloaded through GetCalendarEntryByID.
                    ' It replaces the cache slot and is unmarked, so later calls use it directly.
                    entry = GetCalendarEntryByID(calEntryID, True)
                    _calEntryCache(entry.ID) = entry
                    _changedCalEntryIDs.Remove(calEntryID)
                End If

                ' The cut range is recomputed because the cached entry may hold CutStart and
                ' CutEnd from a call with a different window.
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

                ' The same ohneAusZahlung type filter as the miss path applies to cached entries.
                If ohneAusZahlung AndAlso (entry.Type.IstAusZahlung OrElse entry.Type.IstGutSchrift OrElse entry.Type.IstReduzierung) Then
                    'nichts tun
                Else


                    ' On a hit, the entry is added only if MayViewSicknessEntry returns True for
                    ' it, whatever its type. The ID 0 check from the miss path is not repeated
                    ' here.
                    If MayViewSicknessEntry(entry) Then
                        result.Add(entry)
                    End If
                End If

            End If
        End While
        r.Close()

        t1 += Date.Now - startTime
        t1 = New TimeSpan
        t2 = New TimeSpan

        Return result
    End Function

    ''' <summary>
    ''' Builds the logged user's entries for cacheStart to cacheEnd directly from the stored
    ''' procedure, always including invisible types. It neither reads nor writes _calEntryCache or
    ''' _changedCalEntryIDs. Every row yields a new entry with no CutStart or CutEnd and no
    ''' ohneAusZahlung filter. Each entry's user is LoggedUserForCache rather than a user looked up
    ''' from the row.
    ''' </summary>
    Public Function GetCalendarEntriesOfLoggedUser_LocalCache(cacheStart As DateTime, cacheEnd As DateTime) As CalendarEntryList
        Dim result As New CalendarEntryList

        Dim userIDsString As String = LoggedUser.ID.ToString


        Dim entry As New CalendarEntry

        Dim entryType As CalendarEntryType

        Dim dayTime As CalendarEntryDayTime

        ' Every entry built below gets this object as its user.
        Dim entryCreator As AbsenceUser = LoggedUserForCache

        Dim entryDeputy As AbsenceUser = Nothing
        Dim change As CalendarEntryChange
        Dim changerUser As AbsenceUser = Nothing

        Dim startTime As Date

        startTime = Date.Now

        count += 1

        ' Only the logged user's ID is sent, and True requests invisible entry types as well.
        Dim dt As DataTable = StoredProceduresManager.GetCalendarEntriesOfUsers(_language, userIDsString, cacheStart, cacheEnd, True)
        t2 += Date.Now - startTime
        Dim r As DataTableReader = dt.CreateDataReader
        While r.Read
            Dim calEntryID As ULong = SafeReaders.GetValueAsUlongOrError(r, "calendarEntryID")
            Dim calEntryTypeID As Integer = SafeReaders.GetValueAsIntegerOrError(r, "calendarEntryTypeID")
            Dim calEntryType As String = SafeReaders.GetValueAsString(r, "calendarEntryType")
            Dim isAbsence As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "isAbsence")
            Dim visible As Boolean? = SafeReaders.GetValueAsBoolean(r, "visible")
            Dim planMode As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "planMode")
            Dim multipleApproval As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "multipleApproval")
            Dim fullAssistantRights As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "fullAssistantRights")
            Dim outOfOfficeEmail As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "outOfOfficeEmail")
            Dim doExchangeEntry As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "doExchangeEntry")
            Dim chargeValue As Decimal = SafeReaders.GetValueAsDecimalOrError(r, "chargeValue")
            Dim foreColor As Integer = If(SafeReaders.GetValueAsInteger(r, "foreColor"), -16777216)
            Dim backColor As Integer = If(SafeReaders.GetValueAsInteger(r, "backColor"), -5383962)
            Dim calEntryClassID As String = SafeReaders.GetValueAsString(r, "calendarEntryClassID")
            Dim calEntryClass As String = SafeReaders.GetValueAsString(r, "calendarEntryClass")
            Dim calEntryDayTypeID As String = SafeReaders.GetValueAsString(r, "calendarEntryDayTypeID")
            Dim dayValue As Decimal = SafeReaders.GetValueAsDecimalOrError(r, "dayValue")
            Dim hourValue As Decimal = SafeReaders.GetValueAsDecimalOrError(r, "hourValue")
            Dim requestMode As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "requestMode")
            Dim approvalRequired As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "approvalRequired")
            Dim calSortingNumber As Integer = SafeReaders.GetValueAsIntegerOrDefault(r, "sortingNumber", -2)
            Dim deputyActivation As DeputyTypesOfActivation = SafeReaders.GetValueAsIntegerOrDefault(r, "deputyActivation", 2)
            Dim defaultStatus As New CalendarEntryChange(SafeReaders.GetValueAsString(r, "defaultStatus"))
            Dim calIsdeleted As Boolean = SafeReaders.GetValueAsBooleanOrDefault(r, "isDeleted", False)
            Dim isVerfu As Boolean = SafeReaders.GetValueAsBooleanOrDefault(r, "istVerfuegbar", False)

            ' Unlike GetCalendarEntriesOfUsers, a null isCommentVisible defaults to True here.
            Dim isCommentVisible As Boolean = SafeReaders.GetValueAsBooleanOrDefault(r, "isCommentVisible", True)
            Dim limitPossible As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "limitPossible")
            Dim limitValue As Decimal = SafeReaders.GetValueAsDecimal(r, "limitValue")
            Dim limitType As Integer = SafeReaders.GetValueAsIntegerOrError(r, "limitType")
            Dim notificationType As Integer = SafeReaders.GetValueAsIntegerOrError(r, "notificationType")
            Dim workDayRate As Decimal = SafeReaders.GetValueAsDecimal(r, "workdayRate")
            Dim noWorkdayRate As Decimal = SafeReaders.GetValueAsDecimal(r, "noWorkdayRate")
            Dim sollZeit As Integer?
            sollZeit = SafeReaders.GetValueAsInteger(r, "sollZeit")
            entryType = New CalendarEntryType(calEntryTypeID, calEntryType, isAbsence, visible, planMode, multipleApproval, fullAssistantRights, outOfOfficeEmail, doExchangeEntry, chargeValue,
                                              foreColor, backColor, calEntryClassID, calEntryDayTypeID, dayValue, hourValue)
            entryType.SendEmail = SafeReaders.GetValueAsBoolean(r, "sendEmail").GetValueOrDefault
            entryType.IsCustom = SafeReaders.GetValueAsBooleanOrDefault(r, "isCustom", True)
            entryType.VisibleInApp = SafeReaders.GetValueAsBooleanOrDefault(r, "visibleInApp", True)
            entryType.ShortName = SafeReaders.GetValueAsString(r, "shortName")
            entryType.ClassLabel = calEntryClass
            entryType.RequestMode = requestMode
            entryType.ApprovalRequired = approvalRequired
            Dim ignoreVisibleALTA As Boolean = SafeReaders.GetValueAsBooleanOrError(r, "ignoreVisibleALTA")
            entryType.IgnoreVisibleALTA = ignoreVisibleALTA
            entryType.SortingNumber = calSortingNumber
            entryType.prioritaet = SafeReaders.GetValueAsIntegerOrDefault(r, "prioritaet", 0)
            entryType.DeputyActivation = deputyActivation
            entryType.DefaultStatus = defaultStatus
            entryType.IsDeleted = calIsdeleted
            entryType.istVerfuegbar = isVerfu

            entryType.IsCommentVisible = isCommentVisible
            entryType.LimitPossible = limitPossible
            entryType.LimitValue = limitValue
            entryType.LimitType = limitType
            entryType.NotificationType = notificationType

            entryType.workdayRate = workDayRate
            entryType.noWorkdayRate = noWorkdayRate
            If (sollZeit).HasValue Then
                entryType.SollZeit = TimeSpan.FromMinutes(SafeReaders.GetValueAsIntegerOrDefault(r, "sollZeit", 0))
            End If

            dayTime = New CalendarEntryDayTime(SafeReaders.GetValueAsString(r, "calendarEntryDayTimeID"), SafeReaders.GetValueAsString(r, "calendarEntryDayTime"))

            Dim entryUserID As ULong = SafeReaders.GetValueAsUlongOrError(r, "userID")
            Dim deputyID As ULong = SafeReaders.GetValueAsUlong(r, "deputyID").GetValueOrDefault
            ' There is no dictionary in this method, so each row calls GetUserOrDefault for its
            ' deputy and changer. A null column is passed as 0.
            entryDeputy = GetUserOrDefault(deputyID, False, False)

            Dim changerUserID As ULong = SafeReaders.GetValueAsUlong(r, "changerUserID").GetValueOrDefault
            changerUser = GetUserOrDefault(changerUserID, False, False)

            entry = New CalendarEntry(SafeReaders.GetValueAsDateTimeOrError(r, "entryStart"), SafeReaders.GetValueAsDateTimeOrError(r, "entryEnd"), calEntryID, entryType, entryCreator,
                                      SafeReaders.GetValueAsString(r, "caption"), entryDeputy, dayTime, 0, Nothing, "")
            ' Because a null deputyID becomes 0, the further deputies are read only when a first
            ' deputy exists. They follow the same chain as above, stopping at the first missing
            ' ID, and no deputy statuses are read.
            If deputyID > 0 Then
                Dim deputy2ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy2Id")
                If deputy2ID.HasValue Then
                    entry.Deputy2 = GetUser(deputy2ID.Value, False, False, True, False, False, 1)
                    Dim deputy3ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy3Id")
                    If deputy3ID.HasValue Then
                        entry.Deputy3 = GetUser(deputy3ID.Value, False, False, True, False, False, 1)
                        Dim deputy4ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy4Id")
                        If deputy4ID.HasValue Then
                            entry.Deputy4 = GetUser(deputy4ID.Value, False, False, True, False, False, 1)
                            Dim deputy5ID As ULong? = SafeReaders.GetValueAsUlong(r, "deputy5Id")
                            If deputy5ID.HasValue Then
                                entry.Deputy5 = GetUser(deputy5ID.Value, False, False, True, False, False, 1)
                            End If
                        End If
                    End If
                End If
            End If

            change = New CalendarEntryChange(SafeReaders.GetValueAsString(r, "calendarEntryChangeTypeID"), SafeReaders.GetValueAsString(r, "calendarEntryChangeType"), SafeReaders.GetValueAsDateTimeOrError(r, "changeDateTime"), changerUser)
            entry.ChangeEntries.Add(change)
            entry.Comment = SafeReaders.GetValueAsString(r, "comment")
            entry.StartNachmittag = SafeReaders.GetValueAsBoolean(r, "StartNachmittag").GetValueOrDefault
            entry.EndVormittag = SafeReaders.GetValueAsBoolean(r, "EndVormittag").GetValueOrDefault
            entry.ApproveCount = SafeReaders.GetValueAsInteger(r, "approveCount").GetValueOrDefault
            entry.SubtractedFromZE = SafeReaders.GetValueAsBoolean(r, "subtractedFromZE").GetValueOrDefault

            entry.EntryDays = GetEntryDaysWithCalculation(entry)
            entry.OverTime = SafeReaders.GetValueAsIntegerOrDefault(r, "overTimeMinutes", 0)
            entry.EntryTimeStamp = SafeReaders.GetValueAsDateTimeOrError(r, "entryTimeStamp")
            entry.SerialID = SafeReaders.GetValueAsUlong(r, "serialCalendarEntryID").GetValueOrDefault
            entry.GroupId = SafeReaders.GetValueAsIntegerOrDefault(r, "groupId", 0)
            entry.IstOverTimeCustom = SafeReaders.GetValueAsBooleanOrDefault(r, "isOverTimeCustom", False)

            ' The sickness visibility rule and the ID 0 exclusion match the cache-miss path of
            ' GetCalendarEntriesOfUsers, but nothing is cached.
            entry = ReplaceWithAbsencePresence(entry)
            If entry.Type.IsSickness AndAlso MayViewSicknessEntry(entry) OrElse Not entry.Type.IsSickness Then
                If entry.ID <> 0 Then
                    result.Add(entry)
                End If
            End If
        End While
        r.Close()

        ' As in GetCalendarEntriesOfUsers, the elapsed time is added to t1, and then t1 and t2 are
        ' set back to zero.
        t1 += Date.Now - startTime
        t1 = New TimeSpan
        t2 = New TimeSpan

        Return result
    End Function

End Class
