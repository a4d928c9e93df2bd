' Decides whether the logged-in user may apply a requested status change to a calendar entry,
' returning True on the first rule that grants it. CheckCalendarEntryAction runs its checks in a
' fixed order: year lock, recalculation bypass, status-transition check, global rights, own-entry
' and leader rules, approval settings, same-unit edit rights, deputy rules, and finally the
' organisational-unit trees of the logged-in and represented user. For the logged user's tree it
' hands the found unit to CheckCalendarEntryActionRescursion, which checks leader and assistant
' rights for that unit and, when permission inheritance is switched on, repeats the check for each
' ancestor unit. Both methods share instance state: LoggedUser, _representedUser, _authOrgUnits,
' _representedOrgUnits and the lazily cached meinOrgUnit. A refusal sets the ByRef message and, if
' withMsg is True, shows a message box.
Imports System.Security.Cryptography
Imports EvroLor.AbsenceManagement.Data
Imports EvroLor.UserManagement.Data
Imports EvroLor.Utils
Imports EvroLor.Utils.Data
Imports EvroLor.Utils.Data.BL
Imports EvroLor.UserManagement
Imports EvroLor.Utils.Resources.ResourcesForCSharp
Imports ICSharpCode.SharpZipLib.Zip
Imports EvroLor.UserManagement.Data.BL

Partial Public Class AbsenceManager

#Region "Calendar entry change privileges"

    ''' <summary>
    ''' Gibt den Kalendereintrag mit aktuellem Status frei. Dafür müssen die Rechte des angemeldeten Users geprüft werden: Anträge dürfen nur durch ihn (Berechtiger eigener Ordnungseinheit) genehmigt werden.
    ''' User kann sich selbst Einträge erzeugen und Arztbesuche eintragen.
    ''' Abwesenheiten dürfen nur durch genehmigte Stellvertreter beantragt werden.
    ''' </summary>
    ''' <param name="calEntry">Kalendereintrag</param>
    ''' <returns>true wenn Kalendereintrag den gewünschten neuen Status ändern darf</returns>
    Public Function CheckCalendarEntryAction(ByVal calEntry As Utils.CalendarEntry,
                                             ByVal calEntryChange As String,
                                             Optional ByVal withMsg As Boolean = True,
                                             Optional ByRef message As String = "",
                                             Optional ByVal isFromSuite As Boolean = False,
                                             Optional ByVal isAlwaysAllowed As Boolean = False) As Boolean

        '2015-08-18: Wenn das Jahr gesperrt ist, dann darf dieser Eintrag nicht mehr geändert werden
        '2015-11-18: isFromSuite dazu aufgenommen, weil wir die Lesbarkeit im Suite in diesem Fall trotzdem haben wollen
        If IsLockedYear(calEntry.EntryStart.Year) OrElse IsLockedYear(calEntry.EntryEnd.Year) Then
            ' Suite callers get a fixed error key instead of the localized resource text, and the
            ' text reaches them through the ByRef message.
            If isFromSuite Then
                message = "LockedYearErr"
            Else
                message = My.Resources.MSG_Year_Locked
            End If
            ' The lock check comes before every other rule, so not even RECALCULATION or
            ' isAlwaysAllowed can change an entry in a locked year. An entry that spans a year
            ' change is refused if either of its two years is locked.
            Return False
        End If

        'Für Rechenfunktionen immer freigeben, ansonsten wird beim erneuten Rechnen Beleg viel zu oft gecancelt, weil CancelTreeRecursive auch canceld
        If calEntryChange = "RECALCULATION" Then
            ' RECALCULATION skips the status-transition and rights checks, but not the year lock
            ' above it.
            Return True
        End If

        'Für die Entscheidung auch den Status berücksichtigen! D.H. prüfen, ob Eintrag in den Status überhaupt überführt werden kann
        If Not CalEntryStatusMayBeChangedTo(calEntry, calEntryChange, isAlwaysAllowed) Then
            ' The default message is "", so it is overwritten unless the caller passes Nothing.
            ' Suite callers keep their message unchanged here.
            If message IsNot Nothing AndAlso Not isFromSuite Then
                message = "-8:Insufficient rights."
            End If
            ' withMsg defaults to True, so callers that need no user interface must pass False to
            ' suppress the box.
            If withMsg Then MsgBox(My.Resources.MSG_NoRightsForThisAction, MsgBoxStyle.Exclamation)
            Return False
        End If

        'Set sollte sein: _loggedUser
        'Represents sollte sein: _representedUser

        'Logik folgender Berechtigungsprüfung:
        '  Vereinfachung:
        '-	wenn Eintrag einem vom Set oder Represents gehört, der auch genau der angemeldete User ist 
        '(es darf nicht Represents sein, der ist ein Genehmiger, und nicht Set), Set-Check anwenden
        '-	alle anderen Fälle bedienen sich aus den Berechtigungen, und wenn meine eigenen nicht greifen,
        ' dasselbe für Represents

        If Decimal.Compare(LoggedUser.ID, 0) = 0 OrElse isAlwaysAllowed Then
            ' A logged-user ID equal to zero, or isAlwaysAllowed, grants every change that passed
            ' the status-transition check. isAlwaysAllowed was also handed to that check.
            Return True
        End If

        ' representsIsSet guards every later use of _representedUser. Without it, those uses would
        ' dereference Nothing.
        Dim representsIsSet As Boolean = Not (_representedUser Is Nothing)
        ' Despite its name, representsIsLoggedUser is True when the entry belongs to the logged-in
        ' user.
        Dim representsIsLoggedUser As Boolean = calEntry.User.ID = LoggedUser.ID
        ' True when the entry belongs to the represented user. It is only evaluated when a
        ' represented user exists.
        Dim representsIsRepresents As Boolean = representsIsSet AndAlso calEntry.User.ID = _representedUser.ID


        'Jeder darf alles, wenn er die Alles Berechtigung hat
        If LoggedUser.HasAuthorisation(Authorisation.UM_ENTRY_CHANGE_ALL) Then
            ' The change-all right of the logged user grants any change on any entry.
            Return True
        ElseIf (LoggedUser.HasAuthorisation("USER_MAY_APPROVE_OWN_ENTRIES")) AndAlso representsIsLoggedUser AndAlso (calEntryChange = "APPROVAL" OrElse calEntryChange = "DISAPPROVAL" OrElse calEntryChange = "PARTIALAPPROVAL") Then
            ' The own-approve right covers only approval decisions (APPROVAL, DISAPPROVAL,
            ' PARTIALAPPROVAL), and only on the logged user's own entries.
            Return True
        ElseIf _representedUser IsNot Nothing AndAlso _representedUser.HasAuthorisation(Authorisation.UM_ENTRY_CHANGE_ALL) Then
            ' The represented user's change-all right is honoured just like the logged user's.
            Return True
        End If



        'Eigene Erstellen, Request, Eigene Genehmigung zurücknehmen
        If (representsIsLoggedUser OrElse representsIsSet AndAlso representsIsRepresents) AndAlso (calEntryChange = "CHANGE" AndAlso (calEntry.ActualStatus = "CREATE" OrElse calEntry.ActualStatus = "PLAN" OrElse calEntry.ActualStatus = "APPLICATION")) Then
            ' CHANGE is allowed on one's own or the represented user's entries only while the
            ' current status is CREATE, PLAN or APPLICATION.
            Return True

            'Erstellen, Request, Approval, Own
        ElseIf (representsIsLoggedUser OrElse representsIsSet AndAlso representsIsRepresents) AndAlso (calEntryChange = "CREATE" OrElse calEntryChange = "PLAN" OrElse calEntryChange = "DEPUTYAPPROVAL" OrElse calEntryChange = "DEPUTYDISAPPROVAL" OrElse calEntryChange = "APPLICATION" OrElse calEntryChange = "CANCELAPPLICATION" OrElse calEntryChange = "CANCELATION" AndAlso (calEntry.ActualStatus = "PLAN" OrElse calEntry.ActualStatus = "APPLICATION")) Then
            ' AndAlso binds tighter than OrElse here, so the PLAN/APPLICATION status restriction
            ' applies to CANCELATION alone. The other listed changes are granted on own or
            ' represented entries whatever the current status.
            Return True

            'Leader, Own
        ElseIf calEntry.User.OrgUnit.ID = LoggedUser.OrgUnit.ID AndAlso LoggedUser.OrgUnitLevel = User.LVL_LEADER AndAlso LoggedUser.ID = calEntry.User.ID AndAlso GetGlobalParameter(ParameterNameDef.LEADER_MAY_APPROVE_OWN_ENTRIES, True) = "1" Then
            ' A leader may decide on his own entry only when the global parameter is "1". If the
            ' change is not one of these four, control leaves the whole ElseIf chain and the later
            ' rules still apply.
            If calEntryChange = "APPROVAL" OrElse calEntryChange = "DISAPPROVAL" OrElse calEntryChange = "CANCELATION" OrElse calEntryChange = "PARTIALAPPROVAL" Then
                Return True
            End If

            'Leader, Own, Represents
        ElseIf _representedUser IsNot Nothing AndAlso calEntry.User.OrgUnit.ID = _representedUser.OrgUnit.ID AndAlso _representedUser.OrgUnitLevel = User.LVL_LEADER AndAlso _representedUser.ID = calEntry.User.ID AndAlso GetGlobalParameter(ParameterNameDef.LEADER_MAY_APPROVE_OWN_ENTRIES, True) = "1" Then
            ' Same leader rule for the represented user's own entries, using the represented
            ' user's unit and level.
            If calEntryChange = "APPROVAL" OrElse calEntryChange = "DISAPPROVAL" OrElse calEntryChange = "CANCELATION" OrElse calEntryChange = "PARTIALAPPROVAL" Then
                Return True
            End If


            'Eigene ändern, genehmigen und zurücknehmen 
        ElseIf (representsIsLoggedUser AndAlso LoggedUser.HasAuthorisation(Authorisation.UM_ENTRY_CHANGE_ALL)) OrElse (representsIsSet AndAlso representsIsRepresents AndAlso _representedUser.HasAuthorisation(Authorisation.UM_ENTRY_CHANGE_ALL)) Then
            If calEntryChange = "APPROVAL" OrElse calEntryChange = "DISAPPROVAL" OrElse calEntryChange = "CANCELATION" Then
                Return True
            End If

        End If

        'eigene genehmigen und zurücknehmen nur, wenn keine Genehmigung notwendig

        If representsIsLoggedUser Then
            ' Own approval, disapproval or cancelation is blocked only when the type requires
            ' approval and the user's approval settings also require it. For a type with
            ' ApprovalRequired False, the settings are never consulted.
            If Not (calEntry.Type.ApprovalRequired AndAlso GetCalendarEntryApprovalSettingsOfUser(LoggedUser).NeedsApproval(calEntry.Type)) Then
                If calEntryChange = "APPROVAL" OrElse calEntryChange = "DISAPPROVAL" OrElse calEntryChange = "CANCELATION" Then
                    Return True
                End If
            End If
        End If

        'das gleiche für represents, aber nur, wenn es nicht mein eigener ist
        If representsIsSet Then
            If representsIsRepresents Then
                ' Same rule for the represented user's entries, using the represented user's
                ' approval settings.
                If Not (calEntry.Type.ApprovalRequired AndAlso GetCalendarEntryApprovalSettingsOfUser(_representedUser).NeedsApproval(calEntry.Type)) Then
                    If calEntryChange = "APPROVAL" OrElse calEntryChange = "DISAPPROVAL" OrElse calEntryChange = "CANCELATION" Then
                        Return True
                    End If
                End If
            End If
        End If

        'Wenn es ein Eintrag von einem anderen user ist, (oder ich gerade welche für anderen erstelle, oder zumindest wenn ich einen represents habe), und ich eine Fremdeintrag erstellungsberechtigung habe, dann erlauben       
        If Not representsIsLoggedUser AndAlso calEntry.User.OrgUnit.ID = LoggedUser.OrgUnit.ID AndAlso LoggedUser.HasAuthorisation(Authorisation.UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES) Then
            ' The right to edit other entries of one's unit applies only to entries of other users
            ' in the same organisational unit as the logged user.
            Return True
        ElseIf representsIsSet AndAlso Not representsIsRepresents AndAlso calEntry.User.OrgUnit.ID = _representedUser.OrgUnit.ID AndAlso _representedUser.HasAuthorisation(Authorisation.UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES) Then
            ' Same right taken from the represented user, for entries in the represented user's
            ' unit that are not the represented user's own.
            Return True
        Else
            'Eintrag aller Abhängigen (in der selben Org.Einheit) Berechtigung
            '16.02.2007
            'Es kann auch eine Stellvertretung geben
            If calEntry.isDeputy(LoggedUser.ID) Then       'Ich bin als Stellvertreter eingetragen, ich kann den Eintrag
                ' While the entry is an application, a deputy may decide only if the entry needs
                ' deputy approval. Whether it needs it depends on the DEPUTY_MUST_APPROVE
                ' parameter, passed in as a Boolean.
                If calEntry.ActualStatus = "APPLICATION" Then
                    If calEntry.isStellvetreterMussGenehmigt(GetGlobalParameter(ParameterNameDef.DEPUTY_MUST_APPROVE, True) = "1", Nothing) Then
                        If calEntryChange = "DEPUTYAPPROVAL" Then
                            ' The deputy's own status must be Approved or Nothing, so a deputy can
                            ' give or repeat an approval but cannot act from any other status.
                            If calEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.Approved) OrElse calEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.[Nothing]) Then
                                Return True
                            End If
                        End If

                        'answer on the contrary
                        If calEntryChange = "DEPUTYDISAPPROVAL" Then
                            ' Disapproval is accepted from the same two statuses, so a deputy who
                            ' already approved can still reverse the decision.
                            If calEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.Approved) OrElse calEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.[Nothing]) Then
                                Return True
                            End If
                        End If
                    End If
                Else
                    ' Outside APPLICATION, a deputy on a non-deleted entry may only withdraw. This
                    ' requires that the deputy's approval is still pending or that the entry is
                    ' already approved.
                    If Not calEntry.IsDeleted Then
                        If calEntryChange = "CANCELAPPLICATION" Then
                            'Prüfung ob Stellv. entfernt werden kann
                            If calEntry.isDeputyAndStatus(LoggedUser.ID, DeputyStatus.NeedsApproval) OrElse calEntry.ActualStatus = "APPROVAL" Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If

        'Prüfen, ob ich der Genehmiger von meinen, dessen Untereinheiten, von Represents oder von welchen von dessen Untereinheiten bin
        If Not representsIsLoggedUser Then
            ' Looks up the entry owner's unit in the units the logged user is authorised for. A
            ' lookup failure is logged and treated as "not found", which simply skips this block.
            Dim authUnit As AbsenceOrganisationalUnit = Nothing
            Try
                authUnit = DirectCast(_authOrgUnits.GetOrganisationalUnitByIDInTrees(calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)
            Catch ex As Exception
                AppLogManager.Error(ex, LogAppModul.General)
            End Try
            If authUnit IsNot Nothing Then
                ' A change-all right attached to the found unit grants any change on entries of
                ' users in that unit.
                If authUnit.Authorisations.AuthorisationExists(Authorisation.UM_ENTRY_CHANGE_ALL) Then
                    Return True  '[CHECK CALENTRY ACTION] change the calendar entry by subordinates: when a lawful user approves the calendar entry
                Else
                    ' Otherwise the unit is passed to the recursion, which checks leader and
                    ' assistant rights and, optionally, rights inherited from ancestor units.
                    If CheckCalendarEntryActionRescursion(calEntry, calEntryChange, authUnit) Then
                        Return True
                    End If
                End If
            End If
        End If

        ' Same approver check in the represented user's tree, for entries not owned by the
        ' represented user. It is done inline, with no walk up to parent units.
        If representsIsSet AndAlso Not representsIsRepresents Then
            Dim repUnit As AbsenceOrganisationalUnit = Nothing
            Try
                repUnit = DirectCast(_representedOrgUnits.GetOrganisationalUnitByIDInTrees(calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)
            Catch ex As Exception
                AppLogManager.Error(ex, LogAppModul.General)
            End Try
            If repUnit IsNot Nothing Then
                If repUnit.Authorisations.AuthorisationExists(Authorisation.UM_ENTRY_CHANGE_ALL) Then
                    Return True '[CHECK CALENTRY ACTION] change the calendar entry by subordinates: only checked for represents
                ElseIf repUnit.OrgUnitLevelOfLoggedUser = User.LVL_LEADER Then
                    Return True
                ElseIf repUnit.OrgUnitLevelOfLoggedUser = User.LVL_ASSISTANT Then
                    ' In the assistant rules, each right counts whether it is attached to the unit
                    ' or held by the represented user personally.
                    If repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_ALLOWED_ALL) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_ALLOWED_ALL) Then
                        Return True
                    ElseIf ((repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS)) OrElse (repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES))) AndAlso (calEntryChange = "APPLICATION" OrElse calEntryChange = "CREATE") Then
                        Return True
                    ElseIf (calEntryChange = "CANCELATION" AndAlso calEntry.ChangeEntries(0).ChangerUser.ID = LoggedUser.ID) AndAlso (repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF)) Then
                        Return True
                    ElseIf (calEntryChange = "APPROVAL" AndAlso calEntry.ActualStatus = "CREATE" AndAlso Not representsIsRepresents) AndAlso (repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) AndAlso Not calEntry.Type.IsLikeVacation) Then
                        Return True
                    ElseIf (calEntryChange = "CREATE" AndAlso calEntry.ActualStatus = "CREATE") AndAlso (repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES)) Then
                        Return True
                    ElseIf (calEntryChange = "APPLICATION" AndAlso calEntry.ActualStatus = "CREATE") AndAlso (repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS)) Then
                        Return True
                    ElseIf calEntry.Type.IsSickness Then
                        If calEntry.ActualStatus = "CREATE" OrElse calEntry.ActualStatus = "APPLICATION" Then
                            If calEntryChange = "APPLICATION" OrElse calEntryChange = "APPROVAL" OrElse calEntryChange = "CREATE" Then
                                If Not representsIsRepresents Then
                                    If repUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_SICKNESS) OrElse _representedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_SICKNESS) Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Final refusal, with the same message and box handling as a failed status-transition
        ' check.
        If message IsNot Nothing AndAlso Not isFromSuite Then
            message = "-8:Insufficient rights."
        End If

        If withMsg Then MsgBox(My.Resources.MSG_NoRightsForThisAction, MsgBoxStyle.Exclamation)

        Return False
    End Function

    ''' <summary>
    ''' Decides for a single unit: leadership of the unit, then the assistant rights of the logged
    ''' user, then, if inheritance is enabled, the same decision for each ancestor unit.
    ''' </summary>
    Private Function CheckCalendarEntryActionRescursion(ByVal calEntry As Utils.CalendarEntry, ByVal calEntryChange As String, ByVal orgUnit As AbsenceOrganisationalUnit) As Boolean

        ' As in the caller, this is True when the entry belongs to the logged-in user.
        Dim representsIsLoggedUser As Boolean = calEntry.User.ID = LoggedUser.ID

        ' If the logged user leads this unit, every change on its members' entries is granted.
        If LoggedUserIsLeaderInUnitIds.Any(Function(id) id = orgUnit.ID) Then
            Return True
        End If

        ' The assistant rules match the represented-user block, but the personal rights are taken
        ' from LoggedUser. The CREATE-status branches for CREATE and APPLICATION also exclude the
        ' assistant's own entries.
        If orgUnit.OrgUnitLevelOfLoggedUser = User.LVL_ASSISTANT Then

            If orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_ALLOWED_ALL) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_ALLOWED_ALL) Then
                Return True
            ElseIf (orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS) OrElse orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES)) AndAlso (calEntryChange = "APPLICATION" OrElse calEntryChange = "CREATE") Then
                Return True
            ElseIf (calEntryChange = "CANCELATION" AndAlso calEntry.ChangeEntries(0).ChangerUser.ID = LoggedUser.ID) AndAlso (orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF)) Then
                Return True
            ElseIf (calEntryChange = "APPROVAL" AndAlso calEntry.ActualStatus = "CREATE" AndAlso Not representsIsLoggedUser) AndAlso (orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) AndAlso Not calEntry.Type.IsLikeVacation) Then
                Return True
            ElseIf (calEntryChange = "CREATE" AndAlso calEntry.ActualStatus = "CREATE") AndAlso calEntry.User.ID <> LoggedUser.ID AndAlso (orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES)) Then
                Return True
            ElseIf (calEntryChange = "APPLICATION" AndAlso calEntry.ActualStatus = "CREATE") AndAlso calEntry.User.ID <> LoggedUser.ID AndAlso (orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_APPLICATIONS) OrElse orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES)) Then
                Return True
            ElseIf calEntry.Type.IsSickness Then
                If calEntry.ActualStatus = "CREATE" OrElse calEntry.ActualStatus = "APPLICATION" Then
                    If calEntryChange = "APPLICATION" OrElse calEntryChange = "APPROVAL" OrElse calEntryChange = "CREATE" Then
                        If Not representsIsLoggedUser Then
                            If orgUnit.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_SICKNESS) OrElse LoggedUser.Authorisations.AuthorisationExists(Authorisation.UM_TA_CAN_CREATE_SICKNESS) Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If

        End If

        ' With inheritance enabled, the climb moves to the parent unit taken from _authOrgUnits.
        ' At a root (no parent, or parent ID 0) it switches to meinOrgUnit, which is fetched once
        ' and cached on the instance.
        If GetGlobalParameter(ParameterNameDef.PERMISSION_INHERITANCE, True) = "1" Then
            While orgUnit.ID > 0
                Try
                    If orgUnit.Parent Is Nothing OrElse orgUnit.Parent.ID = 0 Then
                        If Me.meinOrgUnit Is Nothing Then
                            Me.meinOrgUnit = GetMeinOrganisationalUnit()
                        End If
                        orgUnit = meinOrgUnit
                    Else
                        orgUnit = DirectCast(_authOrgUnits.GetOrganisationalUnitByIDInTrees(orgUnit.Parent.ID), AbsenceOrganisationalUnit)
                    End If
                Catch ex As Exception
                    ' Any exception during the lookup ends the climb, and the method then returns
                    ' False.
                    Exit While
                End Try
                ' Each ancestor is checked by a full recursive call. Because inheritance is still
                ' on inside that call, it also starts its own climb from that ancestor.
                If CheckCalendarEntryActionRescursion(calEntry, calEntryChange, orgUnit) Then
                    Return True
                End If
            End While
            Return False
        Else
            Return False
        End If

    End Function
#End Region

End Class
