' Builds and queues notification mails for absence calendar entries, choosing who is mailed by the
' kind of change being made. SetChangeMail is the entry point: it lets
' SetExtendedNotificationMessages work on a list of user IDs, may confirm to the entry owner, then
' dispatches on the operation to mail approvers, the owner or the deputies. SetDeputyInfoMail and
' SetDeputyCanceledMail walk the five deputy slots of an entry. Every mail passes through
' SetUserMailMessage and is paired with an entry appended to the shared _lastActionInfo list,
' which also receives the no-approver error from AddNoApproverPresentMessage. LoggedUser is read
' throughout so the acting user is not mailed about their own action.
Imports EvroLor.Utils
Imports EvroLor.UserManagement

Partial Public Class AbsenceManager

#Region "Properties"

    ''' <summary>
    ''' Sends a cancellation mail to each eligible deputy of the entry. The slots are nested, so
    ''' Deputy2 is only looked at when Deputy is set with an ID above zero, Deputy3 only when
    ''' Deputy2 is, and so on. An empty slot therefore ends the walk even if later slots are filled.
    ''' Example: Deputy has ID 7 and is active, Deputy2 is Nothing, Deputy3 has ID 9; only user 7 is
    ''' mailed.
    ''' </summary>
    Sub SetDeputyCanceledMail(calEntry As CalendarEntry)


        ' A deputy counts as set only when the object exists and its ID is above zero, so a user
        ' object with ID 0 is treated like an empty slot.
        If calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID > 0 Then
            ' The deputy must be active and must not be the logged user, and a deputy whose
            ' deputyStatus1 is DeputyStatus.abgelehnt gets no cancellation mail. Each slot checks
            ' its own deputyStatusN field with the same rule.
            If calEntry.Deputy.IsActive AndAlso calEntry.Deputy.ID <> LoggedUser.ID AndAlso calEntry.deputyStatus1 <> DeputyStatus.abgelehnt Then
                Dim deputyMessage As UserMessage = BuildMessageForDeputyCanceled(LoggedUser, calEntry.Deputy, calEntry)
                SetUserMailMessage(deputyMessage)
                ' Each mail sent is matched by an action entry for that recipient in
                ' _lastActionInfo.
                _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy, False))
            End If
            If calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID > 0 Then
                If calEntry.Deputy2.IsActive AndAlso calEntry.Deputy2.ID <> LoggedUser.ID AndAlso calEntry.deputyStatus2 <> DeputyStatus.abgelehnt Then
                    Dim deputyMessage As UserMessage = BuildMessageForDeputyCanceled(LoggedUser, calEntry.Deputy2, calEntry)
                    SetUserMailMessage(deputyMessage)
                    _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy2, False))
                End If
                If calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID > 0 Then
                    If calEntry.Deputy3.IsActive AndAlso calEntry.Deputy3.ID <> LoggedUser.ID AndAlso calEntry.deputyStatus3 <> DeputyStatus.abgelehnt Then
                        Dim deputyMessage As UserMessage = BuildMessageForDeputyCanceled(LoggedUser, calEntry.Deputy3, calEntry)
                        SetUserMailMessage(deputyMessage)
                        _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy3, False))
                    End If
                    If calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID > 0 Then
                        If calEntry.Deputy4.IsActive AndAlso calEntry.Deputy4.ID <> LoggedUser.ID AndAlso calEntry.deputyStatus4 <> DeputyStatus.abgelehnt Then
                            Dim deputyMessage As UserMessage = BuildMessageForDeputyCanceled(LoggedUser, calEntry.Deputy4, calEntry)
                            SetUserMailMessage(deputyMessage)
                            _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy4, False))
                        End If
                        ' Deputy5 is the last slot, so the presence test and the eligibility test
                        ' are merged into one condition with nothing nested below it.
                        If calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID > 0 AndAlso calEntry.Deputy5.IsActive AndAlso calEntry.Deputy5.ID <> LoggedUser.ID AndAlso calEntry.deputyStatus5 <> DeputyStatus.abgelehnt Then
                            Dim deputyMessage As UserMessage = BuildMessageForDeputyCanceled(LoggedUser, calEntry.Deputy5, calEntry)
                            SetUserMailMessage(deputyMessage)
                            _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy5, False))
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends an info mail to each eligible deputy, walking the same nested five slots as
    ''' SetDeputyCanceledMail, so an empty slot stops the walk. With isApproval False every active
    ''' deputy other than the logged user is mailed. With isApproval True the global parameter
    ''' SEND_DEPUTY_MESSAGE_AFTER_APPROVAL decides. When it is "0", deputies whose status is
    ''' DeputyStatus.genehmigt are skipped. Example: isApproval True, parameter "0", deputyStatus1
    ''' genehmigt, deputyStatus2 different; only Deputy2 is mailed.
    ''' </summary>
    Sub SetDeputyInfoMail(calEntry As CalendarEntry, Optional isApproval As Boolean = False)

        ' Defaults to True so that calls with isApproval False never read the global parameter.
        Dim sendAfterApproval = True
        ' Any value other than the string "0" keeps sending to every eligible deputy.
        If isApproval Then sendAfterApproval = GetGlobalParameter("SEND_DEPUTY_MESSAGE_AFTER_APPROVAL", True) <> "0"
        'send message to deputy
        If calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID > 0 Then
            If calEntry.Deputy.IsActive AndAlso calEntry.Deputy.ID <> LoggedUser.ID Then
                ' Reads as: send unless this is an approval, the parameter is "0" and this
                ' deputy's status is already DeputyStatus.genehmigt.
                If Not isApproval OrElse sendAfterApproval OrElse calEntry.deputyStatus1 <> DeputyStatus.genehmigt Then

                    Dim deputyMessage As UserMessage = BuildMessageForDeputyInfo(LoggedUser, calEntry.Deputy, calEntry)
                    SetUserMailMessage(deputyMessage)
                    _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy, False))

                End If
            End If
            If calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID > 0 Then
                If calEntry.Deputy2.IsActive AndAlso calEntry.Deputy2.ID <> LoggedUser.ID Then
                    If Not isApproval OrElse sendAfterApproval OrElse calEntry.deputyStatus2 <> DeputyStatus.genehmigt Then
                        Dim deputyMessage As UserMessage = BuildMessageForDeputyInfo(LoggedUser, calEntry.Deputy2, calEntry)
                        SetUserMailMessage(deputyMessage)
                        _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy2, False))
                    End If
                End If

                If calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID > 0 Then
                    If calEntry.Deputy3.IsActive AndAlso calEntry.Deputy3.ID <> LoggedUser.ID Then
                        If Not isApproval OrElse sendAfterApproval OrElse calEntry.deputyStatus3 <> DeputyStatus.genehmigt Then
                            Dim deputyMessage As UserMessage = BuildMessageForDeputyInfo(LoggedUser, calEntry.Deputy3, calEntry)
                            SetUserMailMessage(deputyMessage)
                            _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy3, False))
                        End If
                    End If
                    If calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID > 0 Then
                        If calEntry.Deputy4.IsActive AndAlso calEntry.Deputy4.ID <> LoggedUser.ID Then
                            If Not isApproval OrElse sendAfterApproval OrElse calEntry.deputyStatus4 <> DeputyStatus.genehmigt Then
                                Dim deputyMessage As UserMessage = BuildMessageForDeputyInfo(LoggedUser, calEntry.Deputy4, calEntry)
                                SetUserMailMessage(deputyMessage)
                                _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy4, False))
                            End If
                        End If
                        ' The last slot merges the presence and eligibility tests, as in
                        ' SetDeputyCanceledMail.
                        If calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID > 0 AndAlso calEntry.Deputy5.IsActive AndAlso calEntry.Deputy5.ID <> LoggedUser.ID Then
                            If Not isApproval OrElse sendAfterApproval OrElse calEntry.deputyStatus5 <> DeputyStatus.genehmigt Then
                                Dim deputyMessage As UserMessage = BuildMessageForDeputyInfo(LoggedUser, calEntry.Deputy5, calEntry)
                                SetUserMailMessage(deputyMessage)
                                _lastActionInfo.Add(BuildMailActionMessage(calEntry.Deputy5, False))
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends every mail that follows a change to an entry. change names the operation, and "CHANGE"
    ''' is resolved to the entry's ActualStatus before dispatch. exceeds is handed to the message
    ''' builders. altStatus equal to "CANCELAPPLICATION" suppresses the approval, deputy approval
    ''' and partial approval mails and the deputy cancellation mails. altStatus "DEPUTYAPPROVAL"
    ''' selects the deputy wording when an application is cancelled. When firstEntry is given,
    ''' approver mails for an application use the combined application and cancelation message.
    ''' </summary>
    Sub SetChangeMail(calEntry As CalendarEntry,
                      change As String,
                      Optional exceeds As Boolean = False,
                      Optional altStatus As String = "",
                      Optional firstEntry As CalendarEntry = Nothing)

        ' A logged user with ID 0 skips the authorisation check and keeps the entry type as passed
        ' in.
        If LoggedUser.ID <> 0 Then
            ' The type is swapped before any message is built, so every builder below and the
            ' SendEmail test further down see the type returned by GetCalendarEntryTypeByID.
            If LoggedUser.HasAuthorisation("UM_EMPLOYEE_SHOW_ABSENCE_PRESSENCE_ONLY") OrElse (calEntry.Type.IsSickness AndAlso LoggedUser.HasAuthorisation("UM_ENTRY_USR_CAN_VIEW_SICKNESS")) Then
                calEntry.Type = GetCalendarEntryTypeByID(calEntry.Type.ID)   ' if there is no authorization, use the generic entry type with absence type = ABWESEND
            End If
        End If
        ' Handed to SetExtendedNotificationMessages, then read by the branches below to skip
        ' recipients whose ID it holds, so a user it lists is not mailed a second time. The deputy
        ' approval, partial approval and deputy disapproval branches do not consult it.
        Dim notifUsers As New List(Of ULong)

        SetExtendedNotificationMessages(calEntry,
                                        change,
                                        exceeds,
                                        altStatus,
                                        notifUsers)

        ' The owner gets a confirmation only when someone else acts on the entry and
        ' SEND_ENTRY_CONFIRMATION is not "0". The test uses change, not the resolved operation, so
        ' a "CHANGE" whose ActualStatus is "APPLICATION" sends no confirmation.
        If LoggedUser.ID <> calEntry.User.ID AndAlso
           GetGlobalParameter("SEND_ENTRY_CONFIRMATION", True) <> "0" Then
            If change = "APPLICATION" AndAlso
                   Not notifUsers.Any(Function(id) (id = calEntry.User.ID)) Then
                Dim userMsg As UserMessage = BuildMessageForApplication(LoggedUser, calEntry.User, calEntry, False, False)
                SetUserMailMessage(userMsg)

                Dim uAM As ActionMessageEX = BuildMailActionMessage(calEntry.User, False)
                ' Copying MsgContext links the action entry to the mail it reports.
                uAM.MsgContext = userMsg.MsgContext
                _lastActionInfo.Add(uAM)
            End If
        End If

        ' When SendEmail is off, nothing below runs. The extended notifications and the owner
        ' confirmation above have already run by then.
        If calEntry.Type.SendEmail Then 'if not an active absence type don't send message
            Dim operation As String = change
            ' Example: change "CHANGE" with ActualStatus "APPROVAL" runs the "APPROVAL" case. An
            ' ActualStatus that matches no case sends nothing.
            If change = "CHANGE" Then
                operation = calEntry.ActualStatus
            End If
            Select Case operation
                Case "APPLICATION"
                    ' When isStellvetreterMussGenehmigt returns True under the DEPUTY_MUST_APPROVE
                    ' setting, only SetDeputyRequestMail runs and no approver is mailed here.
                    ' Approvers are mailed in the "DEPUTYAPPROVAL" case instead.
                    If calEntry.isStellvetreterMussGenehmigt((GetGlobalParameter("DEPUTY_MUST_APPROVE", True) = "1"), Nothing) Then
                        SetDeputyRequestMail(calEntry)
                    Else
                        ' Both branches of this test run the same steps, so ApproveCount does not
                        ' change which mails are sent here.
                        If calEntry.ApproveCount > 1 Then
                            Dim userList As List(Of AbsenceUser) = GetRecipientsForEntryMessage(calEntry, True)
                            If userList.Any Then
                                For Each recipient As AbsenceUser In userList
                                    ' Recipients are skipped when they are the logged user or
                                    ' already in notifUsers.
                                    If recipient.ID <> LoggedUser.ID AndAlso Not notifUsers.Any(Function(id) (id = recipient.ID)) Then
                                        Dim deputyMessage As UserMessage
                                        If firstEntry IsNot Nothing Then
                                            deputyMessage = BuildMessageForApplicationAndCacelation(LoggedUser, recipient, calEntry, firstEntry, exceeds, True)
                                        Else

                                            deputyMessage = BuildMessageForApplication(LoggedUser, recipient, calEntry, exceeds, True)
                                        End If
                                        SetUserMailMessage(deputyMessage)
                                        Dim dAM As ActionMessageEX = BuildMailActionMessage(recipient, False)
                                        dAM.MsgContext = deputyMessage.MsgContext
                                        _lastActionInfo.Add(dAM)
                                    End If
                                Next
                            Else
                                ' With no recipients, and unless WENN_KEIN_GENEHMIGER_ANWESEND is
                                ' the literal string "null", the mail goes to a new AbsenceUser
                                ' that has only FirstName set to "Administrator", and the
                                ' no-approver error is logged for the entry owner. With the
                                ' setting "null", nobody is mailed and no error is logged.
                                If GetGlobalParameter("WENN_KEIN_GENEHMIGER_ANWESEND", True) <> "null" Then
                                    Dim adminUser As New AbsenceUser
                                    adminUser.FirstName = "Administrator"

                                    Dim origMessage As UserMessage = BuildMessageForApplication(LoggedUser, adminUser, calEntry, exceeds, True)
                                    SetUserMailMessage(origMessage)

                                    Dim oAM As ActionMessageEX = BuildMailActionMessage(adminUser, False)
                                    oAM.MsgContext = origMessage.MsgContext
                                    _lastActionInfo.Add(oAM)
                                    AddNoApproverPresentMessage(calEntry.User)
                                End If
                            End If
                            ' SetDeputyInfoMail is called with isApproval False, so every eligible
                            ' deputy is informed whatever their status.
                            If calEntry.isInfoNachtichtSoll((GetGlobalParameter("DEPUTY_MUST_APPROVE", True) = "1")) Then
                                SetDeputyInfoMail(calEntry, False)
                            End If
                        Else
                            Dim userList As List(Of AbsenceUser) = GetRecipientsForEntryMessage(calEntry, True)
                            If userList.Any Then
                                For Each recipient As AbsenceUser In userList
                                    If recipient.ID <> LoggedUser.ID AndAlso Not notifUsers.Any(Function(id) (id = recipient.ID)) Then
                                        Dim deputyMessage As UserMessage
                                        If firstEntry IsNot Nothing Then
                                            deputyMessage = BuildMessageForApplicationAndCacelation(LoggedUser, recipient, calEntry, firstEntry, exceeds, True)
                                        Else
                                            deputyMessage = BuildMessageForApplication(LoggedUser, recipient, calEntry, exceeds, True)
                                        End If
                                        SetUserMailMessage(deputyMessage)
                                        Dim dAM As ActionMessageEX = BuildMailActionMessage(recipient, False)
                                        dAM.MsgContext = deputyMessage.MsgContext
                                        _lastActionInfo.Add(dAM)
                                    End If
                                Next
                            Else
                                If GetGlobalParameter("WENN_KEIN_GENEHMIGER_ANWESEND", True) <> "null" Then
                                    Dim adminUser As New AbsenceUser
                                    adminUser.FirstName = "Administrator"

                                    Dim origMessage As UserMessage = BuildMessageForApplication(LoggedUser, adminUser, calEntry, exceeds, True)
                                    SetUserMailMessage(origMessage)

                                    Dim oAM As ActionMessageEX = BuildMailActionMessage(adminUser, False)
                                    oAM.MsgContext = origMessage.MsgContext
                                    _lastActionInfo.Add(oAM)
                                    AddNoApproverPresentMessage(calEntry.User)
                                End If
                            End If
                            If calEntry.isInfoNachtichtSoll((GetGlobalParameter("DEPUTY_MUST_APPROVE", True) = "1")) Then
                                SetDeputyInfoMail(calEntry, False)
                            End If

                        End If
                    End If

                Case "APPROVAL"
                    ' Nothing is sent for an approval whose altStatus is "CANCELAPPLICATION".
                    If altStatus <> "CANCELAPPLICATION" Then
                        ' The owner is mailed unless the owner is the one approving or the owner's
                        ' ID is already in notifUsers.
                        If calEntry.User.ID <> LoggedUser.ID AndAlso Not notifUsers.Any(Function(id) (id = calEntry.userID)) Then
                            Dim userMsg As UserMessage = BuildMessageForApproval(LoggedUser, calEntry.User, calEntry, exceeds, False, altStatus)
                            SetUserMailMessage(userMsg)
                            _lastActionInfo.Add(BuildMailActionMessage(calEntry.User, False))
                        End If
                        If altStatus <> "CANCELAPPLICATION" Then
                            ' isApproval True makes SEND_DEPUTY_MESSAGE_AFTER_APPROVAL decide
                            ' whether deputies already at DeputyStatus.genehmigt are informed.
                            SetDeputyInfoMail(calEntry, True)
                        End If
                    End If
                ' The owner gets the disapproval under the same rule as for an approval. Deputies
                ' get cancellation mails unless altStatus is "CANCELAPPLICATION".
                Case "DISAPPROVAL"
                    If calEntry.User.ID <> LoggedUser.ID AndAlso Not notifUsers.Any(Function(id) (id = calEntry.userID)) Then
                        Dim userMsg As UserMessage = BuildMessageForDisapproval(LoggedUser, calEntry.User, calEntry, True)
                        SetUserMailMessage(userMsg)
                        _lastActionInfo.Add(BuildMailActionMessage(calEntry.User, False))
                    End If
                    If altStatus <> "CANCELAPPLICATION" Then
                        SetDeputyCanceledMail(calEntry)
                    End If
                ' altStatus is passed into the cancelation message. Deputies are told of the
                ' cancellation unless altStatus is "CANCELAPPLICATION".
                Case "CANCELATION"
                    If calEntry.User.ID <> LoggedUser.ID AndAlso Not notifUsers.Any(Function(id) (id = calEntry.userID)) Then
                        Dim userMsg As UserMessage = BuildMessageForCancelation(LoggedUser, calEntry.User, calEntry, True, altStatus)
                        SetUserMailMessage(userMsg)
                        _lastActionInfo.Add(BuildMailActionMessage(calEntry.User, False))
                    End If
                    If altStatus <> "CANCELAPPLICATION" Then
                        SetDeputyCanceledMail(calEntry)
                    End If
                ' Mails approvers that an application is to be cancelled. The recipients are read
                ' with sysSetting False, unlike the True used in the other cases.
                Case "CANCELAPPLICATION"
                    Dim mailPresentApprover As New List(Of AbsenceUser)
                    Dim sysSetting As Boolean = False
                    Dim userList As List(Of AbsenceUser) = GetRecipientsForEntryMessage(calEntry, sysSetting)
                    Dim isPresentApprover As Boolean = False

                    ' altStatus "DEPUTYAPPROVAL" selects BuildMessageForDeputyCancelApplication.
                    ' The Else branch runs the same steps with BuildMessageForCancelApplication.
                    If altStatus = "DEPUTYAPPROVAL" Then
                        For Each recipient As AbsenceUser In userList
                            If recipient.ID <> LoggedUser.ID Then
                                If Not notifUsers.Any(Function(id) (id = recipient.ID)) Then
                                    Dim deputyMessage As UserMessage = BuildMessageForDeputyCancelApplication(LoggedUser, recipient, calEntry, True)
                                    SetUserMailMessage(deputyMessage)
                                    _lastActionInfo.Add(BuildMailActionMessage(recipient, False))
                                End If
                                ' A recipient is counted as present even when notifUsers already
                                ' covered it, so an already-notified approver still prevents the
                                ' fallback below.
                                mailPresentApprover.Add(recipient)
                                isPresentApprover = True
                            End If
                        Next
                        If isPresentApprover Then
                            ' Any recipient other than the logged user ends the case here,
                            ' skipping the fallback mail and the no-approver error.
                            Exit Select
                        End If

                        ' The new User is only a placeholder and is replaced on both paths below.
                        Dim cutUser As User = New User
                        If userList.Any = False Then
                            Dim adminUser As New AbsenceUser
                            adminUser.FirstName = "Administrator"
                            cutUser = adminUser
                        Else
                            ' This is reached only when every recipient is the logged user.
                            ' Example: userList holds just the logged user, so that user becomes
                            ' cutUser and is mailed, and the error is logged.
                            cutUser = userList(userList.Count - 1)
                        End If
                        ' mailPresentApprover holds no entries at this point, because any addition
                        ' above leads to Exit Select.
                        If Not mailPresentApprover.Exists(Function(ua) (ua.ID = cutUser.ID)) Then
                            Dim deputyMessage As UserMessage = BuildMessageForDeputyCancelApplication(LoggedUser, cutUser, calEntry, True)
                            SetUserMailMessage(deputyMessage)
                            _lastActionInfo.Add(BuildMailActionMessage(cutUser, False))
                        End If
                        ' The error is logged for the entry owner every time the fallback is
                        ' reached.
                        AddNoApproverPresentMessage(calEntry.User)
                    Else
                        ' Same steps as the deputy branch above, using
                        ' BuildMessageForCancelApplication.
                        For Each recipient As AbsenceUser In userList
                            If recipient.ID <> LoggedUser.ID Then
                                If Not notifUsers.Any(Function(id) (id = recipient.ID)) Then
                                    Dim deputyMessage As UserMessage = BuildMessageForCancelApplication(LoggedUser, recipient, calEntry, True)
                                    SetUserMailMessage(deputyMessage)
                                    _lastActionInfo.Add(BuildMailActionMessage(recipient, False))
                                End If
                                mailPresentApprover.Add(recipient)
                                isPresentApprover = True
                            End If
                        Next
                        If isPresentApprover Then
                            Exit Select
                        End If

                        Dim cutUser As User = New User
                        If userList.Any = False Then
                            Dim adminUser As New AbsenceUser
                            adminUser.FirstName = "Administrator"
                            cutUser = adminUser
                        Else
                            cutUser = userList(userList.Count - 1)
                        End If
                        If Not mailPresentApprover.Exists(Function(ua) (ua.ID = cutUser.ID)) Then
                            Dim deputyMessage As UserMessage = BuildMessageForCancelApplication(LoggedUser, cutUser, calEntry, True)
                            SetUserMailMessage(deputyMessage)
                            _lastActionInfo.Add(BuildMailActionMessage(cutUser, False))
                        End If
                        AddNoApproverPresentMessage(calEntry.User)
                    End If

                ' The owner is mailed without checking whether the owner is the logged user or is
                ' listed in notifUsers.
                Case "DEPUTYDISAPPROVAL"
                    Dim deputyMessage As UserMessage = BuildMessageForDeputyDisapproval(LoggedUser, calEntry.User, calEntry, True)
                    SetUserMailMessage(deputyMessage)
                    _lastActionInfo.Add(BuildMailActionMessage(calEntry.User, False))
                ' After the owner is told of the deputy approval, the approvers receive the
                ' application mail. This loop skips only the logged user, not IDs in notifUsers.
                ' Both ApproveCount branches run the same steps, with the same "Administrator"
                ' fallback and no-approver error when the list is empty.
                Case "DEPUTYAPPROVAL"
                    If altStatus <> "CANCELAPPLICATION" Then
                        Dim deputyMessage As UserMessage = BuildMessageForDeputyApproval(LoggedUser, calEntry.User, calEntry, True)
                        SetUserMailMessage(deputyMessage)
                        _lastActionInfo.Add(BuildMailActionMessage(calEntry.User, False))
                        If calEntry.ApproveCount > 1 Then
                            Dim userList As List(Of AbsenceUser) = GetRecipientsForEntryMessage(calEntry, True)
                            If userList.Any Then
                                ' The loop variable is typed as User, so each AbsenceUser from the
                                ' list is used through that type.
                                For Each recipient As User In userList
                                    If recipient.ID <> LoggedUser.ID Then
                                        Dim userMsg As UserMessage = BuildMessageForApplication(LoggedUser, recipient, calEntry, exceeds, True)
                                        SetUserMailMessage(userMsg)
                                        Dim uAM As ActionMessageEX = BuildMailActionMessage(recipient, False)
                                        uAM.MsgContext = userMsg.MsgContext
                                        _lastActionInfo.Add(uAM)
                                    End If
                                Next
                            Else
                                If GetGlobalParameter("WENN_KEIN_GENEHMIGER_ANWESEND", True) <> "null" Then
                                    Dim adminUser As New AbsenceUser
                                    adminUser.FirstName = "Administrator"

                                    Dim origMessage As UserMessage = BuildMessageForApplication(LoggedUser, adminUser, calEntry, exceeds, True)
                                    SetUserMailMessage(origMessage)

                                    Dim oAM As ActionMessageEX = BuildMailActionMessage(adminUser, False)
                                    oAM.MsgContext = origMessage.MsgContext
                                    _lastActionInfo.Add(oAM)
                                    AddNoApproverPresentMessage(calEntry.User)
                                End If
                            End If
                        Else
                            Dim userList As List(Of AbsenceUser) = GetRecipientsForEntryMessage(calEntry, True)
                            If userList.Any Then
                                For Each recipient As User In userList
                                    If recipient.ID <> LoggedUser.ID Then
                                        Dim userMsg As UserMessage = BuildMessageForApplication(LoggedUser, recipient, calEntry, exceeds, True)
                                        SetUserMailMessage(userMsg)
                                        Dim uAM As ActionMessageEX = BuildMailActionMessage(recipient, False)
                                        uAM.MsgContext = userMsg.MsgContext
                                        _lastActionInfo.Add(uAM)
                                    End If
                                Next
                            Else
                                If GetGlobalParameter("WENN_KEIN_GENEHMIGER_ANWESEND", True) <> "null" Then
                                    Dim adminUser As New AbsenceUser
                                    adminUser.FirstName = "Administrator"

                                    Dim origMessage As UserMessage = BuildMessageForApplication(LoggedUser, adminUser, calEntry, exceeds, True)
                                    SetUserMailMessage(origMessage)

                                    Dim oAM As ActionMessageEX = BuildMailActionMessage(adminUser, False)
                                    oAM.MsgContext = origMessage.MsgContext
                                    _lastActionInfo.Add(oAM)
                                    AddNoApproverPresentMessage(calEntry.User)
                                End If
                            End If
                        End If
                    End If
                ' Passes the application on to the remaining approvers after a partial approval.
                ' An empty recipient list sends nothing and logs no error, unlike the other
                ' approver branches.
                Case "PARTIALAPPROVAL"
                    If altStatus <> "CANCELAPPLICATION" Then
                        Dim userList As List(Of AbsenceUser) = GetRecipientsForEntryMessage(calEntry, True)
                        If userList.Any Then
                            For Each recipient As User In userList
                                If recipient.ID <> LoggedUser.ID Then
                                    Dim userMsg As UserMessage = BuildMessageForApplication(LoggedUser, recipient, calEntry, exceeds, True)
                                    SetUserMailMessage(userMsg)
                                    Dim uAM As ActionMessageEX = BuildMailActionMessage(recipient, False)
                                    uAM.MsgContext = userMsg.MsgContext
                                    _lastActionInfo.Add(uAM)
                                End If
                            Next
                        End If
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Adds an error entry tied to the entry owner to _lastActionInfo, using the same resource text
    ''' for the short and the long text. No mail is built here.
    ''' </summary>
    Private Sub AddNoApproverPresentMessage(entryUser As User)
        Dim actMsg As New ActionMessageEX
        actMsg.AssociatedUser = entryUser
        actMsg.ShortText = My.Resources.MSG_NoApproverPresentToday
        actMsg.LongText = My.Resources.MSG_NoApproverPresentToday
        actMsg.ActionType = AType.ERROR
        _lastActionInfo.Add(actMsg)
    End Sub

#End Region

End Class
