' Reads and writes absence calendar data through the shared `_connection`: a user's outbox
' messages, calendar entries selected by sync state, date range, group or series, and calendar
' entry group rows. Most methods first choose their SQL by `_connection.Engine`; only
' `DbEngine.SQL` is handled, and any other engine throws `NotImplementedException`.
' `GetCalendarEntryByID` is the central loader. The list methods gather entry IDs and call it once
' per ID, so every returned entry is fully built and also stored in `_calEntryCache`.
' `GetUserWithFullCalculationDetailsEx` fills a user's leave figures, holidays and calculation
' entries. It gets those entries from `GetCalculationEntriesOfUser`, which drops deleted entries
' and can trim each one to its cut range with `CutEntryForCalculation`.
Imports EvroLor.UserManagement
Imports EvroLor.Zeiterfassung.DataAccess
Imports EvroLor.Utils.CalEntryTypeClassLabelTranslations
Imports EvroLor.Utils.Data.BL
Imports EvroLor.DataManagement
Imports EvroLor.Utils
Imports EvroLor.EvroLor.Utils
Imports EvroLor.Utils.Data
Imports EvroLor.Utils.Data.BL.StoredProceduresManager
Imports Type = EvroLor.Utils.CalendarEntryType
Imports EvroLor.Utils.DemandManagement

Partial Public Class AbsenceManager



    ''' <summary>
    ''' Builds a light message list for the sender side of a user's messages. Users are resolved
    ''' with `GetUserLight`, and a null user column is passed on as ID 0. The linked calendar entry
    ''' is only a stub carrying its ID. The `creationDate` filter is applied in memory after every
    ''' row has been fetched.
    ''' </summary>
    Public Function GetUserOutboxMessagesLight(userId As ULong, Optional creationDate As Date = #1/1/1900#) As UserMessageList

        Dim lst As New UserMessageList
        Dim _query As String = String.Empty


        Select Case _connection.Engine

            Case DbEngine.ACCESS
                Throw New NotImplementedException
            Case DbEngine.SQL
                ' The user ID fills the `{0}` placeholder of the resource query template.
                _query = String.Format(My.Resources.MSSQL_GetUserOutboxMessages, userId)

            Case Else
                Throw New NotImplementedException
        End Select

        ' The query result is a `DataTable`, and rows are read through a reader created over it.
        Dim trUserOutboxMessages As DataTableReader = _connection.ThreadSafeQueryCommand(_query, True).CreateDataReader

        While trUserOutboxMessages.Read

            Dim msg As New UserMessage

            msg.ID = trUserOutboxMessages.GetValueAsUlongOrError("messageID")

            msg.FromUser = GetUserLight(trUserOutboxMessages.GetValueAsUlong("fromUserID").GetValueOrDefault)
            msg.ToUser = GetUserLight(trUserOutboxMessages.GetValueAsUlong("toUserID").GetValueOrDefault)
            ' Null dates become `Date.MinValue`, so callers check for `MinValue` rather than
            ' `Nothing`. The same holds for `MsgRead` and `MsgSentMail` below.
            msg.MsgDate = If(trUserOutboxMessages.GetValueAsDateTime("msgDate"), Date.MinValue)


            msg.Subject = trUserOutboxMessages.GetValueAsString("msgSubject")
            msg.Body = trUserOutboxMessages.GetValueAsString("msgBody")

            msg.MsgRead = If(trUserOutboxMessages.GetValueAsDateTime("msgRead"), Date.MinValue)

            msg.MsgSentMail = If(trUserOutboxMessages.GetValueAsDateTime("msgSentMail"), Date.MinValue)


            ' A null `calendarEntryID` becomes 0, which the check below treats as "no linked
            ' entry".
            Dim calID As ULong = trUserOutboxMessages.GetValueAsUlong("calendarEntryID").GetValueOrDefault

            If (calID <> 0) Then

                ' Only the ID is set on this entry. A caller that needs type, dates or users must
                ' load the entry with `GetCalendarEntryByID`.
                msg.CalEntry = New CalendarEntry()
                msg.CalEntry.ID = calID

            End If


            ' Because null dates were mapped to `Date.MinValue` (year 1), a message without
            ' `msgDate` is dropped even with the default cut-off of 1/1/1900.
            If (msg.MsgDate >= creationDate) Then
                lst.Add(msg)
            End If


        End While

        Return lst

    End Function

    ''' <summary>
    ''' Shortcut that passes `usr.ID` to the ID overload; `usr` must not be `Nothing`, or reading
    ''' `usr.ID` throws.
    ''' </summary>
    Public Function GetUserOutboxMessagesLight(usr As User, Optional creationDate As Date = #1/1/1900#) As UserMessageList

        Return GetUserOutboxMessagesLight(usr.ID, creationDate)

    End Function

    ''' <summary>
    ''' Returns every entry the resource query reports as unsynchronized, each fully loaded through
    ''' `GetCalendarEntryByID`. This means one extra stored-procedure call per row.
    ''' </summary>
    Public Function GetUnsyncedCalendarEntries() As CalendarEntryList
        Dim calEntries As New CalendarEntryList

        Dim _query As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.ACCESS
                Throw New NotImplementedException

            Case DbEngine.SQL
                ' The resource query takes no parameters, so `String.Format` is given no
                ' arguments.
                _query = String.Format(My.Resources.MSSQL_GetUnsyncedEntries)

            Case Else
                Throw New NotImplementedException
        End Select

        Dim tOW As DataTable

        ' Query failures are logged and then passed on to the caller instead of returning an empty
        ' list.
        Try
            tOW = _connection.ThreadSafeQueryCommand(_query, True)
        Catch ex As Exception
            AppLogManager.Error(ex)
            Throw ex
        End Try

        Dim trOW As DataTableReader = tOW.CreateDataReader

        While trOW.Read

            ' `isWithCache` is False here. Inside `GetCalendarEntryByID` it only changes the
            ' arguments of the deputy lookup.
            Dim c As CalendarEntry = GetCalendarEntryByID(trOW.GetValueAsUlongOrError("calendarEntryID"), False)

            ' When the stored procedure returns no rows, `GetCalendarEntryByID` hands back a new
            ' entry whose ID stays 0. Such entries are skipped here.
            If (c.ID <> 0) Then
                calEntries.Add(c)
            End If

        End While

        Return calEntries

    End Function

    ''' <summary>
    ''' Same idea as `GetUnsyncedCalendarEntries`, limited to one user's rows with `synchronized=0`.
    ''' Unlike that method, it keeps entries with ID 0 and uses the default cache flag.
    ''' </summary>
    Public Function GetUnsyncedCalendarEntriesByUser(u As User) As CalendarEntryList
        Dim calEntries As New CalendarEntryList

        Dim _query As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.ACCESS
                Throw New NotImplementedException

            Case DbEngine.SQL
                _query = String.Format("SELECT * FROM CalendarEntry WHERE userID={0} AND synchronized=0", u.ID)

            Case Else
                Throw New NotImplementedException
        End Select

        Dim tOW As DataTable

        Try
            tOW = _connection.ThreadSafeQueryCommand(_query, True)
        Catch ex As Exception
            AppLogManager.Error(ex)
            ' Logs and rethrows, so an empty result always means "no unsynchronized entries".
            Throw
        End Try

        Dim trOW As DataTableReader = tOW.CreateDataReader

        While trOW.Read

            Dim c As CalendarEntry = GetCalendarEntryByID(trOW.GetValueAsUlongOrError("calendarEntryID"))
            calEntries.Add(c)

        End While

        Return calEntries

    End Function

    ''' <summary>
    ''' Returns the synchronized entries in a time window, each loaded through
    ''' `GetCalendarEntryByID`.
    ''' </summary>
    Public Function GetSyncedCalendarEntries(startDate As Date, endDate As Date, Optional adjustDates As Boolean = True) As CalendarEntryList


        ' With `adjustDates`, the window covers whole days. A start of 14:30 becomes 00:00:00 of
        ' that day, and an end of 09:00 becomes 23:59:59 of its day (next midnight minus one
        ' second).
        If adjustDates Then
            startDate = startDate.Date
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)
        End If


        Dim calEntries As New CalendarEntryList

        Dim _query As String = String.Empty


        Select Case _connection.Engine

            Case DbEngine.ACCESS
                Throw New NotImplementedException
            Case DbEngine.SQL
                ' Format `"s"` gives the culture-independent sortable form `yyyy-MM-ddTHH:mm:ss`,
                ' so the values do not depend on the thread culture. Fractions of a second are
                ' dropped.
                _query = String.Format(My.Resources.MSSQL_GetSyncedEntries, startDate.ToString("s"), endDate.ToString("s"))

            Case Else
                Throw New NotImplementedException
        End Select


        Dim trOW As DataTableReader = _connection.ThreadSafeQueryCommand(_query, True).CreateDataReader


        While trOW.Read

            Dim c As CalendarEntry = GetCalendarEntryByID(trOW.GetValueAsUlongOrError("calendarEntryID"), True)
            calEntries.Add(c)

        End While


        Return calEntries

    End Function

    ''' <summary>
    ''' Builds one calendar entry from a stored procedure that returns one row per change record,
    ''' with the entry columns repeated on every row. The first row creates the type, users,
    ''' deputies and the entry itself. The inner `Do` loop then turns that row and every later row
    ''' into `ChangeEntries`, so the outer `While` runs only once. The result is passed through
    ''' `ReplaceWithAbsencePresence`, gets its `EntryDays` computed, and is cached when its ID is
    ''' not 0.
    ''' </summary>
    Public Function GetCalendarEntryByID(ByVal calEntryID As ULong, Optional isWithCache As Boolean = True) As CalendarEntry

        Dim _query As String = String.Empty

        Dim calEntry As New CalendarEntry

        Dim trOW As DataTableReader = StoredProceduresManager.GetCalendarEntryByID(_language, calEntryID).CreateDataReader

        While trOW.Read

            Dim cetyp As CalendarEntryType
            Dim day As CalendarEntryDayTime
            Dim user As AbsenceUser
            Dim deputy As AbsenceUser
            Dim ceChange As CalendarEntryChange

            If calEntry.ID = 0 Then

                ' Most type flags and values use the `OrError` accessors. `foreColor` and
                ' `backColor` fall back to fixed integer defaults when the column is null.
                cetyp = New CalendarEntryType(trOW.GetValueAsIntegerOrError("calendarEntryTypeID"),
                                              trOW.GetValueAsString("calendarEntryType"),
                                              trOW.GetValueAsBooleanOrError("isAbsence"),
                                              trOW.GetValueAsBoolean("visible"),
                                              trOW.GetValueAsBooleanOrError("planMode"),
                                              trOW.GetValueAsBooleanOrError("multipleApproval"),
                                              trOW.GetValueAsBooleanOrError("fullAssistantRights"),
                                              trOW.GetValueAsBooleanOrError("outOfOfficeEmail"),
                                              trOW.GetValueAsBooleanOrError("doExchangeEntry"),
                                              trOW.GetValueAsDecimalOrError("chargeValue"),
                                              If(trOW.GetValueAsInteger("foreColor"), -16777216),
                                              If(trOW.GetValueAsInteger("backColor"), -5383962),
                                              trOW.GetValueAsString("calendarEntryClassID"),
                                              trOW.GetValueAsString("calendarEntryDayTypeID"),
                                              trOW.GetValueAsDecimalOrError("dayValue"),
                                              trOW.GetValueAsDecimalOrError("hourValue")
                                             )

                ' A nullable boolean read with `GetValueOrDefault` turns null into False.
                ' `isCustom` and `visibleInApp` below default to True instead.
                cetyp.SendEmail = trOW.GetValueAsBoolean("sendEmail").GetValueOrDefault
                cetyp.IsCustom = trOW.GetValueAsBooleanOrDefault("isCustom", True)
                cetyp.VisibleInApp = trOW.GetValueAsBooleanOrDefault("visibleInApp", True)
                cetyp.ShortName = trOW.GetValueAsString("shortName")

                cetyp.ClassLabel = trOW.GetValueAsString("calendarEntryClass")

                cetyp.RequestMode = trOW.GetValueAsBooleanOrError("requestMode")
                cetyp.ApprovalRequired = trOW.GetValueAsBooleanOrError("approvalRequired")
                cetyp.IgnoreVisibleALTA = trOW.GetValueAsBooleanOrError("ignoreVisibleALTA")
                cetyp.SortingNumber = trOW.GetValueAsIntegerOrDefault("sortingNumber", -2)
                cetyp.prioritaet = trOW.GetValueAsIntegerOrDefault("prioritaet", 0)
                cetyp.DeputyActivation = trOW.GetValueAsIntegerOrDefault("deputyActivation", 2)
                cetyp.DefaultStatus = New CalendarEntryChange(trOW.GetValueAsString("defaultStatus"))
                cetyp.IsDeleted = trOW.GetValueAsBooleanOrDefault("isDeleted", False)
                cetyp.istVerfuegbar = trOW.GetValueAsBooleanOrDefault("istVerfuegbar", False)
                cetyp.IsCommentVisible = trOW.GetValueAsBooleanOrError("isCommentVisible")

                cetyp.LimitPossible = trOW.GetValueAsBooleanOrError("limitPossible")

                cetyp.LimitValue = trOW.GetValueAsDecimal("limitValue")
                cetyp.LimitType = trOW.GetValueAsIntegerOrError("limitType")
                cetyp.NotificationType = trOW.GetValueAsIntegerOrError("notificationType")

                cetyp.workdayRate = trOW.GetValueAsDecimal("workdayRate")
                cetyp.noWorkdayRate = trOW.GetValueAsDecimal("noWorkdayRate")

                ' `SollZeit` is set only when the column holds a value and is stored in minutes,
                ' so 480 becomes a `TimeSpan` of 8 hours. When the column is null, the type keeps
                ' its own default.
                If Not (trOW.GetValueAsInteger("sollZeit") Is Nothing) Then
                    cetyp.SollZeit = TimeSpan.FromMinutes(trOW.GetValueAsIntegerOrDefault("sollZeit", 0))
                End If

                day = New CalendarEntryDayTime(trOW.GetValueAsString("calendarEntryDayTimeID"), trOW.GetValueAsString("calendarEntryDayTime"))

                user = GetUser(trOW.GetValueAsUlongOrError("userID"))

                deputy = Nothing
                ' A null `deputyID` means the entry has no deputy, and `Deputy` stays `Nothing`.
                Dim deputyID As ULong? = trOW.GetValueAsUlong("deputyID")
                If (deputyID IsNot Nothing) Then
                    ' `isWithCache` is passed inverted as the sixth `GetUser` argument; this is
                    ' the only place the flag is used in this method.
                    deputy = GetUser(deputyID.Value, False, False, True, True, Not isWithCache, 1)
                End If

                ' `overTimeMinutes` defaults to 0 when the column is null, while start, end and ID
                ' must be present.
                calEntry = New CalendarEntry(trOW.GetValueAsDateTimeOrError("entryStart"),
                                             trOW.GetValueAsDateTimeOrError("entryEnd"),
                                             trOW.GetValueAsUlongOrError("calendarEntryID"),
                                             cetyp, user,
                                             Caption:=trOW.GetValueAsString("caption"),
                                             Deputy:=deputy, entryDayTime:=day,
                                             overTimeMinutes:=trOW.GetValueAsIntegerOrDefault("overTimeMinutes", 0))

                ' Deputies are read as a chain. `deputy2Id` is looked at only when a first deputy
                ' exists, `deputy3Id` only when a second exists, and so on up to five. A
                ' `deputy3Id` without a `deputy2Id` is therefore ignored. Missing status values
                ' become 0.
                If (deputyID IsNot Nothing) Then

                    ' für einzelalarm, sonst wird calEntry.deputyStatus1 nicht richtig geladen
                    calEntry.deputyStatus1 = trOW.GetValueAsIntegerOrDefault("status1", 0)


                    Dim deputy2ID As ULong? = trOW.GetValueAsUlong("deputy2Id")
                    If (deputy2ID IsNot Nothing) Then
                        ' Later deputies are loaded with the default `GetUser` arguments, unlike
                        ' the first deputy.
                        calEntry.Deputy2 = GetUser(deputy2ID.Value)
                        calEntry.deputyStatus2 = trOW.GetValueAsIntegerOrDefault("status2", 0)

                        Dim deputy3ID As ULong? = trOW.GetValueAsUlong("deputy3Id")
                        If (deputy3ID IsNot Nothing) Then
                            calEntry.Deputy3 = GetUser(deputy3ID.Value)
                            calEntry.deputyStatus3 = trOW.GetValueAsIntegerOrDefault("status3", 0)

                            Dim deputy4ID As ULong? = trOW.GetValueAsUlong("deputy4Id")
                            If (deputy4ID IsNot Nothing) Then
                                calEntry.Deputy4 = GetUser(deputy4ID.Value)
                                calEntry.deputyStatus4 = trOW.GetValueAsIntegerOrDefault("status4", 0)

                                Dim deputy5ID As ULong? = trOW.GetValueAsUlong("deputy5Id")
                                If (deputy5ID IsNot Nothing) Then
                                    calEntry.Deputy5 = GetUser(deputy5ID.Value)
                                    calEntry.deputyStatus5 = trOW.GetValueAsIntegerOrDefault("status5", 0)
                                End If

                            End If

                        End If

                    End If

                End If

                calEntry.SubtractedFromZE = trOW.GetValueAsBoolean("subtractedFromZE").GetValueOrDefault
                calEntry.EntryTimeStamp = trOW.GetValueAsDateTimeOrError("entryTimeStamp")

                ' Comparing a `Date` with `Nothing` tests for `Date.MinValue`, so an empty
                ' timestamp is replaced by the current local time.
                If calEntry.EntryTimeStamp = Nothing Then
                    calEntry.EntryTimeStamp = Date.Now
                End If

                ' Missing half-day flags are read as False, meaning a full first and last day.
                calEntry.StartNachmittag = trOW.GetValueAsBoolean("StartNachmittag").GetValueOrDefault
                calEntry.EndVormittag = trOW.GetValueAsBoolean("EndVormittag").GetValueOrDefault
                calEntry.Comment = trOW.GetValueAsString("comment")
                calEntry.ApproveCount = trOW.GetValueAsInteger("approveCount").GetValueOrDefault
                ' `SerialID` is 0 when the entry does not belong to a series.
                calEntry.SerialID = trOW.GetValueAsUlong("serialCalendarEntryID").GetValueOrDefault

                calEntry.GroupId = trOW.GetValueAsIntegerOrDefault("groupId", Nothing)
                calEntry.IstOverTimeCustom = trOW.GetValueAsBooleanOrDefault("isOverTimeCustom", False)
            End If

            ' This loop first handles the row already read for the header and then advances the
            ' reader, so each row yields exactly one change record. It also drains the reader for
            ' the outer loop.
            Do
                ceChange = New CalendarEntryChange(trOW.GetValueAsString("calendarEntryChangeTypeID"),
                                                   trOW.GetValueAsString("calendarEntryChangeType"),
                                                   trOW.GetValueAsDateTimeOrError("changeDateTime"),
                                                   GetUser(trOW.GetValueAsUlong("changerUserID").GetValueOrDefault))

                calEntry.ChangeEntries.Add(ceChange)
            Loop While trOW.Read

        End While

        ' The reader must be fully consumed and closed before the follow-up calls below.
        trOW.Close()

        ' Nur auf der Sicht erstmal.
        calEntry = ReplaceWithAbsencePresence(calEntry)


        ' `EntryDays` is computed after the replacement, so the days match the entry that is
        ' returned.
        calEntry.EntryDays = GetEntryDaysWithCalculation(calEntry)

        ' Entries with ID 0 are never cached. An existing cache slot is overwritten, so the cache
        ' always holds the most recently loaded copy.
        If calEntry.ID <> 0 Then
            If _calEntryCache.ContainsKey(calEntry.ID) Then
                _calEntryCache(calEntry.ID) = calEntry
            Else
                _calEntryCache.Add(calEntry.ID, calEntry)
            End If
        End If

        Return calEntry

    End Function

    ''' <summary>
    ''' Creates a new group row stamped with the logged-in user and the server time, and returns its
    ''' identity. `SCOPE_IDENTITY` in the same batch returns the ID generated by this insert. The
    ''' result is 0 if no row comes back.
    ''' </summary>
    Public Function SetNewCalendarEntryGroup() As Integer
        Dim calentryGroupId As Integer = 0
        Dim _query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.ACCESS
                Throw New NotImplementedException
            Case DbEngine.SQL
                _query = $"INSERT INTO CalendarEntryGroups (erstelltUserID, erstelltAm) VALUES ({LoggedUser.ID}, GetDate()) SELECT SCOPE_IDENTITY() AS ID"

            Case Else
                Throw New NotImplementedException
        End Select

        Dim trOW As DataTableReader = _connection.ThreadSafeQueryCommand(_query, True).CreateDataReader
        While trOW.Read
            calentryGroupId = trOW.GetValueAsIntegerOrDefault("ID", 0)
        End While
        trOW.Close()

        Return calentryGroupId

    End Function

    ''' <summary>
    ''' Stamps the group with the logged-in user and the server time as last changer. Returns False
    ''' only when the command throws. A group ID that matches no row still returns True.
    ''' </summary>
    Public Function UpdateCalendarEntryGroup(calendarEntryGroupId As Integer) As Boolean

        Dim _query As String = String.Empty
        Select Case _connection.Engine

            Case DbEngine.ACCESS
                Throw New NotImplementedException
            Case DbEngine.SQL
                _query = $"UPDATE  CalendarEntryGroups SET geaendertUserID = '{LoggedUser.ID}',  geaendertAm = GetDate() WHERE calendarEntryGroupId = '{calendarEntryGroupId}'"

            Case Else
                Throw New NotImplementedException
        End Select
        Try
            _connection.ThreadSafeQueryCommand(_query, True)
            Return True
        Catch ex As Exception
            AppLogManager.Error(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads every entry that has the given `groupId`. All IDs are read before any entry is loaded,
    ''' because each `GetCalendarEntryByID` call runs its own stored procedure and reader.
    ''' </summary>
    Public Function GetCalendarEntrysInyGroup(calendarEntryGroupId As Integer) As List(Of CalendarEntry)

        Dim calEntries As New List(Of CalendarEntry)

        Dim _query As String = String.Empty

        Dim tOW As DataTable
        Dim trOW As DataTableReader

        Dim calendarEntryIDs As New List(Of ULong)

        Select Case _connection.Engine
            Case DbEngine.ACCESS
                Throw New NotImplementedException

            Case DbEngine.SQL
                _query = $"SELECT calendarEntryID FROM CalendarEntry WHERE groupId={calendarEntryGroupId}"

            Case Else
                Throw New NotImplementedException
        End Select

        ' A failed query is logged and rethrown, so callers can tell it apart from a group
        ' with no entries.
        Try
            tOW = _connection.ThreadSafeQueryCommand(_query, True)
        Catch ex As Exception
            AppLogManager.Error(ex)
            Throw
        End Try
        trOW = tOW.CreateDataReader

        While trOW.Read

            calendarEntryIDs.Add(trOW.GetValueAsUlongOrError("calendarEntryID"))

        End While

        ' Each entry is loaded with caching on, so this also refreshes `_calEntryCache` for the
        ' whole group.
        For Each calendarEntryID In calendarEntryIDs

            calEntries.Add(GetCalendarEntryByID(calendarEntryID))

        Next

        Return calEntries

    End Function

    ''' <summary>
    ''' Loads all entries of one series in the same two-phase way as the group version.
    ''' </summary>
    Public Function GetCalendarEntrysInySerial(calendarEntrySerialId As ULong) As List(Of CalendarEntry)

        Dim calEntries As New List(Of CalendarEntry)

        Dim _query As String = String.Empty

        Dim tOW As DataTable
        Dim trOW As DataTableReader

        Dim calendarEntryIDs As New List(Of ULong)

        Select Case _connection.Engine
            Case DbEngine.ACCESS
                Throw New NotImplementedException

            Case DbEngine.SQL
                _query = $"SELECT calendarEntryID FROM CalendarEntry WHERE serialCalendarEntryID={calendarEntrySerialId}"

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            tOW = _connection.ThreadSafeQueryCommand(_query, True)
        Catch ex As Exception
            AppLogManager.Error(ex)
            ' Unlike the group version, a failed query is logged and returns an empty list, so a
            ' failure looks like a series with no entries.
            Return New List(Of CalendarEntry)
        End Try
        trOW = tOW.CreateDataReader

        While trOW.Read

            calendarEntryIDs.Add(trOW.GetValueAsUlongOrError("calendarEntryID"))

        End While

        For Each calendarEntryID In calendarEntryIDs

            calEntries.Add(GetCalendarEntryByID(calendarEntryID))

        Next

        Return calEntries

    End Function

    ''' <summary>
    ''' Looks up the series ID of one entry. The result is 0 when the column is null, when no row is
    ''' found, or when the query fails (the failure is logged).
    ''' </summary>
    Public Function GetCalendarEntrySerialID(calEntryID As ULong) As ULong

        Dim _query As String = String.Empty

        Dim trOW As DataTableReader

        Dim serialEntryID As ULong = 0UL

        Select Case _connection.Engine

            Case DbEngine.ACCESS
                Throw New NotImplementedException
            Case DbEngine.SQL
                _query = String.Format(My.Resources.MSSQL_GetCalendarEntrySerialID, calEntryID)

            Case Else
                Throw New NotImplementedException
        End Select

        Try
            trOW = _connection.ThreadSafeQueryCommand(_query, True).CreateDataReader

            While trOW.Read

                ' If several rows come back, the last one wins.
                serialEntryID = trOW.GetValueAsUlong("serialCalendarEntryID").GetValueOrDefault


            End While
            trOW.Close()
        Catch ex As Exception
            AppLogManager.Error(ex)
            serialEntryID = 0UL
        End Try


        Return serialEntryID

    End Function

    ''' <summary>
    ''' Single-user wrapper around `GetCalendarEntriesOfUsers`. In the argument position where
    ''' `GetCalculationEntriesOfUser` passes `overrideAuthenticated`, this method always passes
    ''' False, and its last argument is always False.
    ''' </summary>
    Public Function GetCalendarEntriesOfUser(userID As ULong, startDate As Date, endDate As Date, Optional adjustDates As Boolean = True, Optional loadInvisibles As Boolean = True, Optional preFillCache As Boolean = False, Optional ohneAusZahlung As Boolean = False) As CalendarEntryList

        Dim user As AbsenceUser = GetUser(userID)
        Dim users As New List(Of AbsenceUser)
        ' ohneAusZahlung eingefügt, da Wert beim Tool übertragen werden musste. Wird hier enfach ignoriert.
        users.Add(user)


        Return GetCalendarEntriesOfUsers(users, startDate, endDate, False, adjustDates, loadInvisibles, preFillCache, False)


    End Function

    ''' <summary>
    ''' Overload that always passes `overrideAuthenticated` as False.
    ''' </summary>
    Public Function GetUserWithFullCalculationDetailsEx(userID As ULong, startDate As Date, endDate As Date, fillCalculationHolidays As Boolean) As AbsenceUser

        Return GetUserWithFullCalculationDetailsEx(userID, startDate, endDate, fillCalculationHolidays, False)

    End Function

    ''' <summary>
    ''' Loads the user and fills the calculation data in order: leave figures, optional holidays,
    ''' then the calculation entries.
    ''' </summary>
    Public Function GetUserWithFullCalculationDetailsEx(userID As ULong, startDate As Date, endDate As Date, fillCalculationHolidays As Boolean, overrideAuthenticated As Boolean, Optional loadInvisibles As Boolean = True) As AbsenceUser

        Dim u As AbsenceUser = GetUser(userID, True, True)

        ' Clearing first ensures that entries from an earlier call on the same user object are not
        ' counted twice after `AddRange`.
        u.ActualCalendarEntries.Clear()
        ' Only the year of `startDate` matters. For a start in year Y, `LeavePaidOfPrevYear` is
        ' read for Y−1 and the other figures for Y, even when `endDate` falls in a later year.
        u.ActualCalendarEntries.LeavePaidOfPrevYear = GetVLPaidLeavePostExpiry(u, startDate.AddYears(-1).Year)
        u.ActualCalendarEntries.SpareLeaveInDays = GetVLAnnualLeave(u, startDate.Year)
        u.ActualCalendarEntries.LeaveOfPrevYearInDays = GetLeaveOfPrevYear(u, startDate.Year, True, False, True)
        u.ActualCalendarEntries.ExtraLeaveInDays = GetVLSpecialLeave(u, startDate.Year)
        u.ActualCalendarEntries.ExtraLeaveComment = GetVLSpecialLeaveComment(u, startDate.Year)
        u.ActualCalendarEntries.LeaveExpiration = GetLeaveExpirationV3(u.ID, startDate.Year)
        u.ActualCalendarEntries.LeavePaidInDays = GetVLPaidLeavePostExpiry(u, startDate.Year)

        ' When `fillCalculationHolidays` is False, `ActualRegionHolidays` keeps whatever the user
        ' object already held.
        If fillCalculationHolidays Then
            u.ActualRegionHolidays.Clear()
            u.ActualRegionHolidays.AddRange(GetHolidayListOfUser(u))
        End If

        ' Entries are always cut here, so figures only count the part inside each entry's cut
        ' range. `AddRange` enumerates the deferred sequence once.
        Dim cutEntries As IEnumerable(Of CalendarEntry) = GetCalculationEntriesOfUser(u, startDate, endDate, True, overrideAuthenticated, loadInvisibles)

        u.ActualCalendarEntries.AddRange(cutEntries)

        ' Wegen User-Referenz
        For Each ce As CalendarEntry In u.ActualCalendarEntries
            ce.User = u
        Next

        Return u

    End Function

    ''' <summary>
    ''' Delegates with `fillCalculationHolidays` set to False, so holidays are not reloaded on this
    ''' path.
    ''' </summary>
    Public Function GetUserWithFullCalculationDetails(userID As ULong, startDate As Date, endDate As Date, Optional getPrj As Boolean = True, Optional dontSetLeaveOfPrevYear As Boolean = False, Optional overrideAuthenticated As Boolean = False) As AbsenceUser

        Dim u As AbsenceUser = GetUserWithFullCalculationDetailsEx(userID, startDate, endDate, False, overrideAuthenticated)

        Return u

    End Function

    ''' <summary>
    ''' Returns a user's non-deleted entries for whole days from the start of `startDate` to
    ''' 23:59:59 of `endDate`, with no `adjustDates` option. The result is a deferred LINQ sequence.
    ''' Filtering and cutting run only when it is enumerated, and each enumeration creates new cut
    ''' copies.
    ''' </summary>
    Public Function GetCalculationEntriesOfUser(u As AbsenceUser, startDate As Date, endDate As Date, cutEntries As Boolean, Optional overrideAuthenticated As Boolean = False, Optional loadInvisibles As Boolean = True) As IEnumerable(Of CalendarEntry)

        Dim loadAll As Boolean = True
        Dim entryList As CalendarEntryList
        Dim filteredList As IEnumerable(Of CalendarEntry)
        Dim cutList As IEnumerable(Of CalendarEntry)
        Dim userList As New List(Of AbsenceUser)

        userList.Add(u)
        'äusseres Datum nehmen *********************
        entryList = GetCalendarEntriesOfUsers(userList, startDate.Date, endDate.Date.AddDays(1).AddSeconds(-1), overrideAuthenticated, loadAll, loadInvisibles, False, False)

        ' Deleted entries are excluded before cutting, so they never reach the calculation.
        filteredList = entryList.Where(Function(ce As CalendarEntry) Not ce.IsDeleted)

        If cutEntries Then
            cutList = filteredList.Select(AddressOf CutEntryForCalculation)
        Else
            cutList = filteredList
        End If

        Return cutList
    End Function

    Public Function GetDeputysStatusString(entry As CalendarEntry) As String

        Return ""
    End Function

    ''' <summary>
    ''' Trims an entry to its `CutStart`/`CutEnd` window when it reaches past either edge. An entry
    ''' running Monday to Friday with a cut window of Wednesday to Friday becomes a new
    ''' Wednesday-to-Friday entry. Entries already inside the window come back as the same instance.
    ''' </summary>
    Public Shared Function CutEntryForCalculation(calEntry As CalendarEntry) As CalendarEntry

        If calEntry.EntryStart < calEntry.CutStart OrElse
           calEntry.EntryEnd > calEntry.CutEnd Then
            ' The copy takes only the values passed to the constructor and the initializer. It
            ' keeps the original `EntryDays` and is marked `ManualIfNoDays`. Other properties,
            ' such as further deputies, half-day flags and `GroupId`, are not set here.
            Return New CalendarEntry(calEntry.CutStart, calEntry.CutEnd, calEntry.ID, calEntry.Type, calEntry.User, calEntry.Caption, calEntry.Deputy, calEntry.EntryDayTime, calEntry.GetOverTimeRichtigWerte, calEntry.ChangeEntries) With {.Comment = calEntry.Comment,
                                                                                                                                                                                                                                          .SerialID = calEntry.SerialID,
                                                                                                                                                                                                                                          .EntryDays = calEntry.EntryDays,
                                                                                                                                                                                                                                          .SubtractedFromZE = calEntry.SubtractedFromZE,
                                                                                                                                                                                                                                          .ManualIfNoDays = True}
        Else
            Return calEntry
        End If

    End Function

End Class
