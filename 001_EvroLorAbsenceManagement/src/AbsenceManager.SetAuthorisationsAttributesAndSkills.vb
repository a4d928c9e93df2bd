Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL


Partial Public Class AbsenceManager

#Region "Properties"


#End Region

#Region "Private  Methods"

    ''' <summary>
    ''' Chooses recipients for a notice about an entry. If NOTIFY_ALL_ALS is "1", the list comes
    ''' straight from GetAllAvailableLeadersForUserEntryMail. Otherwise this method builds a list
    ''' holding at most one user, taken from GetFirstAvailableLeaderForUserEntryMail.
    ''' </summary>
    Private Function GetRecipientsForEntryMessage(calentry As CalendarEntry, Optional withHasPartialCheck As Boolean = True) As List(Of AbsenceUser)
        Dim lst As List(Of AbsenceUser)

        ' Only the exact text "1" selects the all-leaders path. Any other parameter value falls
        ' through to the single-recipient branch.
        If GetGlobalParameter("NOTIFY_ALL_ALS", True) = "1" Then
            lst = GetAllAvailableLeadersForUserEntryMail(calentry.User, calentry, True)
        Else

            lst = New List(Of AbsenceUser)

            ' The third argument is the entry's own isStellvetreterMussGenehmigt result, fed with
            ' whether DEPUTY_MUST_APPROVE is "1". withHasPartialCheck is passed on unchanged.
            Dim als As AbsenceUser = GetFirstAvailableLeaderForUserEntryMail(calentry.User, calentry,
                                                                        calentry.isStellvetreterMussGenehmigt(GetGlobalParameter("DEPUTY_MUST_APPROVE", True) = "1", Nothing),
                                                                        withHasPartialCheck)
            ' A missing result and a user with ID 0 both count as "no leader found". In either
            ' case the list stays empty, so this branch returns an empty list rather than Nothing.
            If Not als Is Nothing Then
                If als.ID <> 0 Then
                    lst.Add(als)
                End If
            End If

        End If

        Return lst
    End Function

    ''' <summary>
    ''' Gathers every level-2 leader and substitute of each organisational unit the applicant
    ''' belongs to, optionally climbing to parent units. It drops the applicant, duplicates, absent
    ''' approvers and anyone who has already given a partial approval. If no one is left, it falls
    ''' back to a configured user, then sorts by Priority.
    ''' </summary>
    Private Function GetRecipientsForEntryMessageFotMultipleApproval(calentry As CalendarEntry) As List(Of AbsenceUser)

        Dim recipients As New List(Of AbsenceUser)
        Dim orgList As OrganisationalUnitList = GetOrganisationalUnitListOfUser_New(calentry.User.ID, False)


        ' Each of the applicant's units starts its own walk up the hierarchy, so a parent shared
        ' by two units is visited twice. The Exists check below keeps its users from being added
        ' twice.
        For Each unit In orgList
            Dim lvl As OrganisationalUnit
            lvl = unit
            ' The walk stops at the first unit ID below zero. Parent IDs from
            ' GetParentOrganisationalUnitID feed back in here, so the loop ends only when that
            ' chain yields a negative ID.
            Do Until lvl.ID < 0

                ' Leaders come first and substitutes are appended to the same list. A person who
                ' is both is filtered to one entry by the Exists check below.
                Dim ulist As List(Of AbsenceUser) = GetUserListByUnitAndLevel(lvl, 2, UnitUserType.Leader)
                ulist.AddRange(GetUserListByUnitAndLevel(lvl, 2, UnitUserType.Substitute))

                For Each abu In ulist
                    ' Example: someone who leads unit A and substitutes in A's parent unit B is
                    ' added the first time they are met, in A. When B is visited they are skipped.
                    If abu.ID <> calentry.User.ID AndAlso Not recipients.Exists(Function(u) u.ID = abu.ID) Then

                        ' Wenn eine abwesenheit an diesem Tag aktuell beantragt oder genehmigt ist, soll kein workflow angelegt werden...
                        'andernfals kann es zu falschen workflows kommen, diese inaktiv bleiben.
                        If GetGlobalParameter("REQUIRE_APPROVAL_BY_ABSENT", True) = "1" OrElse UserIsPresenceAndVerfuegbar(GetUser(abu.ID, False, False, True, False, False, 1), Date.Today) Then

                            ' Approvers who have already partially approved this entry are not
                            ' asked again.
                            If Not calentry.HasPartialApprovalBy(abu) Then
                                recipients.Add(abu)
                            End If
                        End If
                    End If
                Next

                ' Without inheritance, each unit gets one pass of the Do loop, so only the
                ' applicant's own units are asked.
                If GetGlobalParameter("PERMISSION_INHERITANCE", True) <> "1" Then Exit Do

                ' The parent is represented by a fresh unit carrying only its ID and an empty
                ' name. This is enough for the level lookup and for the loop's ID test.
                lvl = New OrganisationalUnit(GetParentOrganisationalUnitID(lvl.ID), "")
            Loop


        Next

        ' This runs before the fallback below, so the fallback user is not subject to this filter.
        recipients.RemoveAll(Function(u) u.ID = calentry.User.ID)

        If recipients.Count = 0 Then

            ' The fallback applies only when WENN_KEIN_GENEHMIGER_ANWESEND parses as an unsigned
            ' number above zero. For example, "17" tries user 17, while "0" or non-numeric text
            ' leaves the list empty.
            Dim unr As ULong = 0
            If ULong.TryParse(GetGlobalParameter("WENN_KEIN_GENEHMIGER_ANWESEND", True), unr) AndAlso unr > 0 Then
                Dim fallbackUser As AbsenceUser = GetUser(unr, False, False, True, False, False, 1)
                ' The fallback is added only if the lookup returns a user with a positive ID.
                If fallbackUser IsNot Nothing AndAlso fallbackUser.ID > 0 Then
                    recipients.Add(fallbackUser)
                End If
            End If
        End If

        ' The sort is ascending by Priority. List(Of T).Sort is not stable, so recipients with
        ' equal priority may not keep the order in which they were gathered.
        recipients.Sort(Function(x, y) x.Priority.CompareTo(y.Priority))

        Return recipients
    End Function



    ''' <summary>
    ''' Sends extended-rule notices for an entry, starting at the applicant's own unit. It climbs to
    ''' parent units only while PERMISSION_INHERITANCE_MAIL is "1". The same gesendet list is used
    ''' at every level, so a user matched by rules on several levels is notified once per call
    ''' chain.
    ''' </summary>
    Private Sub SetExtendedNotificationMessages(calEntry As CalendarEntry, change As String, exceeds As Boolean, altStatus As String, ByRef gesendet As List(Of ULong))
        Dim org As OrganisationalUnit = calEntry.User.OrgUnit
        ' The loop stops once a unit ID below zero is reached, either through the parent chain or
        ' through the -1 sentinel set below.
        Do Until org.ID < 0
            SetExtendedNotificationMessagesForEntry(calEntry, org, change, exceeds, altStatus, gesendet)
            If GetGlobalParameter("PERMISSION_INHERITANCE_MAIL", True) = "1" Then
                org = New OrganisationalUnit(GetParentOrganisationalUnitID(org.ID), "")
            Else
                ' A unit with ID -1 ends the loop after the first pass, so only the applicant's
                ' own unit is processed.
                org = New OrganisationalUnit(-1, "")
            End If
        Loop

    End Sub
    ''' <summary>
    ''' Applies one unit's extended notification rules. A rule fires when its absence type matches
    ''' the entry's type and its status matches the change. It builds and stores the matching
    ''' message, queues an action message in _lastActionInfo, and records the recipient in gesendet.
    ''' </summary>
    Private Sub SetExtendedNotificationMessagesForEntry(calEntry As CalendarEntry, currentOrgUnit As OrganisationalUnit, change As String, exceeds As Boolean, altStatus As String, ByRef gesendet As List(Of ULong))

        Dim lst As ExtendedNotificationRuleList = GetExtendedNotificationList(currentOrgUnit, True)
        Dim ext As String = change
        ' "CHANGE" is translated into the entry's ActualStatus. For example, a change whose
        ' ActualStatus is "APPROVAL" triggers rules with Status "APPROVAL".
        If change = "CHANGE" Then ext = calEntry.ActualStatus

        For Each ent As ExtendedNotificationRule In lst
            If ent.Type.ID = calEntry.Type.ID Then

                ' AndAlso binds tighter than OrElse, so this reads as an exact match OR (rule
                ' "DISAPPROVAL" AND change "DEPUTYDISAPPROVAL"). Disapproval rules therefore also
                ' fire on deputy disapprovals.
                If ent.Status = ext OrElse ent.Status = "DISAPPROVAL" AndAlso ext = "DEPUTYDISAPPROVAL" Then

                    ' The logged-in user who triggered the change is never notified through a
                    ' rule.
                    If ent.User.ID <> LoggedUser.ID Then
                        ' A recipient already in gesendet, from an earlier rule, level or caller,
                        ' is skipped.
                        If Not gesendet.Any(Function(uid) uid = ent.User.ID) Then
                            ' If ext matches none of these cases, nothing is sent and the user is
                            ' not recorded in gesendet.
                            Select Case ext
                                Case "APPLICATION"

                                    Dim application As UserMessage = BuildMessageForApplication(LoggedUser, ent.User, calEntry, exceeds, False)
                                    SetUserMailMessage(application)
                                    ' Only application notices copy the stored message's
                                    ' MsgContext onto the action message. The other cases keep
                                    ' what BuildMailActionMessage produced.
                                    Dim actionMsg As ActionMessageEX = BuildMailActionMessage(ent.User, True)
                                    actionMsg.MsgContext = application.MsgContext
                                    _lastActionInfo.Add(actionMsg)
                                    ' The user ID is recorded only after the message has been
                                    ' stored and queued.
                                    gesendet.Add(ent.User.ID)

                                Case "APPROVAL"
                                    Dim approve As UserMessage = BuildMessageForApproval(LoggedUser, ent.User, calEntry, exceeds, False, altStatus)
                                    SetUserMailMessage(approve)
                                    _lastActionInfo.Add(BuildMailActionMessage(ent.User, True))
                                    gesendet.Add(ent.User.ID)

                                Case "DISAPPROVAL"
                                    Dim ablehnung As UserMessage = BuildMessageForDisapproval(LoggedUser, ent.User, calEntry, False)
                                    SetUserMailMessage(ablehnung)
                                    _lastActionInfo.Add(BuildMailActionMessage(ent.User, True))
                                    gesendet.Add(ent.User.ID)

                                Case "CANCELATION"
                                    Dim storno As UserMessage = BuildMessageForCancelation(LoggedUser, ent.User, calEntry, False, altStatus)
                                    SetUserMailMessage(storno)
                                    _lastActionInfo.Add(BuildMailActionMessage(ent.User, True))
                                    gesendet.Add(ent.User.ID)


                                Case "DEPUTYDISAPPROVAL"
                                    Dim deputyAblehnung As UserMessage = BuildMessageForDeputyDisapproval(LoggedUser, ent.User, calEntry, False)
                                    SetUserMailMessage(deputyAblehnung)
                                    _lastActionInfo.Add(BuildMailActionMessage(ent.User, True))
                                    gesendet.Add(ent.User.ID)
                            End Select

                        End If
                    End If

                End If
            End If
        Next

    End Sub


#End Region
    ''' <summary>
    ''' Setzt die Überstunden aus einer Abwesenheit als korrigierte bzw. gutzuschreibende Überstunden und verbucht sie auf deren Regelarbeitszeit
    ''' </summary>
    ''' <returns>ID des Eintrages</returns>
    Public Function SetManualOverTimeEntry(calEntry As CalendarEntry, overTimeMade As Boolean, calEntryChange As String) As ULong
        ' id stays 0 if the stored-procedure call throws. The error is logged with the user's full
        ' name, so a return of 0 means the entry was not set.
        Dim id As ULong

        Try
            id = StoredProceduresManager.SetManualOverTimeEntry(LoggedUser.ID, calEntry, overTimeMade, calEntryChange)
        Catch ex As Exception
            Dim msg As String
            msg = String.Format(My.Resources.Resources.ERR_SettingManualOverTimeEntry, calEntry.User.FirstName & " " & calEntry.User.SurName)
            AppLogManager.Error(ex, msg, LogAppModul.CoreLib)
        End Try

        Return id
    End Function

    ''' <summary>
    ''' Stores whether a single user is allowed an authorisation, sending allowed as 1 or 0. It
    ''' returns False if the command fails or returns any row.
    ''' </summary>
    Public Function SetUserAuthorisation(usrId As ULong, auth As Authorisation, allowed As Boolean) As Boolean
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim flag As Integer = 0

        If allowed Then
            flag = 1
        End If

        ' Only engine 1 has a command. Engine 0 and any other engine throw NotImplementedException
        ' before the Try block, so that exception reaches the caller instead of producing False.
        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                textCommand = String.Format(My.Resources.MSSQL_SetUserAuthorisation, usrId, auth.ID, flag)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            ' The procedure is expected to return no rows. Any row is turned into an exception,
            ' which is caught just below, logged, and reported as False.
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            If dr.Read Then
                Throw New Exception("Stored Procedure unexpectedly returned a result")

            End If
            dr.Close()

        Catch ex As Exception
            ' The reader is closed on both the success path and the failure path.
            If dr IsNot Nothing Then dr.Close()
            Dim msg As String
            msg = String.Format(My.Resources.ERR_SettingAuthorisation)
            AppLogManager.Error(ex, msg, LogAppModul.CoreLib)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Same pattern as SetUserAuthorisation, but for an organisational unit. It also sends a level
    ''' value to the command.
    ''' </summary>
    Public Function SetOrgUnitAuthorisation(org As OrganisationalUnit, auth As Authorisation, level As Integer, allowed As Boolean) As Boolean
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim flag As Integer = 0

        If allowed Then
            flag = 1
        End If

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                textCommand = String.Format(My.Resources.MSSQL_SetOrgUnitAuthorisation, org.ID, auth.ID, level, flag)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            If dr.Read Then
                Throw New Exception("Stored Procedure unexpectedly returned a result")

            End If
            dr.Close()

        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            Dim msg As String
            msg = String.Format(My.Resources.ERR_SettingAuthorisation)
            AppLogManager.Error(ex, msg, LogAppModul.CoreLib)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Marks a message as read and returns the stamp the database reports. The local time taken at
    ''' entry is the default when no row comes back. If several rows arrive, the last one wins.
    ''' </summary>
    Public Function SetUserMailMessageRead(messageID As ULong) As Date
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim stamp As Date = Date.Now

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                textCommand = String.Format(My.Resources.MSSQL_SetUserMessageRead, messageID)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()

            While dr.Read()
                ' A null stamp in a row is replaced by the current time at that moment, not by the
                ' time captured at entry.
                stamp = If(SafeReaders.GetValueAsDateTime(dr, "stamp"), Date.Now)
            End While

            dr.Close()
        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            ' On failure the method still returns a date, the one captured at entry. The failure
            ' shows only in the log.
            Return stamp
        End Try

        Return stamp

    End Function

    ''' <summary>
    ''' Stores a user message through StoredProceduresManager and returns msg.ID as read after that
    ''' call.
    ''' </summary>
    Public Function SetUserMailMessage(msg As UserMessage) As ULong
        Dim textCommand As String = String.Empty

        ' A message whose sender and recipient are the same user is not stored, and 0 is returned.
        If msg.FromUser.ID = msg.ToUser.ID Then
            Return 0
        End If

        StoredProceduresManager.SetUserMailMessage(msg)
        Return msg.ID

    End Function

    ''' <summary>
    ''' Flags a message as sent (1) or not sent (0). It copies the returned stamp and messageID back
    ''' onto msg and returns the ID, or 0 on error.
    ''' </summary>
    Public Function SetUserMailMessageSent(msg As UserMessage, sent As Boolean) As ULong
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim sentval As Integer = 0

        If sent Then sentval = 1

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                textCommand = String.Format(My.Resources.MSSQL_SetUserMailMessageSent, msg.ID, sentval)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()

            While dr.Read()
                ' A null stamp becomes Date.MinValue. If several rows arrive, the last one's
                ' values remain on msg.
                msg.MsgDate = If(SafeReaders.GetValueAsDateTime(dr, "stamp"), Date.MinValue)
                msg.ID = SafeReaders.GetValueAsUlongOrError(dr, "messageID")
            End While

            dr.Close()
        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            ' An exception raised partway through reading can leave msg with fields already
            ' updated, even though 0 is returned.
            Return 0
        End Try

        Return msg.ID

    End Function


    ''' <summary>
    ''' Saves a custom attribute's name, data type and visibility (1 or 0). The third format
    ''' argument is always 0. No result is read, so True only means the command did not throw.
    ''' </summary>
    Public Function SetCustomAttribute(att As UserAttribute) As Boolean
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim flag As Integer = 0

        If att.Visible Then
            flag = 1
        End If

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                ' The name goes through EscapeSingleQuotes before it is placed in the command
                ' text.
                textCommand = String.Format(My.Resources.MSSQL_SetCustomAttribute, EscapeSingleQuotes(att.Name), att.DataType, 0, flag)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            dr.Close()

        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Changes visibility only on rows matching the name that have locked = '1'. If no locked
    ''' attribute has that name, nothing changes and the method still returns True.
    ''' </summary>
    Public Function SetLockedAttribute(att As UserAttribute) As Boolean
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim flag As Integer = 0

        If att.Visible Then
            flag = 1
        End If

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                textCommand = String.Format("UPDATE [UserAttribute] SET [visible] = {0} WHERE userAttribute = '{1}' AND locked = '1'", flag, EscapeSingleQuotes(att.Name))
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            dr.Close()

        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sets a plugin
    ''' </summary>
    ''' <returns>ID of the plugin</returns>
    Public Function SetPlugin(plugin As PluginData) As Integer
        ' Returns the pluginID from the last row the command yields. It returns 0 when no row
        ' comes back or when an error is logged.
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim id As Integer = 0

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                ' Text fields go through EscapeSingleQuotes. The other values are placed into the
                ' command via ToString.
                textCommand = String.Format(My.Resources.MSSQL_SetPlugin, plugin.PluginID.ToString, EscapeSingleQuotes(plugin.PluginGUID), EscapeSingleQuotes(plugin.Name), plugin.Version.ToString, plugin.Type.ToString, plugin.InstallCount.ToString, plugin.AutoInstall.ToString, plugin.AutoUpdate.ToString, EscapeSingleQuotes(plugin.UrlPath), EscapeSingleQuotes(plugin.Description))
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            While dr.Read()
                id = SafeReaders.GetValueAsIntegerOrError(dr, "pluginID")
            End While
            dr.Close()
        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            Return 0
        End Try


        Return id
    End Function


    ''' <summary>
    ''' Sets a plugin user configuration parameters
    ''' </summary>
    ''' <returns>true on success, otherwise false</returns>
    Public Function SetPluginUserConfig(ByVal userID As ULong, pluginGUID As String, parameterNamesValues As Dictionary(Of String, String)) As Boolean

        ' Concatenates one statement per dictionary entry and runs them all in a single call. An
        ' empty dictionary sends nothing and returns True.
        Dim textCommand As String = String.Empty

        Try

            For Each pair As KeyValuePair(Of String, String) In parameterNamesValues
                ' The engine is checked inside the loop and inside the Try. With an unsupported
                ' engine, an empty dictionary still returns True. Any entries cause
                ' NotImplementedException, which is caught here and reported as False.
                Select Case _connection.Engine
                    Case 0
                        Throw New NotImplementedException
                    Case 1
                        ' Entries whose value is Nothing are left out of the batch, so those
                        ' parameters are not written.
                        If Not IsNothing(pair.Value) Then
                            ' The value's single quotes are doubled inline. The key and GUID go
                            ' through EscapeSingleQuotes.
                            textCommand = textCommand & String.Format(My.Resources.MSSQL_SetPluginUserConfig, userID, EscapeSingleQuotes(pluginGUID), EscapeSingleQuotes(pair.Key), pair.Value.Replace("'", "''"))
                        End If
                    Case Else
                        Throw New NotImplementedException
                End Select
            Next

            ' The batch is sent only when at least one statement was built, for example when not
            ' every value was Nothing.
            If Not String.IsNullOrEmpty(textCommand) Then
                _connection.ThreadSafeQueryCommand(textCommand, True)
            End If

        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Writes a user's leave limits for one year. The values are packed into a VacationLimitItem
    ''' and read back from it. manuallySet is stored as a 1/0 flag together with the logged-in
    ''' user's ID, or 0 when manuallySet is False.
    ''' </summary>
    Public Function SetVacationLimit(usr As User, year As Integer, vacationLimitInDays As Decimal, vacationExpiryDate As Date?,
                                     leaveOfPrevYear As Decimal, overTimeLeaveOfPrevYear As Decimal, leavePaid As Decimal, Optional extraLeave As Decimal = 0,
                                     Optional extraLeaveComment As String = "", Optional isImportedYear As Boolean = False, Optional manuallySet As Boolean = False, Optional vacationNote As String = "") As Boolean

        Dim textCommand As String = String.Empty
        Dim isImported As Integer = 0
        Dim isManuallySet As Integer = 0
        Dim manuallySetID As ULong = 0

        Dim limitData As VacationLimitItem = New VacationLimitItem(year, vacationLimitInDays, vacationExpiryDate, leaveOfPrevYear, overTimeLeaveOfPrevYear, leavePaid, extraLeave, extraLeaveComment, isImportedYear, vacationNote, 0)

        Dim vacationExpDateString As String
        If limitData.Imported Then isImported = 1

        If manuallySet = True Then
            isManuallySet = 1
            manuallySetID = Me.LoggedUser.ID
        Else
            manuallySetID = 0 'default setzen
        End If

        ' A missing expiry date and Date.MinValue are treated alike: the command gets no date
        ' text.
        If limitData.VacationExpiryDate IsNot Nothing AndAlso limitData.VacationExpiryDate <> Date.MinValue Then
            ' The "s" format gives the sortable pattern yyyy-MM-ddTHH:mm:ss, which does not depend
            ' on culture.
            vacationExpDateString = limitData.VacationExpiryDate.Value.ToString("s")
        Else
            vacationExpDateString = Nothing

        End If

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                ' Decimals are converted with ToString, then any comma is replaced by a dot, so a
                ' value shown as 12,5 in a comma-decimal culture reaches the command as 12.5.
                textCommand = String.Format(My.Resources.MSSQL_SetVacationLimit, usr.ID, year, vacationExpDateString,
                                            limitData.VacationLimitInDays.ToString.Replace(",", "."), limitData.LeaveOfPrevYear.ToString.Replace(",", "."),
                                            limitData.OverTimeLeaveOfPrevYear.ToString.Replace(",", "."), limitData.LeavePaid.ToString.Replace(",", "."), limitData.ExtraLeave.ToString.Replace(",", "."), isImported.ToString, EscapeSingleQuotes(limitData.ExtraLeaveComment), EscapeSingleQuotes(limitData.VacationNote), isManuallySet.ToString, manuallySetID.ToString)
            Case Else
                Throw New NotImplementedException
        End Select

        ' No result is read back. A thrown error is logged and reported as False.
        Try
            _connection.ThreadSafeQueryCommand(textCommand, True)
        Catch ex As Exception
            Dim msg As String
            msg = String.Format(My.Resources.ERR_SettingVacationLimit)
            AppLogManager.Error(ex, msg, LogAppModul.CoreLib)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Unpacks a VacationLimitItem into the detailed overload. The item's Imported flag becomes
    ''' isImportedYear, and manuallySet is passed through.
    ''' </summary>
    Public Function SetVacationLimit(usr As User, year As Integer, vData As VacationLimitItem, Optional manuallySet As Boolean = False) As Boolean
        Return Me.SetVacationLimit(usr, year,
                                   vData.VacationLimitInDays,
                                   vData.VacationExpiryDate,
                                   vData.LeaveOfPrevYear,
                                   vData.OverTimeLeaveOfPrevYear,
                                   vData.LeavePaid,
                                   vData.ExtraLeave,
                                   vData.ExtraLeaveComment,
                                   vData.Imported, manuallySet, vData.VacationNote)
    End Function
    ''' <summary>
    ''' Sets a skill
    ''' </summary>
    ''' <returns>ID of the skill</returns>
    Public Function SetSkill(sk As Utils.Skill) As Integer
        ' Returns the skillID from the last row the command yields.
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim id As Integer = 0
        ' The Active flag is sent as 1 or 0.
        Dim flag As Integer = 0

        If sk.Active Then
            flag = 1
        End If

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                ' Besides the name, the command uses the skill's ID, Availability and Category.ID,
                ' so sk.Category must be set.
                textCommand = String.Format(My.Resources.MSSQL_SetSkill, sk.ID, EscapeSingleQuotes(sk.Name), flag, sk.Availability, sk.Category.ID)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            While dr.Read
                id = SafeReaders.GetValueAsIntegerOrError(dr, "skillID")
            End While
            dr.Close()
        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            ' On error this returns whatever id already holds: 0, or a value read before the
            ' exception.
            Return id
        End Try


        Return id

    End Function
    ''' <summary>
    ''' Stores the skill's Percent for the given user. It returns False only if the command throws.
    ''' </summary>
    Public Function SetUserSkill(userId As ULong, sk As Utils.Skill) As Boolean
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                textCommand = String.Format(My.Resources.MSSQL_SetUserSkill, userId, sk.ID, sk.Percent)
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            dr.Close()
        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            Return False
        End Try


        Return True

    End Function

    ''' <summary>
    ''' Convenience overload that uses only the user's ID.
    ''' </summary>
    Public Function SetUserSkill(usr As User, sk As Utils.Skill) As Boolean
        Return SetUserSkill(usr.ID, sk)
    End Function

    ''' <summary>
    ''' Sets a skill category
    ''' </summary>
    ''' <returns>ID of the skill category</returns>
    Public Function SetSkillCategory(sk As Utils.SkillCategory) As Integer
        ' Saves a skill category by ID and name, and returns the skillCategoryID from the last row
        ' of the result. On error it returns whatever id already holds.
        Dim textCommand As String = String.Empty
        Dim dr As DataTableReader = Nothing
        Dim id As Integer = 0

        ' An ID of -1 is turned into 0 before the command is built, so the command gets 0 in both
        ' cases.
        If sk.ID = -1 Then
            sk.ID = 0
        End If

        Select Case _connection.Engine
            Case 0
                Throw New NotImplementedException
            Case 1
                textCommand = String.Format(My.Resources.MSSQL_SetSkillCategory, sk.ID, EscapeSingleQuotes(sk.Name))
            Case Else
                Throw New NotImplementedException
        End Select

        Try
            dr = _connection.ThreadSafeQueryCommand(textCommand, True).CreateDataReader()
            While dr.Read
                id = SafeReaders.GetValueAsIntegerOrError(dr, "skillCategoryID")
            End While
            dr.Close()
        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            AppLogManager.Error(ex, LogAppModul.CoreLib)
            Return id
        End Try


        Return id

    End Function

End Class
