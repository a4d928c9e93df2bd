Imports System.Data.SqlClient
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL

Partial Public Class AbsenceManager

    '' Welche Organisationseinheiten dürfen als Gesamt bearbeitet werden
    '' Welche Organisationseinheiten würde man als Gesamt bearbeiten (dürfen), wenn dies die Berechtigung zulassen würde

    Private Function CalEntryStatusMayBeChangedTo(calEntry As CalendarEntry, newStatus As String, Optional isAlwaysAllowed As Boolean = False) As Boolean
        ' Decides whether an entry may move from its ActualStatus to newStatus. Most cases look
        ' only at the current status. DEPUTYAPPROVAL and APPROVAL also check who is acting, and
        ' isAlwaysAllowed skips the user checks in those two cases only. An unknown newStatus hits
        ' Case Else. A known case whose conditions all fail drops out of the Select to the final
        ' Return False.
        Dim calEntryActualStatus = calEntry.ActualStatus

        Select Case newStatus
            ' CHANGE, RECALCULATION, DELETION, VIEW and DEPUTYDISAPPROVAL return True for any
            ' current status and any user, so no status or permission limit is applied here for
            ' them.
            Case "CHANGE"
                Return True

            Case "RECALCULATION"
                Return True

            ' CREATE may be set again on a CREATE entry, or on one whose status is still an empty
            ' string.
            Case "CREATE"
                If calEntryActualStatus = "CREATE" OrElse calEntryActualStatus = String.Empty Then
                    Return True
                Else
                    Return False
                End If
            ' PLAN needs both a plan-mode entry type and the CREATE status. A CREATE entry whose
            ' type has PlanMode False is refused.
            Case "PLAN"
                '' planmode?
                If calEntry.Type.PlanMode AndAlso calEntryActualStatus = "CREATE" Then
                    Return True
                Else
                    Return False
                End If

            ' An application can follow either CREATE or PLAN, so planning is an optional step
            ' before applying.
            Case "APPLICATION"
                If (calEntryActualStatus = "CREATE" OrElse calEntryActualStatus = "PLAN") Then
                    Return True
                Else
                    Return False
                End If

            ' An APPLICATION entry may be deputy-approved by the user with ID 0, by an
            ' isAlwaysAllowed call, or by a logged user passing calEntry.isDeputy. A
            ' CANCELAPPLICATION entry passes whenever it has a deputy with ID above 0, without
            ' looking at the logged user. Anything else falls through to the final False.
            Case "DEPUTYAPPROVAL"
                If (LoggedUser.ID = 0 OrElse isAlwaysAllowed) AndAlso calEntryActualStatus = "APPLICATION" Then
                    Return True
                End If
                '' wenn eingeloggter user kein stellvertreter ist
                '' muss user der zugeordnete stellvertreter sein, und 
                '' eintrag muss beantragt sein
                If Not (calEntry.Deputy Is Nothing) Then
                    ' The Deputy check above keeps isDeputy from being called on an entry with no
                    ' deputy set.
                    If calEntry.isDeputy(LoggedUser.ID) AndAlso calEntryActualStatus = "APPLICATION" Then
                        Return True
                    End If
                End If

                If calEntryActualStatus = "CANCELAPPLICATION" AndAlso Not (calEntry.Deputy Is Nothing) AndAlso calEntry.Deputy.ID > 0 Then
                    Return True
                End If

            ' Entries in PLAN, APPLICATION, DEPUTYAPPROVAL or PARTIALAPPROVAL pass further down
            ' with no user check. Only CREATE and CANCELAPPLICATION entries go through this
            ' permission chain. If no link returns True, they reach the later status tests, which
            ' both fail, and the result is False.
            Case "APPROVAL"
                ''  Wenn der Eintrag von der Zeiterfassung neu angelegt (CREATE) aber PC-Zeit-Storno (CANCELAPPLICATION) wurde,
                ''  so kann der Vorgesetzte diesen Eintrag nicht speichern (genehmigen)
                If calEntryActualStatus = "CREATE" OrElse calEntryActualStatus = "CANCELAPPLICATION" Then

                    ''----------------------------------------------
                    If LoggedUser.ID = 0 OrElse isAlwaysAllowed Then
                        ' The user with ID 0 and isAlwaysAllowed calls pass before any lookup is
                        ' made.
                        Return True
                    End If

                    '' Einträge von sich selbst immer erlaubt
                    If calEntry.User.ID = LoggedUser.ID AndAlso LoggedUser.HasAuthorisation("USER_MAY_APPROVE_OWN_ENTRIES") Then
                        ' For one's own entry the explicit own-approval right is tried first. Then
                        ' come the three tests CheckIfCancelOrCancelApplication also uses for
                        ' direct cancelling: the change-all right, a type with ApprovalRequired
                        ' off, or approval settings saying the type needs none.
                        Return True
                    End If

                    If calEntry.User.ID = LoggedUser.ID Then
                        If LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") OrElse
                          Not calEntry.Type.ApprovalRequired OrElse
                          Not GetCalendarEntryApprovalSettingsOfUser(LoggedUser).NeedsApproval(calEntry.Type) Then
                            Return True
                        End If
                    End If

                    '' Einträge von sich selbst immer erlaubt
                    If Not (_representedUser Is Nothing) AndAlso calEntry.User.ID = _representedUser.ID Then
                        ' Applies the same own-entry tests to entries of the represented user,
                        ' using that user's rights and approval settings.
                        If _representedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") OrElse
                          Not calEntry.Type.ApprovalRequired OrElse
                          Not GetCalendarEntryApprovalSettingsOfUser(_representedUser).NeedsApproval(calEntry.Type) Then
                            Return True
                        End If
                    End If

                    ' Looks up the owner's unit in the logged user's authorised trees. A lookup or
                    ' cast error is logged and leaves Nothing, which skips the leader, assistant
                    ' and change-all tests below. A lookup that returns Nothing casts to Nothing
                    ' without an error.
                    Dim ouOfEntryUser As AbsenceOrganisationalUnit = Nothing
                    Try
                        ouOfEntryUser = CType(_authOrgUnits.GetOrganisationalUnitByIDInTrees(calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)
                    Catch ex As Exception
                        AppLogManager.Error(ex)
                    End Try

                    If Not ouOfEntryUser Is Nothing Then
                        ' Leading the owner's unit is enough for any entry type. Assisting there
                        ' counts only for someone else's entry, and then depends on rights found
                        ' on the unit or on the logged user.
                        If Me.LoggedUserIsLeaderInUnitIds.Any(Function(lid) lid = ouOfEntryUser.ID) Then
                            Return True

                        ElseIf Me.LoggedUserIsAssistentInUnitIds.Any(Function(lid) lid = ouOfEntryUser.ID) AndAlso calEntry.User.ID <> LoggedUser.ID Then

                            '' wenn Urlaub und AssistentImUrlaub dann UNTEN EIN RETURN TRUE
                            If ouOfEntryUser.Authorisations.AuthorisationExists("UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES") AndAlso Not calEntry.Type.IsLikeVacation Then
                                ' CREATE_AND_APPROVE covers every type that is not vacation-like.
                                ' ALLOWED_ALL also covers vacation-like types. The sickness right
                                ' only helps for sickness types. Example: an assistant holding
                                ' only CREATE_AND_APPROVE, acting on a vacation-like type, fails
                                ' every branch here and falls through to the change-all test.
                                Return True
                            ElseIf LoggedUser.HasAuthorisation("UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES") AndAlso Not calEntry.Type.IsLikeVacation Then
                                Return True

                            ElseIf ouOfEntryUser.Authorisations.AuthorisationExists("UM_TA_CAN_ALLOWED_ALL") Then
                                Return True
                            ElseIf LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                                Return True

                            ElseIf calEntry.Type.IsSickness Then
                                If ouOfEntryUser.Authorisations.AuthorisationExists("UM_TA_CAN_CREATE_SICKNESS") Then
                                    Return True
                                ElseIf Me.LoggedUser.HasAuthorisation("UM_TA_CAN_CREATE_SICKNESS") Then
                                    Return True
                                End If

                            End If

                        End If

                        ' UM_ENTRY_CHANGE_ALL is tested only after the owner's unit was found in
                        ' the authorised trees, so it does not cover entries from units outside
                        ' them.
                        If LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") Then
                            Return True
                        End If
                    End If

                    ' Repeats the chain for the represented user's org trees. The level is read
                    ' from OrgUnitLevelOfLoggedUser on the found unit instead of the leader and
                    ' assistant ID lists. The assistant case still compares the owner to
                    ' LoggedUser, not to the represented user.
                    If Not _representedUser Is Nothing Then
                        Dim repOuOfEntryUser As AbsenceOrganisationalUnit = Nothing
                        Try
                            repOuOfEntryUser = CType(_representedOrgUnits.GetOrganisationalUnitByIDInTrees(calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)
                        Catch ex As Exception
                            AppLogManager.Error(ex)
                        End Try
                        If Not repOuOfEntryUser Is Nothing Then
                            If repOuOfEntryUser.OrgUnitLevelOfLoggedUser = User.LVL_LEADER Then
                                Return True

                            ElseIf repOuOfEntryUser.OrgUnitLevelOfLoggedUser = User.LVL_ASSISTANT AndAlso calEntry.User.ID <> LoggedUser.ID Then

                                '' wenn Urlaub und AssistentImUrlaub dann UNTEN EIN RETURN TRUE
                                If repOuOfEntryUser.Authorisations.AuthorisationExists("UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES") AndAlso Not calEntry.Type.IsLikeVacation Then
                                    ' Rights are read from the found unit or from the represented
                                    ' user, in the same order as in the logged user's chain.
                                    Return True
                                ElseIf _representedUser.HasAuthorisation("UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES") AndAlso Not calEntry.Type.IsLikeVacation Then
                                    Return True

                                ElseIf repOuOfEntryUser.Authorisations.AuthorisationExists("UM_TA_CAN_ALLOWED_ALL") Then
                                    Return True
                                ElseIf _representedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                                    Return True

                                ElseIf calEntry.Type.IsSickness Then
                                    If repOuOfEntryUser.Authorisations.AuthorisationExists("UM_TA_CAN_CREATE_SICKNESS") Then
                                        Return True
                                    ElseIf Me._representedUser.HasAuthorisation("UM_TA_CAN_CREATE_SICKNESS") Then
                                        Return True
                                    End If

                                End If

                            End If
                        End If
                    End If
                    ''----------------------------------------------


                End If

                ' A PLAN entry can be approved directly, without an application step.
                If calEntryActualStatus = "PLAN" Then
                    Return True
                End If

                ' Approving an APPLICATION, DEPUTYAPPROVAL or PARTIALAPPROVAL entry passes with no
                ' user check in this method.
                If calEntryActualStatus = "APPLICATION" OrElse
                    calEntryActualStatus = "DEPUTYAPPROVAL" OrElse
                    calEntryActualStatus = "PARTIALAPPROVAL" Then
                    Return True
                End If

            ' Disapproval is open for any entry awaiting a decision, including a pending cancel
            ' request.
            Case "DISAPPROVAL"
                If calEntryActualStatus = "APPLICATION" OrElse
                    calEntryActualStatus = "DEPUTYAPPROVAL" OrElse
                    calEntryActualStatus = "PARTIALAPPROVAL" OrElse
                    calEntryActualStatus = "CANCELAPPLICATION" Then
                    Return True
                End If
            ' A cancel request is possible from CREATE, APPROVAL and the pending states. It is not
            ' possible from PLAN or from an existing CANCELAPPLICATION.
            Case "CANCELAPPLICATION"
                If calEntryActualStatus = "CREATE" OrElse calEntryActualStatus = "APPLICATION" OrElse calEntryActualStatus = "APPROVAL" OrElse
                        calEntryActualStatus = "DEPUTYAPPROVAL" OrElse calEntryActualStatus = "PARTIALAPPROVAL" Then
                    Return True
                End If

            ' Direct cancellation accepts every source of a cancel request plus PLAN and
            ' CANCELAPPLICATION. A status missing from the list, such as DISAPPROVAL, is refused.
            Case "CANCELATION"
                If calEntryActualStatus = "CREATE" OrElse
                calEntryActualStatus = "PLAN" OrElse
                calEntryActualStatus = "APPLICATION" OrElse
                calEntryActualStatus = "APPROVAL" OrElse
                calEntryActualStatus = "CANCELAPPLICATION" OrElse
                calEntryActualStatus = "DEPUTYAPPROVAL" OrElse
                calEntryActualStatus = "PARTIALAPPROVAL" Then
                    Return True
                End If
            ' PARTIALAPPROVAL can follow itself, so partial approvals can repeat before APPROVAL
            ' is set.
            Case "PARTIALAPPROVAL"
                If calEntryActualStatus = "APPLICATION" OrElse
                calEntryActualStatus = "DEPUTYAPPROVAL" OrElse
                calEntryActualStatus = "PARTIALAPPROVAL" Then
                    Return True
                End If

            Case "DELETION"
                Return True

            Case "VIEW"
                Return True

            ' Only a pending cancel request can have its cancellation approved.
            Case "CANCELAPPROVAL"
                If calEntryActualStatus = "CANCELAPPLICATION" Then
                    Return True
                End If

            Case "DEPUTYDISAPPROVAL"
                Return True

            Case Else
                Return False

        End Select

        ' Reached when a listed case matched but none of its conditions returned True.
        Return False

    End Function

    ''' <summary>
    ''' Returns "CANCELATION" when the caller may cancel the entry directly, and "CANCELAPPLICATION"
    ''' when cancelling must be requested. Tests run from the broadest rights (user ID 0,
    ''' change-all) down to level-based rights, first for the logged user and then for the
    ''' represented user. The first match wins.
    ''' </summary>
    Public Function CheckIfCancelOrCancelApplication(calEntry As CalendarEntry) As String

        If LoggedUser.ID = 0 Then
            Return "CANCELATION"

        ElseIf calEntry.User.ID = LoggedUser.ID Then
            If LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") OrElse
                Not calEntry.Type.ApprovalRequired OrElse
                Not GetCalendarEntryApprovalSettingsOfUser(LoggedUser).NeedsApproval(calEntry.Type) Then

                Return "CANCELATION"
            End If
        End If

        If Not (_representedUser Is Nothing) AndAlso calEntry.User.ID = _representedUser.ID Then
            If _representedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") OrElse Not calEntry.Type.ApprovalRequired OrElse Not GetCalendarEntryApprovalSettingsOfUser(_representedUser).NeedsApproval(calEntry.Type) Then
                Return "CANCELATION"
            End If
        End If

        ' Change-all allows direct cancelling once the owner's unit lies in the authorised trees.
        ' It also does so when the unit lies in the represented trees and the represented user
        ' holds the right.
        If AuthOrgUnits.IDExistsInTrees(calEntry.User.OrgUnit.ID) AndAlso LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") Then
            Return "CANCELATION"

        ElseIf _representedOrgUnits.IDExistsInTrees(calEntry.User.OrgUnit.ID) AndAlso _representedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") Then
            Return "CANCELATION"

        Else
            ' changerUser comes from the first change entry. With no change entries it is a new
            ' User, so the created-by-himself tests below compare against whatever ID that
            ' constructor sets.
            Dim changerUser As New User()
            If calEntry.ChangeEntries.Count > 0 Then
                changerUser = calEntry.ChangeEntries(0).ChangerUser
            End If

            ' One's own entry can be cancelled directly in any status before APPROVAL. An approved
            ' or cancel-requested entry needs leader level, or assistant level with ALLOWED_ALL,
            ' or assistant level as first changer with the own-cancel right.
            If calEntry.User.ID = LoggedUser.ID Then ''beantragter Urlaub storniern [in zustimmung]

                ' Example: an ordinary user with no level and no change-all, whose approved entry
                ' is of a type needing approval, fails every test and ends with CANCELAPPLICATION.
                If calEntry.ActualStatus = "CREATE" OrElse calEntry.ActualStatus = "PLAN" OrElse calEntry.ActualStatus = "APPLICATION" OrElse calEntry.ActualStatus = "DEPUTYAPPROVAL" OrElse calEntry.ActualStatus = "PARTIALAPPROVAL" Then
                    Return "CANCELATION"

                ElseIf LoggedUser.OrgUnitLevel = User.LVL_LEADER Then
                    Return "CANCELATION"

                ElseIf LoggedUser.OrgUnitLevel = User.LVL_ASSISTANT Then
                    If LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                        Return "CANCELATION"
                    ElseIf changerUser.ID = LoggedUser.ID AndAlso LoggedUser.HasAuthorisation("UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF") Then
                        Return "CANCELATION"
                    End If

                End If

            End If

            ' Applies the same own-entry rules to the represented user's own entries, using that
            ' user's level and rights.
            If Not (_representedUser Is Nothing) AndAlso calEntry.User.ID = _representedUser.ID Then ''beantragter Urlaub storniern [in zustimmung]

                If calEntry.ActualStatus = "CREATE" OrElse calEntry.ActualStatus = "PLAN" OrElse calEntry.ActualStatus = "APPLICATION" OrElse calEntry.ActualStatus = "DEPUTYAPPROVAL" OrElse calEntry.ActualStatus = "PARTIALAPPROVAL" Then
                    Return "CANCELATION"

                ElseIf _representedUser.OrgUnitLevel = User.LVL_LEADER Then
                    Return "CANCELATION"

                ElseIf _representedUser.OrgUnitLevel = User.LVL_ASSISTANT Then
                    If _representedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                        Return "CANCELATION"
                    ElseIf changerUser.ID = _representedUser.ID AndAlso _representedUser.HasAuthorisation("UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF") Then
                        Return "CANCELATION"
                    End If

                End If

            End If

            ' Another person's entry is handled in two cases. In the logged user's own unit, the
            ' UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES right, leader level or assistant rights decide.
            ' Outside it, the owner's unit must first be found in the authorised trees.
            If calEntry.User.ID <> LoggedUser.ID Then
                If calEntry.User.OrgUnit.ID = LoggedUser.OrgUnit.ID Then
                    If LoggedUser.HasAuthorisation("UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES") Then
                        '' können alle stornieren
                        Return "CANCELATION"
                    ElseIf LoggedUser.OrgUnitLevel = User.LVL_LEADER Then
                        Return "CANCELATION"
                    ElseIf LoggedUser.OrgUnitLevel = User.LVL_ASSISTANT Then
                        If LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                            Return "CANCELATION"
                        ElseIf changerUser.ID = LoggedUser.ID AndAlso LoggedUser.HasAuthorisation("UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF") Then
                            Return "CANCELATION"
                        End If
                    End If
                End If

                If calEntry.User.OrgUnit.ID <> LoggedUser.OrgUnit.ID Then

                    ' A lookup or cast error is logged and leaves Nothing, so none of the
                    ' unit-based rights below apply.
                    Dim ouOfEntryUser As AbsenceOrganisationalUnit = Nothing
                    Try
                        ouOfEntryUser = CType(_authOrgUnits.GetOrganisationalUnitByIDInTrees(calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)
                    Catch ex As Exception
                        AppLogManager.Error(ex)
                    End Try
                    If Not ouOfEntryUser Is Nothing Then
                        ' Leader and assistant status here come from the ID lists matched against
                        ' the found unit, not from LoggedUser.OrgUnitLevel.
                        If Me.LoggedUserIsLeaderInUnitIds.Any(Function(lid) lid = ouOfEntryUser.ID) Then
                            Return "CANCELATION"

                        ElseIf Me.LoggedUserIsAssistentInUnitIds.Any(Function(lid) lid = ouOfEntryUser.ID) Then
                            If LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                                Return "CANCELATION"
                            ElseIf changerUser.ID = LoggedUser.ID AndAlso LoggedUser.HasAuthorisation("UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF") Then
                                Return "CANCELATION"
                            End If

                        End If

                        ' Change-all counts only once the owner's unit was found.
                        If LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") Then
                            Return "CANCELATION"
                        End If
                    End If
                End If
            End If

            ' The represented path mirrors the logged-user path but excludes the logged user's own
            ' entries, not the represented user's.
            If Not (_representedUser Is Nothing) AndAlso calEntry.User.ID <> LoggedUser.ID Then
                If calEntry.User.OrgUnit.ID = _representedUser.OrgUnit.ID Then
                    If _representedUser.HasAuthorisation("UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES") Then
                        '' können alle stornieren
                        Return "CANCELATION"
                    ElseIf _representedUser.OrgUnitLevel = User.LVL_LEADER Then
                        Return "CANCELATION"
                    ElseIf _representedUser.OrgUnitLevel = User.LVL_ASSISTANT Then
                        If _representedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                            Return "CANCELATION"
                        ElseIf changerUser.ID = _representedUser.ID AndAlso _representedUser.HasAuthorisation("UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF") Then
                            Return "CANCELATION"
                        End If
                    End If
                End If

                ' The level comes from OrgUnitLevelOfLoggedUser on the unit found in the
                ' represented trees.
                If calEntry.User.OrgUnit.ID <> _representedUser.OrgUnit.ID Then

                    Dim repOuOfEntryUser As AbsenceOrganisationalUnit = Nothing
                    Try
                        repOuOfEntryUser = CType(_representedOrgUnits.GetOrganisationalUnitByIDInTrees(calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)
                    Catch ex As Exception
                        AppLogManager.Error(ex)
                    End Try
                    If Not repOuOfEntryUser Is Nothing Then
                        If repOuOfEntryUser.OrgUnitLevelOfLoggedUser = User.LVL_LEADER Then
                            Return "CANCELATION"

                        ElseIf repOuOfEntryUser.OrgUnitLevelOfLoggedUser = User.LVL_ASSISTANT Then
                            If Me._representedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                                Return "CANCELATION"
                            ElseIf changerUser.ID = Me._representedUser.ID AndAlso Me._representedUser.HasAuthorisation("UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF") Then
                                Return "CANCELATION"
                            End If
                        End If

                    End If
                End If
            End If

            ' An entry that fails every test above can only be cancelled by request.
            Return "CANCELAPPLICATION"

        End If
    End Function

    ''' <summary>
    ''' Writes one custom field value for an entry through the MSSQL template resource. Other
    ''' engines throw NotImplementedException to the caller. Returns True only if the query sends
    ''' back at least one row, so the result depends on what the template selects.
    ''' </summary>
    Public Function SetCustomFieldByEntryID(calEntry As CalendarEntry, udf As CustomField, fieldValue As String, Optional skipTrans As Boolean = True) As Boolean
        Dim result As Boolean = False
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                ' A Nothing value is written as an empty string, and single quotes are doubled so
                ' the value stays inside its SQL literal. For example, O'Neil becomes O''Neil.
                query = String.Format(My.Resources.Resources.MSSQL_SetCustomFieldByEntryID, calEntry.ID, udf.ID, If(fieldValue, String.Empty).Replace("'", "''"))
            Case Else
                Throw New NotImplementedException
        End Select

        ' The reader is used only for HasRows and is closed right after.
        Dim tblRdr = _connection.ThreadSafeQueryCommand(query, skipTrans).CreateDataReader
        result = tblRdr.HasRows
        tblRdr.Close()

        Return result
    End Function


    ''' <summary>
    ''' Reads one custom field value for an entry by placing both IDs into the query text. Only
    ''' MSSQL is handled. No matching row gives an empty string.
    ''' </summary>
    Public Function GetUserDefinedFieldValue(calendarEntry As CalendarEntry, calendarEntryUserField As CustomField) As String
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                query = $"SELECT * FROM CalendarEntryUserFieldValue WHERE calendarEntryID = '{calendarEntry.ID}' AND calendarEntryUserFieldID= '{calendarEntryUserField.ID}' "
            Case Else
                Throw New NotImplementedException
        End Select

        Dim tblRdr = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        Try

            ' The Return inside the loop leaves after the first row, so any further rows for the
            ' same entry and field are ignored.
            While tblRdr.Read
                Return SafeReaders.GetValueAsString(tblRdr, "fieldValue").Trim
            End While

        Catch ex As Exception
            ' Reading errors are logged, not rethrown, and the method returns an empty string, so
            ' a caller cannot tell an error from a missing value.
            AppLogManager.Error(ex)
        End Try
        tblRdr.Close()
        Return String.Empty

    End Function


End Class
