' Loads calendar entries, authorisation rights and user messages from the database into list
' objects for AbsenceManager. Each method chooses its SQL by the engine of the shared _connection;
' MSSQL is the only engine handled, and the others throw NotImplementedException. The method fills
' the SQL with its arguments, runs it through ThreadSafeQueryCommand and reads the resulting
' DataTableReader row by row, turning columns into values with the GetValueAs helpers. The message
' loaders share one row mapping. They differ in which query they run, whether linked users and
' calendar entries are fully loaded, and whether rows are filtered by date after reading.
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.DataManagement
Imports System.Globalization
Imports System.Timers

Partial Public Class AbsenceManager

#Region "Calendar Entries"

    ''' <summary>
    ''' Builds one CalendarEntry per row returned for the given entry type IDs and period, with its
    ''' type, user, deputy, day time and a single change record. Each row triggers user lookups and
    ''' a day calculation, so cost grows with the number of rows.
    ''' </summary>
    <Obsolete>
    Public Function GetCalendarEntriesByTypeList(ByVal entryTypes As CalendarEntryTypeList, ByVal startDate As Date, ByVal endDate As Date, Optional ByVal adjustDates As Boolean = True) As CalendarEntryList

        ' Genaues Hinzufügen des Timespans bei Enddatum um exakt 23:59 des Tages zu erhalten (Verhindert Doppeleinträge)
        If adjustDates Then
            ' With adjustDates, the range is widened to whole days. A start of 14:00 becomes
            ' midnight of that day. An end of 09:30 becomes 23:59:59 of its own day, not midnight
            ' of the next day, so an entry that starts at the next midnight is not also matched.
            startDate = startDate.Date
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)
        End If

        Dim calendarEntriesList As New CalendarEntryList
        Dim strEntryTypes As String = String.Empty
        Dim i As Integer = 0

        ' Joins the type IDs with semicolons and no trailing separator: IDs 3, 7 and 9 give
        ' "3;7;9". An empty list leaves an empty string, which still goes into the query.
        For i = 0 To entryTypes.Count - 1
            If i < entryTypes.Count - 1 Then
                strEntryTypes = strEntryTypes & entryTypes(i).ID & ";"
            Else
                strEntryTypes = strEntryTypes & entryTypes(i).ID
            End If
        Next

        Dim strSQL As String = String.Empty

        Dim usr As AbsenceUser = Nothing
        Dim dep As AbsenceUser = Nothing
        Dim chUsr As AbsenceUser = Nothing

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' Placeholders are {0} language, {1} the joined type IDs, and {2}/{3} the bounds
                ' in the culture-invariant sortable "s" pattern. The query text therefore does not
                ' depend on the current culture's date format.
                strSQL = String.Format(My.Resources.MSSQL_GetCalendarEntriesByTypeList, _language, strEntryTypes, startDate.ToString("s"), endDate.ToString("s"))

            Case Else
                Throw New NotImplementedException()
        End Select

        ' The result is read through a DataTableReader over the query result, so the loop below
        ' works on rows already fetched.
        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader()

        Do While rdr.Read()
            ' Columns read with an OrError helper are required values. Plain helpers return
            ' Nullable or String, and OrDefault helpers substitute the given fallback.
            Dim entryType As Integer = GetValueAsIntegerOrError(rdr, "calendarEntryTypeID")
            Dim entryName As String = GetValueAsString(rdr, "calendarEntryType")
            Dim isAbsence As Boolean = GetValueAsBooleanOrError(rdr, "isAbsence")
            Dim visible As Nullable(Of Boolean) = GetValueAsBoolean(rdr, "visible")
            Dim pMode As Boolean = GetValueAsBooleanOrError(rdr, "planMode")
            Dim mApp As Boolean = GetValueAsBooleanOrError(rdr, "multipleApproval")
            Dim fullAssisR As Boolean = GetValueAsBooleanOrError(rdr, "fullAssistantRights")
            Dim outOOff As Boolean = GetValueAsBooleanOrError(rdr, "outOfOfficeEmail")
            Dim eEntry As Boolean = GetValueAsBooleanOrError(rdr, "doExchangeEntry")
            Dim defaultStatus As CalendarEntryChange = New CalendarEntryChange(GetValueAsString(rdr, "defaultStatus"))
            Dim chargeValue As Decimal = GetValueAsDecimalOrError(rdr, "chargeValue")
            ' If a colour column is null, GetValueOrDefault uses the literal shown instead.
            Dim fColor As Integer = GetValueAsInteger(rdr, "foreColor").GetValueOrDefault(&HFF000000)
            Dim bColor As Integer = GetValueAsInteger(rdr, "backColor").GetValueOrDefault(&HFFADD8E6)
            Dim entryClass As String = GetValueAsString(rdr, "calendarEntryClassID")
            Dim dayType As String = GetValueAsString(rdr, "calendarEntryDayTypeID")
            Dim dayValue As Decimal = GetValueAsDecimalOrError(rdr, "dayValue")
            Dim hourValue As Decimal = GetValueAsDecimalOrError(rdr, "hourValue")

            ' Each row builds its own CalendarEntryType instance, even when several rows share the
            ' same type ID. Entries in the returned list therefore never share a type object.
            Dim cETyp As New CalendarEntryType(entryType, entryName, isAbsence, visible, pMode, mApp, fullAssisR, outOOff, eEntry, chargeValue,
                                               fColor, bColor, entryClass, dayType, dayValue, hourValue)
            cETyp.ClassLabel = GetValueAsString(rdr, "calendarEntryClass")
            cETyp.IsCustom = GetValueAsBooleanOrDefault(rdr, "isCustom", True)
            cETyp.VisibleInApp = GetValueAsBooleanOrDefault(rdr, "visibleInApp", True)
            cETyp.ShortName = GetValueAsString(rdr, "shortName")
            cETyp.RequestMode = GetValueAsBooleanOrError(rdr, "requestMode")
            cETyp.ApprovalRequired = GetValueAsBooleanOrError(rdr, "approvalRequired")
            cETyp.IgnoreVisibleALTA = GetValueAsBooleanOrError(rdr, "ignoreVisibleALTA")
            ' A null sortingNumber becomes -2, and a null deputyActivation becomes the Optional
            ' member of DeputyTypesOfActivation.
            cETyp.SortingNumber = GetValueAsIntegerOrDefault(rdr, "sortingNumber", -2)
            cETyp.DeputyActivation = GetValueAsIntegerOrDefault(rdr, "deputyActivation", CInt(DeputyTypesOfActivation.[Optional]))
            cETyp.DefaultStatus = defaultStatus
            Dim dayTime As New CalendarEntryDayTime(GetValueAsString(rdr, "calendarEntryDayTimeID"), GetValueAsString(rdr, "calendarEntryDayTime"))

            ' The owning user is required (OrError) and is loaded through GetUser with fixed flags
            ' for every row.
            usr = GetUser(GetValueAsUlongOrError(rdr, "userID"), False, False, True, False, False, 1)
            ' Resetting dep and chUsr for each row keeps a previous row's deputy or changer from
            ' carrying over when this row's ID column is null.
            dep = Nothing

            Dim depID As ULong? = GetValueAsUlong(rdr, "deputyID")
            If depID.HasValue Then
                dep = GetUser(depID.Value, False, False, True, False, False, 1)
            End If
            chUsr = Nothing
            Dim chUsrID As UInt64? = GetValueAsUlong(rdr, "changerUserID")
            ' The changer is resolved with GetUserOrDefault, while the owner and deputy use
            ' GetUser.
            If chUsrID.HasValue Then chUsr = GetUserOrDefault(chUsrID.Value, False, False)

            Dim calEntry As CalendarEntry = New CalendarEntry(GetValueAsDateTimeOrError(rdr, "entryStart"), _
                                                              GetValueAsDateTimeOrError(rdr, "entryEnd"), _
                                                              GetValueAsUlongOrError(rdr, "calendarEntryID"), cETyp, usr, _
                                                              GetValueAsString(rdr, "caption"), dep, dayTime, 0, Nothing, "")

            ' The row carries one change record, which becomes the only item added to
            ' ChangeEntries here.
            Dim cET As CalendarEntryChange = New CalendarEntryChange(GetValueAsString(rdr, "calendarEntryChangeTypeID"), _
                           GetValueAsString(rdr, "calendarEntryChangeType"), GetValueAsDateTimeOrError(rdr, "changeDateTime"), chUsr)

            calEntry.ChangeEntries.Add(cET)

            calEntry.Comment = GetValueAsString(rdr, "comment")
            ' Missing serial ID, approve count and flags fall back to 0 or False through
            ' GetValueOrDefault, and groupId falls back to 0.
            calEntry.SerialID = GetValueAsUlong(rdr, "serialCalendarEntryID").GetValueOrDefault()
            calEntry.GroupId = GetValueAsIntegerOrDefault(rdr, "groupId", 0)
            calEntry.ApproveCount = GetValueAsInteger(rdr, "approveCount").GetValueOrDefault()
            calEntry.SubtractedFromZE = GetValueAsBoolean(rdr, "subtractedFromZE").GetValueOrDefault()
            calEntry.StartNachmittag = GetValueAsBoolean(rdr, "StartNachmittag").GetValueOrDefault()
            calEntry.EndVormittag = GetValueAsBoolean(rdr, "EndVormittag").GetValueOrDefault()

            ' Called after every row field, including both half-day flags, has been set on
            ' calEntry. GetEntryDaysWithCalculation therefore receives the fully filled entry.
            calEntry.EntryDays = GetEntryDaysWithCalculation(calEntry)

            calendarEntriesList.Add(calEntry)
        Loop
        Return calendarEntriesList
    End Function

#End Region

#Region "Rights Management"

    ''' <summary>
    ''' Returns every authorisation the language-specific query yields. Each row becomes an
    ''' Authorisation with its ID, label and False as the third argument.
    ''' </summary>
    Public Function GetRightsList() As AuthorisationList

        Dim rList As New AuthorisationList
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MSSQL
                strSQL = String.Format(My.Resources.MSSQL_GetRightsList, _language)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader()

        Do While rdr.Read()
            rList.Add(New Authorisation(GetValueAsString(rdr, "authorisationID"), GetValueAsString(rdr, "authorisation"), False))
        Loop
        Return rList
    End Function

#End Region

    ''' <summary>
    ''' Loads a user's inbox with full sender, recipient and linked calendar entry. creationDate
    ''' filters in memory after each row is fully built, so rows that are filtered out still cost
    ''' their lookups.
    ''' </summary>
    Public Function GetUserInboxMessages(ByVal usr As User, Optional ByVal creationDate As Date = #1/1/1900#) As UserMessageList
        Dim msgList As New UserMessageList()
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The query is filled only with usr.ID, so the date filter below is not part of
                ' the SQL.
                strSQL = String.Format(My.Resources.MSSQL_GetUserInboxMessages, usr.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader
        ' An empty result skips the loop and returns an empty list.
        If rdr.HasRows Then
            Do While rdr.Read
                Dim msg As New UserMessage
                msg.ID = GetValueAsUlongOrError(rdr, "messageID")
                ' A null user ID becomes 0 through GetValueOrDefault and is still passed to
                ' GetUserLight.
                msg.FromUser = GetUserLight(GetValueAsUlong(rdr, "fromUserID").GetValueOrDefault())
                msg.ToUser = GetUserLight(GetValueAsUlong(rdr, "toUserID").GetValueOrDefault())
                msg.MsgDate = GetValueAsDateTime(rdr, "msgDate").GetValueOrDefault()
                msg.Subject = GetValueAsString(rdr, "msgSubject")
                msg.Body = GetValueAsString(rdr, "msgBody")
                msg.MsgRead = GetValueAsDateTime(rdr, "msgRead").GetValueOrDefault()
                msg.MsgSentMail = GetValueAsDateTime(rdr, "msgSentMail").GetValueOrDefault()
                Dim entryID As ULong = GetValueAsUlong(rdr, "calendarEntryID").GetValueOrDefault()
                ' An entry ID of 0 means no linked entry. A blank CalendarEntry is set in that
                ' case so CalEntry is not Nothing; otherwise GetCalendarEntryByID runs once per
                ' message.
                If entryID <> 0 Then
                    msg.CalEntry = GetCalendarEntryByID(entryID, True)
                Else
                    msg.CalEntry = New CalendarEntry
                End If
                ' A null msgDate becomes Date.MinValue, which is earlier than the 1/1/1900
                ' default. Such messages are dropped even when no creationDate is passed.
                If msg.MsgDate >= creationDate Then
                    msgList.Add(msg)
                End If
            Loop
        End If
        Return msgList
    End Function

    ''' <summary>
    ''' Same query and mapping as GetUserInboxMessages, but the linked entry is not loaded. This
    ''' skips one GetCalendarEntryByID call per message.
    ''' </summary>
    Public Function GetUserInboxMessagesLight(ByVal userId As ULong, Optional ByVal creationDate As Date = #1/1/1900#) As UserMessageList
        Dim msgList As New UserMessageList()
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                strSQL = String.Format(My.Resources.MSSQL_GetUserInboxMessages, userId)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader
        If rdr.HasRows Then
            Do While rdr.Read
                Dim msg As New UserMessage
                msg.ID = GetValueAsUlongOrError(rdr, "messageID")
                msg.FromUser = GetUserLight(GetValueAsUlong(rdr, "fromUserID").GetValueOrDefault())
                msg.ToUser = GetUserLight(GetValueAsUlong(rdr, "toUserID").GetValueOrDefault())
                msg.MsgDate = GetValueAsDateTime(rdr, "msgDate").GetValueOrDefault()
                msg.Subject = GetValueAsString(rdr, "msgSubject")
                msg.Body = GetValueAsString(rdr, "msgBody")
                msg.MsgRead = GetValueAsDateTime(rdr, "msgRead").GetValueOrDefault()
                msg.MsgSentMail = GetValueAsDateTime(rdr, "msgSentMail").GetValueOrDefault()
                Dim entryID As ULong = GetValueAsUlong(rdr, "calendarEntryID").GetValueOrDefault()
                If entryID <> 0 Then
                    ' Callers get a shell entry carrying only the ID. They must load it themselves
                    ' if they need more than the ID.
                    msg.CalEntry = New CalendarEntry
                    msg.CalEntry.ID = entryID
                Else
                    msg.CalEntry = New CalendarEntry
                End If
                If msg.MsgDate >= creationDate Then
                    msgList.Add(msg)
                End If
            Loop
        End If
        Return msgList
    End Function

    ''' <summary>
    ''' Convenience overload that forwards usr.ID and the date filter.
    ''' </summary>
    Public Function GetUserInboxMessagesLight(ByVal usr As User, Optional ByVal creationDate As Date = #1/1/1900#) As UserMessageList
        Return GetUserInboxMessagesLight(usr.ID, creationDate)
    End Function

    ''' <summary>
    ''' Loads every message tied to calEntry.ID, with full users and entries. No date filter is
    ''' applied, and an empty result gives an empty list.
    ''' </summary>
    Public Function GetUserMessagesByCalEntry(ByVal calEntry As CalendarEntry) As UserMessageList
        Dim msgList As New UserMessageList()
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                strSQL = String.Format(My.Resources.MSSQL_GetUserMessagesByCalEntry, calEntry.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader
        Do While rdr.Read
            Dim msg As New UserMessage
            msg.ID = GetValueAsUlongOrError(rdr, "messageID")
            msg.FromUser = GetUserLight(GetValueAsUlong(rdr, "fromUserID").GetValueOrDefault())
            msg.ToUser = GetUserLight(GetValueAsUlong(rdr, "toUserID").GetValueOrDefault())
            msg.MsgDate = GetValueAsDateTime(rdr, "msgDate").GetValueOrDefault()
            msg.Subject = GetValueAsString(rdr, "msgSubject")
            msg.Body = GetValueAsString(rdr, "msgBody")
            msg.MsgRead = GetValueAsDateTime(rdr, "msgRead").GetValueOrDefault()
            msg.MsgSentMail = GetValueAsDateTime(rdr, "msgSentMail").GetValueOrDefault()
            Dim entryID As ULong = GetValueAsUlong(rdr, "calendarEntryID").GetValueOrDefault()
            If entryID <> 0 Then
                msg.CalEntry = GetCalendarEntryByID(entryID, True)
            Else
                msg.CalEntry = New CalendarEntry
            End If
            msgList.Add(msg)
        Loop
        Return msgList
    End Function

    ''' <summary>
    ''' Returns one message by ID. If no row matches, the freshly created UserMessage is returned
    ''' with its defaults; if several rows matched, the last one read would win.
    ''' </summary>
    Public Function GetUserMessageByID(ByVal msgID As ULong) As UserMessage
        Dim msg As New UserMessage
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The numeric msgID is written into the SQL text as a quoted literal.
                strSQL = String.Format("SELECT * FROM Message WHERE messageID = '{0}'", msgID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader
        Do While rdr.Read
            msg.ID = GetValueAsUlongOrError(rdr, "messageID")
            msg.FromUser = GetUserLight(GetValueAsUlong(rdr, "fromUserID").GetValueOrDefault())
            msg.ToUser = GetUserLight(GetValueAsUlong(rdr, "toUserID").GetValueOrDefault())
            msg.MsgDate = GetValueAsDateTime(rdr, "msgDate").GetValueOrDefault()
            msg.Subject = GetValueAsString(rdr, "msgSubject")
            msg.Body = GetValueAsString(rdr, "msgBody")
            msg.MsgRead = GetValueAsDateTime(rdr, "msgRead").GetValueOrDefault()
            msg.MsgSentMail = GetValueAsDateTime(rdr, "msgSentMail").GetValueOrDefault()
            Dim entryID As ULong = GetValueAsUlong(rdr, "calendarEntryID").GetValueOrDefault()
            If entryID <> 0 Then
                msg.CalEntry = GetCalendarEntryByID(entryID, True)
            Else
                msg.CalEntry = New CalendarEntry
            End If
        Loop
        Return msg
    End Function

    ''' <summary>Selbsterklärend. Anmerkung: Das Holen der MAs bei allen Messages lässt unsere Performance um 80-100% fallen! :( -- deswegen nur wenn nötig!</summary>
    ''' <param name="needUsers">Sets weather or not to include the users from and to to reduce performance impact!</param>
    ''' <returns>Collection with unsent User messages</returns>
    Public Function GetUnsentMessages(Optional ByVal needUsers As Boolean = True) As UserMessageList
        ' Before the loop, needUsers decides whether sender and recipient are loaded per row or
        ' whether only their IDs are copied.
        Dim msgList As New UserMessageList()
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' This query takes no parameters, so the resource text is used as is.
                strSQL = My.Resources.MSSQL_GetUserUnsentMessages
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader
        Do While rdr.Read
            Dim msg As New UserMessage
            msg.ID = GetValueAsUlongOrError(rdr, "messageID")
            If needUsers Then
                msg.FromUser = GetUserLight(GetValueAsUlong(rdr, "fromUserID").GetValueOrDefault())
                msg.ToUser = GetUserLight(GetValueAsUlong(rdr, "toUserID").GetValueOrDefault())
            Else
                ' Without needUsers, only the IDs are written into msg.FromUser and msg.ToUser; no
                ' user lookup runs.
                msg.FromUser.ID = GetValueAsUlongOrDefault(rdr, "fromUserID", 0UL)
                msg.ToUser.ID = GetValueAsUlongOrDefault(rdr, "toUserID", 0UL)
            End If
            msg.MsgDate = GetValueAsDateTime(rdr, "msgDate").GetValueOrDefault()
            msg.Subject = GetValueAsString(rdr, "msgSubject")
            msg.Body = GetValueAsString(rdr, "msgBody")
            msg.MsgRead = GetValueAsDateTime(rdr, "msgRead").GetValueOrDefault()
            msg.MsgSentMail = GetValueAsDateTime(rdr, "msgSentMail").GetValueOrDefault()
            Dim entryID As ULong = GetValueAsUlong(rdr, "calendarEntryID").GetValueOrDefault()
            If entryID <> 0 Then
                msg.CalEntry = GetCalendarEntryByID(entryID, True)
            Else
                msg.CalEntry = New CalendarEntry
            End If
            ' A null showActionLinks is treated as True, and a null firstEntryId becomes 0.
            msg.ShowActionLinks = GetValueAsBoolean(rdr, "showActionLinks").GetValueOrDefault(True)
            msg.firstEntryId = GetValueAsUlong(rdr, "firstEntryId").GetValueOrDefault
            msgList.Add(msg)
        Loop

        Return msgList
    End Function

    ''' <summary>Loads a messagelist with all unsent messages of the user with UserID</summary>
    ''' <param name="userID">UserID of elligible user to send messages of</param>
    ''' <returns>Returns a List of UserMessages with unsent messages of user with UserID</returns>
    Public Function GetUnsentMessagesOfUser(ByVal userID As ULong) As UserMessageList
        ' Same row mapping as GetUnsentMessages with needUsers set, restricted by the query to the
        ' given userID.
        Dim msgList As New UserMessageList()
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                strSQL = String.Format(My.Resources.MSSQL_GetUserUnsentMessagesOfUser, userID)
            Case Else
                Throw New NotImplementedException()
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader
        Do While rdr.Read
            Dim msg As New UserMessage
            msg.ID = GetValueAsUlongOrError(rdr, "messageID")
            msg.FromUser = GetUserLight(GetValueAsUlong(rdr, "fromUserID").GetValueOrDefault())
            msg.ToUser = GetUserLight(GetValueAsUlong(rdr, "toUserID").GetValueOrDefault())
            msg.MsgDate = GetValueAsDateTime(rdr, "msgDate").GetValueOrDefault()
            msg.Subject = GetValueAsString(rdr, "msgSubject")
            msg.Body = GetValueAsString(rdr, "msgBody")
            msg.MsgRead = GetValueAsDateTime(rdr, "msgRead").GetValueOrDefault()
            msg.MsgSentMail = GetValueAsDateTime(rdr, "msgSentMail").GetValueOrDefault()
            Dim entryID As ULong = GetValueAsUlong(rdr, "calendarEntryID").GetValueOrDefault()
            If entryID <> 0 Then
                msg.CalEntry = GetCalendarEntryByID(entryID, True)
            Else
                msg.CalEntry = New CalendarEntry
            End If
            msg.ShowActionLinks = GetValueAsBoolean(rdr, "showActionLinks").GetValueOrDefault(True)
            msg.firstEntryId = GetValueAsUlong(rdr, "firstEntryId").GetValueOrDefault
            msgList.Add(msg)
        Loop

        Return msgList
    End Function

    ''' <summary>
    ''' Loads messages the user sent, with full users and linked entry, and filters by creationDate
    ''' in memory after reading each row.
    ''' </summary>
    Public Function GetUserOutboxMessages(ByVal usr As User, Optional ByVal creationDate As Date = #1/1/1900#) As UserMessageList
        Dim msgList As UserMessageList = New UserMessageList
        Dim strSQL As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.OLEDB
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                strSQL = String.Format(My.Resources.MSSQL_GetUserOutboxMessages, usr.ID)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(strSQL, True).CreateDataReader
        Do While rdr.Read
            Dim msg As UserMessage = New UserMessage
            msg.ID = GetValueAsUlongOrError(rdr, "messageID")
            msg.FromUser = GetUserLight(GetValueAsUlong(rdr, "fromUserID").GetValueOrDefault())
            msg.ToUser = GetUserLight(GetValueAsUlong(rdr, "toUserID").GetValueOrDefault())
            msg.MsgDate = GetValueAsDateTime(rdr, "msgDate").GetValueOrDefault()
            msg.Subject = GetValueAsString(rdr, "msgSubject")
            msg.Body = GetValueAsString(rdr, "msgBody")
            msg.MsgRead = GetValueAsDateTime(rdr, "msgRead").GetValueOrDefault()
            msg.MsgSentMail = GetValueAsDateTime(rdr, "msgSentMail").GetValueOrDefault()
            Dim entryID As ULong = GetValueAsUlong(rdr, "calendarEntryID").GetValueOrDefault()
            ' CalEntry is assigned only when the row links an entry; when entryID is 0, the
            ' property keeps whatever UserMessage holds after construction.
            If entryID <> 0 Then
                msg.CalEntry = GetCalendarEntryByID(entryID, True)
            End If
            ' The same date rule as the inbox applies: a null msgDate becomes Date.MinValue, so
            ' such messages fail the default 1/1/1900 check.
            If msg.MsgDate >= creationDate Then
                msgList.Add(msg)
            End If
        Loop
        Return msgList
    End Function

End Class
