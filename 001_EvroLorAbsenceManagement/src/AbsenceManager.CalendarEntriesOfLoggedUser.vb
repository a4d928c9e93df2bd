' Builds calendar entry lists for the logged-in user, for a set of deputies and for one user's
' overtime. Each list is read through stored procedures, and every row becomes a CalendarEntry
' with its type, day time, people and latest change. The logged user's entries come from an
' in-memory list kept current in two ways: entry IDs changed since a stored SQL server time are
' reloaded, and a date window held in startCacheOfLogged and endCacheOfLogged is widened only as
' far as a request reaches past it. Deputy entries are reused across calls from a dictionary keyed
' by entry ID and reloaded when their ID appears in _depChangedCalEntryIDs. Overtime entries are
' rebuilt on every call with no cache.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports EvroLor.Interfaces.Data
Imports EvroLor.UserManagement
Imports EvroLor.Utils

Imports EvroLor.Utils.Data.BL

Imports EvroLor.Utils.DBUtils.SqlExecute
Imports EvroLor.Utils.DBUtils.SafeReaders
Imports EvroLor.Utils.Data.TimeTracking

Imports Evrolor.Common

Partial Public Class AbsenceManager

    ''' <summary>
    ''' Returns the logged user's entries that overlap startDate..endDate. It first applies
    ''' server-side changes to CalEntryOfLoggedUserCache, then reads any part of the requested range
    ''' not yet loaded, and finally filters the cache, so the database is queried only for changes
    ''' and for newly uncovered dates.
    ''' </summary>
    Public Function GetCalendarEntriesOfLoggedUser(ByVal startDate As Date, ByVal endDate As Date, Optional ByVal loadInvisibles As Boolean = True) As CalendarEntryList

        Dim caList As New CalendarEntryList

#Region "Syncronize changes with cache"
        ' Only after a first call has stored a timestamp; before that, the window loading below
        ' fills the cache.
        If CalEntryOfLoggedUserTimeStamp.HasValue Then
            ' The new time is taken before the change query runs, and 5 ms earlier than the server
            ' time. A change saved while the query runs is therefore newer than the stored time
            ' and is fetched again on the next call.
            Dim neweTimeStamp As Date = SyncManager.GetSQLTime(False).DateTime.AddMilliseconds(-5)
            Dim changeIds As List(Of ULong) = SyncManager.GetCalendarEntryId_AfterTime(LoggedUser.ID, CalEntryOfLoggedUserTimeStamp)
            CalEntryOfLoggedUserTimeStamp = neweTimeStamp
            For Each ceid In changeIds
                ' Every changed entry is reloaded and its cached copy removed before it may be
                ' added back. An entry that became a sickness the user may not see, or that is no
                ' longer found, drops out of the cache.
                Dim ca As CalendarEntry = Me.GetCalendarEntryByID(ceid, True)
                If CalEntryOfLoggedUserCache.Any(Function(i) i.ID = ceid) Then
                    CalEntryOfLoggedUserCache.Remove(CalEntryOfLoggedUserCache.Find(Function(i) i.ID = ceid))
                End If
                ' AndAlso binds tighter than OrElse. The entry is kept when it is not a sickness,
                ' or when it is a sickness that MayViewSicknessEntry allows.
                If ca.Type.IsSickness AndAlso MayViewSicknessEntry(ca) OrElse ca.Type.IsSickness = False Then
                    ' An entry whose ID is 0 is not put back into the cache.
                    If ca.ID <> 0 Then
                        CalEntryOfLoggedUserCache.Add(ca)
                    End If
                End If
            Next
        End If
        ' On the first call there was nothing to sync, so the next call asks
        ' only for changes made from now on.
        If Not CalEntryOfLoggedUserTimeStamp.HasValue Then CalEntryOfLoggedUserTimeStamp = SyncManager.GetSQLTime(False).DateTime.AddMilliseconds(-5)
#End Region

#Region "Caching date regions for delayed caching while navigating"
        ' cacheDate and chacheEndBuffer hold the start and end of the span to read next. A pass
        ' that finds either one Nothing reads nothing.
        Dim cacheDate As Nullable(Of Date)
        Dim chacheEndBuffer As Nullable(Of Date)

        If startCacheOfLogged.HasValue Then
            ' The request reaches before the loaded window. The span from the new start to one day
            ' past the old start is read, and the window start moves back.
            If startDate < startCacheOfLogged Then
                cacheDate = startDate
                chacheEndBuffer = startCacheOfLogged.Value.AddDays(1)
                startCacheOfLogged = cacheDate.Value
            Else
                ' The request starts inside the window, so any reading starts at the old window
                ' end and runs only if the end test below moves the end forward.
                If endCacheOfLogged.HasValue Then
                    cacheDate = endCacheOfLogged.Value
                Else
                    ' Reached when a start was stored but no end, which gives the same start as
                    ' the first call.
                    cacheDate = Evrolor.Common.DateTimeUtil.GetStartOfMonth(Date.Now.AddMonths(-12))
                End If
            End If
        Else
            ' On the first call the window starts on the first of the month twelve months back.
            ' The branch below ends it on the first of the month thirteen months ahead, so at least
            ' about 25 months of entries are read at once.
            cacheDate = Evrolor.Common.DateTimeUtil.GetStartOfMonth(Date.Now.AddMonths(-12))
            ' A request starting earlier than twelve months back widens the first window to
            ' include it.
            If startDate < cacheDate.Value Then cacheDate = startDate
            startCacheOfLogged = cacheDate.Value
        End If
        ' Only the backward-extension case reaches here with both bounds set, because on the first
        ' call and when starting inside the window chacheEndBuffer is still Nothing.
        If cacheDate.HasValue AndAlso chacheEndBuffer.HasValue Then
            For Each calEntry In GetCalendarEntriesOfLoggedUser_LocalCache(cacheDate.Value, chacheEndBuffer.Value)
                ' Entries already cached by ID are skipped, so overlapping spans and the one-day
                ' overlap add no duplicates. Each check scans the whole list.
                If Not CalEntryOfLoggedUserCache.Any(Function(i) i.ID = calEntry.ID) Then
                    CalEntryOfLoggedUserCache.Add(calEntry)
                End If
            Next

            ' After the backward pass the next span starts at its end. The buffer is cleared so
            ' the second pass reads only if the end test below sets a new end.
            cacheDate = chacheEndBuffer
            chacheEndBuffer = Nothing
        End If

        If endCacheOfLogged.HasValue Then
            ' The window end moves only forward. A request ending inside the window leaves
            ' chacheEndBuffer Nothing unless the backward pass already set it, and then the second
            ' pass is skipped.
            If endDate > endCacheOfLogged Then
                chacheEndBuffer = endDate
                endCacheOfLogged = chacheEndBuffer
            End If
        Else
            ' First call: the window end is the first of the month thirteen months ahead, or
            ' endDate if that is later.
            chacheEndBuffer = Evrolor.Common.DateTimeUtil.GetStartOfMonth(Date.Now.AddMonths(13))
            If endDate > chacheEndBuffer.Value Then chacheEndBuffer = endDate
            endCacheOfLogged = chacheEndBuffer
        End If

        If cacheDate.HasValue AndAlso chacheEndBuffer.HasValue Then
            For Each calEntry In GetCalendarEntriesOfLoggedUser_LocalCache(cacheDate.Value, chacheEndBuffer.Value)
                If Not CalEntryOfLoggedUserCache.Any(Function(i) i.ID = calEntry.ID) Then
                    CalEntryOfLoggedUserCache.Add(calEntry)
                End If
            Next
        End If
#End Region

        For Each entry In CalEntryOfLoggedUserCache
            ' Inclusive overlap test. An entry that ends exactly at startDate or starts exactly at
            ' endDate is returned.
            If entry.EntryStart <= endDate AndAlso entry.EntryEnd >= startDate Then

                ' Types with Visible True are always listed. Types with Visible Nothing are always
                ' skipped. Types with Visible False are listed only when loadInvisibles is True.
                ' The HasValue-and-Value test inside this block can never be true here.
                If Not entry.Type.Visible.GetValueOrDefault() Then
                    If (entry.Type.Visible.HasValue AndAlso entry.Type.Visible.Value) OrElse Not loadInvisibles OrElse Not entry.Type.Visible.HasValue Then
                        Continue For
                    End If
                End If

                caList.Add(entry)
            End If
        Next
        Return caList
    End Function

    ''' <summary>
    ''' Returns the entries of the given deputies in the range. Rows whose ID is already in
    ''' _depCalEntryCache reuse that object; other rows are built from the query and, unless
    ''' doNotCache is set, stored for later calls. preFillCache resolves people from one full user
    ''' list instead of loading each missing user by ID.
    ''' </summary>
    Public Function GetCalendarEntriesOfDeputies(ByVal deputies As IEnumerable(Of AbsenceUser), ByVal startDate As Date, ByVal endDate As Date, Optional ByVal adjustDates As Boolean = True, Optional ByVal doNotCache As Boolean = False, Optional ByVal preFillCache As Boolean = False) As CalendarEntryList
        Dim caListDeputy As New CalendarEntryList
        Dim deputiesList As String = String.Empty

        Dim entryDeputy As CalendarEntry = New CalendarEntry

        Dim calEntryType As CalendarEntryType
        Dim calEntrydaytime As CalendarEntryDayTime
        Dim caEntryUser As AbsenceUser = Nothing
        Dim caEntryDeputy As AbsenceUser = Nothing
        Dim caEntryChange As CalendarEntryChange
        Dim caEntryChanger As AbsenceUser = Nothing

        ' An empty deputy sequence returns before any query runs.
        If deputies.Any = False Then

            Return New CalendarEntryList
        End If

        Dim usersDict As Dictionary(Of ULong, AbsenceUser)

        ' Widens the range to whole days. A start at 09:15 becomes midnight of that day, and an
        ' end at 14:30 becomes 23:59:59 of its day.
        If adjustDates Then
            startDate = startDate.Date
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)
        End If

        ' Deputy IDs go to the procedure as one semicolon-separated string, for example IDs 5, 12
        ' and 40 become "5;12;40".
        deputiesList = String.Join(";", deputies.Select(Function(dep) dep.ID))

        Dim dt As DataTable = StoredProceduresManager.GetCalendarEntriesOfDeputies(_language, deputiesList, startDate, endDate, True)
        Dim dr As DataTableReader = dt.CreateDataReader

        ' No rows returns the empty list before the user dictionary is built or
        ' RefreshDepCacheUpdateInfo is called.
        If Not dr.HasRows = True Then

            Return caListDeputy
        End If

        RefreshDepCacheUpdateInfo()

        If preFillCache Then

            usersDict = Me.GetUserList(1, 0).ToDictionary(Function(usr) usr.ID)

            ' Rows without a deputy or changer yield ID 0 through GetValueOrDefault below, so user
            ' 0 is added to let those lookups find an entry.
            If Not usersDict.ContainsKey(0) Then

                usersDict.Add(0, GetUser(0, False, False, True, False, False, 1))
            End If
        Else

            ' Distinct by ID comes first because ToDictionary throws on a duplicate key when the
            ' same deputy is passed twice.
            usersDict = deputies.Distinct(New AbsenceUserByIDComparer).ToDictionary(Function(usr) usr.ID)

            If Not usersDict.ContainsKey(0) Then

                usersDict.Add(0, GetUser(0, False, False, True, False, False, 1))
            End If
        End If

        Do While dr.Read()
            Dim uid As ULong = GetValueAsUlongOrError(dr, "calendarEntryID")

            ' Cache miss: the entry is built from the current row. On a hit, entryDeputy is the
            ' cached object and the Else branch decides whether it must be reloaded.
            If Not _depCalEntryCache.TryGetValue(uid, entryDeputy) Then

                Dim aciID As Integer = GetValueAsIntegerOrError(dr, "calendarEntryTypeID")
                Dim aci As String = GetValueAsString(dr, "calendarEntryType")
                Dim iabs As Boolean = GetValueAsBooleanOrError(dr, "isAbsence")
                Dim visibleNullable As Nullable(Of Boolean) = GetValueAsBoolean(dr, "visible")
                Dim plnmode As Boolean = GetValueAsBooleanOrError(dr, "planMode")
                Dim mulapr As Boolean = GetValueAsBooleanOrError(dr, "multipleApproval")
                Dim fullass As Boolean = GetValueAsBooleanOrError(dr, "fullAssistantRights")
                Dim ooofemail As Boolean = GetValueAsBooleanOrError(dr, "outOfOfficeEmail")
                Dim doExchEntry As Boolean = GetValueAsBooleanOrError(dr, "doExchangeEntry")
                Dim chargeValue As Decimal = GetValueAsDecimalOrError(dr, "chargeValue")
                Dim foreColor As Integer? = GetValueAsInteger(dr, "foreColor")
                Dim backColor As Integer? = GetValueAsInteger(dr, "backColor")

                ' Null colour columns fall back to the fixed values given here.
                calEntryType = New CalendarEntryType(aciID, aci, iabs, visibleNullable, plnmode, mulapr, fullass, ooofemail, doExchEntry,
                                        chargeValue, If(foreColor, -16777216), If(backColor, -5383962),
                                        GetValueAsString(dr, "calendarEntryClassID"), GetValueAsString(dr, "calendarEntryDayTypeID"),
                                        GetValueAsDecimalOrError(dr, "dayValue"), GetValueAsDecimalOrError(dr, "hourValue"))

                calEntryType.IsCustom = GetValueAsBooleanOrDefault(dr, "isCustom", True)
                calEntryType.VisibleInApp = GetValueAsBooleanOrDefault(dr, "visibleInApp", True)
                calEntryType.ShortName = GetValueAsString(dr, "shortName")
                calEntryType.ClassLabel = GetValueAsString(dr, "calendarEntryClass")
                calEntryType.RequestMode = GetValueAsBooleanOrError(dr, "requestMode")
                calEntryType.ApprovalRequired = GetValueAsBooleanOrError(dr, "approvalRequired")
                calEntryType.IgnoreVisibleALTA = GetValueAsBooleanOrError(dr, "ignoreVisibleALTA")
                calEntryType.SortingNumber = GetValueAsIntegerOrDefault(dr, "sortingNumber", -2)
                calEntryType.prioritaet = GetValueAsIntegerOrDefault(dr, "prioritaet", 0)
                ' A missing deputyActivation column value becomes 2 before the cast to
                ' DeputyTypesOfActivation.
                calEntryType.DeputyActivation = CType(GetValueAsIntegerOrDefault(dr, "deputyActivation", 2), DeputyTypesOfActivation)
                calEntryType.DefaultStatus = New CalendarEntryChange(GetValueAsString(dr, "defaultStatus"))
                calEntryType.IsDeleted = GetValueAsBooleanOrDefault(dr, "isDeleted", False)
                calEntryType.istVerfuegbar = GetValueAsBooleanOrDefault(dr, "istVerfuegbar", False)
                calEntryType.IsCommentVisible = GetValueAsBooleanOrDefault(dr, "isCommentVisible", True)

                calEntrydaytime = New CalendarEntryDayTime(GetValueAsString(dr, "calendarEntryDayTimeID"), GetValueAsString(dr, "calendarEntryDayTime"))

#Region "Caches"

                Dim entryUserID As ULong = GetValueAsUlongOrError(dr, "userID")

                ' TryGetValue sets caEntryUser to Nothing on a miss, so a user from an earlier row
                ' is never carried over.
                usersDict.TryGetValue(entryUserID, caEntryUser)
                If caEntryUser Is Nothing Then
                    ' Without preFillCache, a missing owner is loaded once and added, so later
                    ' rows of the same user hit the dictionary. With preFillCache it is only
                    ' logged, and the entry gets a Nothing user.
                    If Not preFillCache Then
                        caEntryUser = GetUserOrDefault(entryUserID, False, False)
                        usersDict.Add(entryUserID, caEntryUser)
                    Else
                        AppLogManager.Important("GetCalendarEntriesOfDeputies; entryUser is null", LogAppModul.None)
                    End If
                End If

                Dim deputyID As ULong = GetValueAsUlong(dr, "deputyID").GetValueOrDefault()

                ' A deputy not in the dictionary is logged and never loaded, so the entry is built
                ' with a Nothing deputy.
                usersDict.TryGetValue(deputyID, caEntryDeputy)
                If caEntryDeputy Is Nothing Then
                    AppLogManager.Important("GetCalendarEntriesOfDeputies; deputy is null", LogAppModul.None)
                End If

                Dim changerId As ULong = GetValueAsUlong(dr, "changerUserID").GetValueOrDefault()

                usersDict.TryGetValue(changerId, caEntryChanger)
                If caEntryChanger Is Nothing Then
                    If Not preFillCache Then
                        caEntryChanger = GetUserOrDefault(changerId, False, False)
                        ' Indexer assignment, unlike Add at the owner lookup, does not throw if
                        ' the key already exists.
                        usersDict(changerId) = caEntryChanger
                    Else
                        AppLogManager.Important("GetCalendarEntriesOfDeputies; changerUser is null", LogAppModul.None)
                    End If

                End If

#End Region

                ' Only the latest change read from the row is attached.
                entryDeputy = New CalendarEntry(GetValueAsDateTimeOrError(dr, "entryStart"), GetValueAsDateTimeOrError(dr, "entryEnd"), uid, calEntryType,
                                                caEntryUser, GetValueAsString(dr, "caption"), caEntryDeputy, calEntrydaytime, 0, Nothing, "")

                caEntryChange = New CalendarEntryChange(GetValueAsString(dr, "calendarEntryChangeTypeID"),
                                                       GetValueAsString(dr, "calendarEntryChangeType"),
                                                       GetValueAsDateTimeOrError(dr, "changeDateTime"),
                                                       caEntryChanger)

                entryDeputy.ChangeEntries.Add(caEntryChange)
                entryDeputy.Comment = GetValueAsString(dr, "comment")
                entryDeputy.SerialID = GetValueAsUlong(dr, "serialCalendarEntryID").GetValueOrDefault()
                entryDeputy.GroupId = GetValueAsIntegerOrDefault(dr, "groupId", 0)
                entryDeputy.ApproveCount = GetValueAsInteger(dr, "approveCount").GetValueOrDefault()
                entryDeputy.SubtractedFromZE = GetValueAsBoolean(dr, "subtractedFromZE").GetValueOrDefault()
                entryDeputy.StartNachmittag = GetValueAsBoolean(dr, "StartNachmittag").GetValueOrDefault()
                entryDeputy.EndVormittag = GetValueAsBoolean(dr, "EndVormittag").GetValueOrDefault()

                ' Entry days are computed before ReplaceWithAbsencePresence runs, and the object
                ' that method returns is the one filtered, cached and listed.
                entryDeputy.EntryDays = GetEntryDaysWithCalculation(entryDeputy)

                entryDeputy = ReplaceWithAbsencePresence(entryDeputy)

                ' Entries failing IsShownDeputyEntry are neither cached nor returned, so they are
                ' built again from the query on each later call.
                If IsShownDeputyEntry(entryDeputy) Then
                    ' With doNotCache the entry is returned but not stored, and a later call
                    ' builds it again.
                    If Not doNotCache Then
                        If _depCalEntryCache.ContainsKey(entryDeputy.ID) Then
                            _depCalEntryCache(entryDeputy.ID) = entryDeputy
                        Else
                            _depCalEntryCache.Add(entryDeputy.ID, entryDeputy)
                        End If
                    End If
                    caListDeputy.Add(entryDeputy)
                End If

            Else

#Region "Check if entry has been changed and reload if necassary"

                ' A cached ID flagged as changed is reloaded by ID and unflagged. If it no longer
                ' qualifies it is evicted and left out of this result.
                If _depChangedCalEntryIDs.Contains(uid) Then
                    entryDeputy = GetCalendarEntryByID(uid, True)
                    _depChangedCalEntryIDs.Remove(uid)
                    If IsShownDeputyEntry(entryDeputy) Then
                        _depCalEntryCache(entryDeputy.ID) = entryDeputy
                    Else
                        _depCalEntryCache.Remove(uid)
                        Continue Do
                    End If
                End If

#End Region
                ' An unflagged cached entry is returned as stored, even if the current row holds
                ' newer values.
                caListDeputy.Add(entryDeputy)
            End If

        Loop

        Return caListDeputy

    End Function

    ''' <summary>
    ''' Whether a deputy entry, freshly read or reloaded after a change, is listed: completed, not
    ''' deleted, and no sickness unless the logged user may view it or stands in for it.
    ''' </summary>
    Private Function IsShownDeputyEntry(ByVal entryDeputy As CalendarEntry) As Boolean
        ' Deleted or incomplete entries are excluded whatever the sickness and deputy tests give.
        Return ((entryDeputy.Type.IsSickness AndAlso MayViewSicknessEntry(entryDeputy)) OrElse entryDeputy.Type.IsSickness = False OrElse entryDeputy.isDeputy(LoggedUser.ID)) AndAlso entryDeputy.IsDeleted = False AndAlso entryDeputy.IsCompleted = True
    End Function

    ''' <summary>
    ''' Returns the overtime entries of usr in the range, newly built from each row with usr as
    ''' owner; nothing is cached. getdep and getchanger skip the per-row user lookups, and the entry
    ''' then carries an empty AbsenceUser instead.
    ''' </summary>
    Public Function GetOvertimeEntriesOfUser(ByVal usr As AbsenceUser, ByVal startDate As Date, ByVal endDate As Date, ByVal Optional getdep As Boolean = True, ByVal Optional getchanger As Boolean = True, Optional adjustDates As Boolean = True) As CalendarEntryList

        ' Same whole-day widening as the deputy query: the end becomes 23:59:59 of its day.
        If adjustDates Then
            startDate = startDate.Date
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)
        End If

        Dim entryArr As CalendarEntryList = New CalendarEntryList
        Dim changer As AbsenceUser

        Dim calEntry As CalendarEntry
        Dim calEntryType As CalendarEntryType
        Dim calEntrydaytime As CalendarEntryDayTime
        Dim deputy As AbsenceUser
        Dim caEntryChange As CalendarEntryChange

        ' One query per call, and every returned row becomes one entry, with no visibility or
        ' status filtering here.
        Dim overCal As DataTable = StoredProceduresManager.GetOvertimeEntriesOfUser(_language, usr.ID, startDate, endDate)

        Dim dr As DataTableReader = overCal.CreateDataReader

        While dr.Read

            Dim aciID As Integer = GetValueAsIntegerOrError(dr, "calendarEntryTypeID")

            Dim aci As String = GetValueAsString(dr, "calendarEntryType")
            Dim iabs As Boolean = GetValueAsBooleanOrError(dr, "isAbsence")
            Dim visibleNullable As Nullable(Of Boolean) = GetValueAsBoolean(dr, "visible")
            Dim plnmode As Boolean = GetValueAsBooleanOrError(dr, "planMode")
            Dim mulapr As Boolean = GetValueAsBooleanOrError(dr, "multipleApproval")
            Dim fullass As Boolean = GetValueAsBooleanOrError(dr, "fullAssistantRights")
            Dim ooofemail As Boolean = GetValueAsBooleanOrError(dr, "outOfOfficeEmail")
            Dim doExchEntry As Boolean = GetValueAsBooleanOrError(dr, "doExchangeEntry")
            Dim chargeValue As Decimal = GetValueAsDecimalOrError(dr, "chargeValue")
            Dim foreColor As Integer? = GetValueAsInteger(dr, "foreColor")
            Dim backColor As Integer? = GetValueAsInteger(dr, "backColor")

            calEntryType = New CalendarEntryType(aciID, aci, iabs, visibleNullable, plnmode, mulapr, fullass, ooofemail, doExchEntry,
                                                  chargeValue, If(foreColor, -16777216), If(backColor, -5383962),
                                                  GetValueAsString(dr, "calendarEntryClassID"), GetValueAsString(dr, "calendarEntryDayTypeID"),
                                                  GetValueAsDecimalOrError(dr, "dayValue"), GetValueAsDecimalOrError(dr, "hourValue"))

            calEntryType.SendEmail = GetValueAsBoolean(dr, "sendEmail").GetValueOrDefault()
            calEntryType.IsCustom = GetValueAsBooleanOrDefault(dr, "isCustom", True)
            calEntryType.VisibleInApp = GetValueAsBooleanOrDefault(dr, "visibleInApp", True)
            calEntryType.ShortName = GetValueAsString(dr, "shortName")

            calEntryType.RequestMode = GetValueAsBooleanOrError(dr, "requestMode")
            calEntryType.ApprovalRequired = GetValueAsBooleanOrError(dr, "approvalRequired")
            calEntryType.IgnoreVisibleALTA = GetValueAsBooleanOrError(dr, "ignoreVisibleALTA")
            calEntryType.SortingNumber = GetValueAsIntegerOrDefault(dr, "sortingNumber", -2)
            calEntryType.prioritaet = GetValueAsIntegerOrDefault(dr, "prioritaet", 0)
            calEntryType.DeputyActivation = CType(GetValueAsIntegerOrDefault(dr, "deputyActivation", 2), DeputyTypesOfActivation)
            calEntryType.DefaultStatus = New CalendarEntryChange(GetValueAsString(dr, "defaultStatus"))
            calEntryType.IsDeleted = GetValueAsBooleanOrDefault(dr, "isDeleted", False)
            calEntryType.istVerfuegbar = GetValueAsBooleanOrDefault(dr, "istVerfuegbar", False)
            calEntryType.IsCommentVisible = GetValueAsBooleanOrDefault(dr, "isCommentVisible", True)

            calEntrydaytime = New CalendarEntryDayTime(GetValueAsString(dr, "calendarEntryDayTimeID"), GetValueAsString(dr, "calendarEntryDayTime"))

            ' A new AbsenceUser is the placeholder when deputies are not requested or the row's
            ' deputy ID is 0, so the deputy is never Nothing.
            deputy = New AbsenceUser

            If getdep = True Then

                Dim deputyID As ULong = GetValueAsUlong(dr, "deputyID").GetValueOrDefault()

                ' A null deputyID column becomes 0 through GetValueOrDefault and keeps the
                ' placeholder.
                If deputyID > 0 Then
                    deputy = GetUserLight(deputyID)
                End If

            End If

            changer = New AbsenceUser

            If getchanger = True Then
                Dim changerId As ULong = GetValueAsUlong(dr, "changerUserID").GetValueOrDefault()
                ' Unlike the deputy, the changer is looked up even when its ID is 0. Nothing is
                ' reused between rows, so a changer shared by many rows is fetched once per row.
                changer = GetUserOrDefault(changerId, False, False)
            End If

            ' The overTimeMinutes value fills the constructor argument that the deputy query
            ' always passes as 0, and a null column gives 0.
            calEntry = New CalendarEntry(GetValueAsDateTimeOrError(dr, "entryStart"), GetValueAsDateTimeOrError(dr, "entryEnd"), GetValueAsUlongOrError(dr, "calendarEntryID"), calEntryType,
                                        usr, GetValueAsString(dr, "caption"), deputy, calEntrydaytime, GetValueAsIntegerOrDefault(dr, "overTimeMinutes", 0), Nothing, "")

            ' EntryTimeStamp and SendEmail are set only in this method; the deputy query sets
            ' ClassLabel and the day flags instead.
            calEntry.EntryTimeStamp = GetValueAsDateTimeOrError(dr, "entryTimeStamp")

            caEntryChange = New CalendarEntryChange(GetValueAsString(dr, "calendarEntryChangeTypeID"), GetValueAsString(dr, "calendarEntryChangeType"), GetValueAsDateTimeOrError(dr, "changeDateTime"),
                                                  changer)

            calEntry.ChangeEntries.Add(caEntryChange)
            calEntry.Comment = GetValueAsString(dr, "comment")
            calEntry.SerialID = GetValueAsUlong(dr, "serialCalendarEntryID").GetValueOrDefault()
            calEntry.GroupId = GetValueAsIntegerOrDefault(dr, "groupId", 0)

            entryArr.Add(calEntry)

        End While

        ' Entries are returned in the row order of the query result.
        Return entryArr

    End Function

End Class
