' Runs the checks made when an absence calendar entry is created or changed: whether the entry
' lies within the user's employment dates, whether it overdraws the leave or overtime balance, how
' an approval step changes the remaining approval count, and whether the logged-in user may edit
' the entry. The date and limit checks return EntryCreationWarningLevel values combined with Or,
' and pass an ActionMessageEX to InsertActionInfo for each conflict they find, so a caller gets
' both a level and messages for the user. Global parameters read through GetGlobalParameter choose
' between a LEVEL_1 warning and an ERROR. They also decide whether absent approvers still count as
' pending. The approval and edit methods read LoggedUser and its unit memberships, so their result
' depends on who is logged in.
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib
Imports EvroLor.Utils
Imports EvroLor.UserManagement
Imports EvroLor.Utils.Data.BL
Imports Zeiterfassung.DataAccess


Partial Public Class AbsenceManager

    ''' <summary>
    ''' Compares the entry's span with the user's leaving date and start date and returns the
    ''' warning level for a conflict, or NONE. At most one conflict is reported: when the leaving
    ''' date conflicts, the start date is never checked.
    ''' </summary>
    Public Function TestForEmploymentForEntry(calendarEntryTemplate As CalendarEntry,
                                              entryUser As AbsenceUser) As EntryCreationWarningLevel
        Dim new_absence_warning_level As EntryCreationWarningLevel = EntryCreationWarningLevel.NONE

        ' Dates outside 1900..2200 are treated as unset, so only a real leaving date earlier than
        ' the entry end triggers the conflict.
        If entryUser.RetirementDate > New Date(1900, 1, 1) _
            AndAlso entryUser.RetirementDate < New Date(2200, 1, 1) _
            AndAlso entryUser.RetirementDate < calendarEntryTemplate.EntryEnd _
        Then
            ' Any value of OUTSIDE_OF_EMPLOYMENT_DATES_ACTION other than "ERROR", including an
            ' empty one, gives a LEVEL_1 warning.
            Dim hint_level As EntryCreationWarningLevel = If(GetGlobalParameter("OUTSIDE_OF_EMPLOYMENT_DATES_ACTION",
                                                                                True) = "ERROR",
                                                             EntryCreationWarningLevel.ERROR,
                                                             EntryCreationWarningLevel.LEVEL_1)

            InsertActionInfo(New ActionMessageEX() With {.AssociatedUser = entryUser,
                            .ShortText = String.Format(My.Resources.MSG_Entry_After_Leaving_Date,
                                                       entryUser.UserFullName),
                            .LongText = String.Format(My.Resources.MSG_Entry_After_Leaving_Date,
                                                      entryUser.UserFullName),
                            .ActionType = ActionMessageEX.ATypeFromWarningLevel(hint_level),
                            .dontAskTyp = ActionMessageTyp.UserLeavingDateConflict})
            ' The returned level here is NO_BLANKETING plus the level from the parameter, so
            ' "ERROR" raises the result as configured.
            new_absence_warning_level = new_absence_warning_level Or
                                        EntryCreationWarningLevel.NO_BLANKETING Or
                                        hint_level
            Return new_absence_warning_level
        Else
            ' Reached only when there is no leaving-date conflict; a real start date later than
            ' the entry start is a conflict.
            If entryUser.EntryDate > New Date(1900, 1, 1) _
                AndAlso entryUser.EntryDate < New Date(2200, 1, 1) _
                AndAlso entryUser.EntryDate > calendarEntryTemplate.EntryStart _
            Then
                Dim hint_level As EntryCreationWarningLevel = If(GetGlobalParameter("OUTSIDE_OF_EMPLOYMENT_DATES_ACTION",
                                                                                    True) = "ERROR",
                                                                 EntryCreationWarningLevel.ERROR,
                                                                 EntryCreationWarningLevel.LEVEL_1)
                ' Unlike the leaving-date message, this one sets no dontAskTyp.
                InsertActionInfo(New ActionMessageEX() With {.AssociatedUser = entryUser,
                            .ShortText = String.Format(My.Resources.MSG_Entry_Before_Start_Date,
                                                       entryUser.UserFullName),
                            .LongText = String.Format(My.Resources.MSG_Entry_Before_Start_Date,
                                                      entryUser.UserFullName),
                            .ActionType = ActionMessageEX.ATypeFromWarningLevel(hint_level)})
                ' As in the leaving-date case, the level from the parameter is returned here, so
                ' "ERROR" does raise the result for entries that start before the user's start
                ' date.
                new_absence_warning_level = new_absence_warning_level Or
                                            hint_level
            End If
            ' Returns NONE when the start date is unset or not after the entry start.
            Return new_absence_warning_level
        End If

    End Function


    ''' <summary>
    ''' Checks whether the entry would overdraw the user's leave (class LEAVESUB_ABSENCE) or
    ''' overtime (class OVERTIME_TAKEN) and returns the combined warning level. Every other class
    ''' returns NONE.
    ''' </summary>
    Public Function EntryExceeds(calEntryTemplate As CalendarEntry, usr As AbsenceUser) As EntryCreationWarningLevel
        Dim new_overlimit_warningLevel As EntryCreationWarningLevel = EntryCreationWarningLevel.NONE

        If calEntryTemplate.Type.CalClass = "LEAVESUB_ABSENCE" Then
            'enthält einen solchen Tag der Vacation Year Statistics nicht, 
            'nur Fälle, in denen eines in DB vorhanden ist zulassen
            Dim years As List(Of Integer) = New List(Of Integer)
            Dim year As Integer
            ' Collects every calendar year the entry touches; for example, an entry from 28 Dec
            ' 2023 to 3 Jan 2024 yields 2023 and 2024, and each year's balance is checked
            ' separately.
            For year = calEntryTemplate.EntryStart.Year To calEntryTemplate.EntryEnd.Year
                years.Add(year)
            Next
            Dim CalEntry_ApprovalCheckVersion As CalendarEntry
            ' Builds a separate copy of the entry, so the counting below does not alter the
            ' caller's template.
            CalEntry_ApprovalCheckVersion = New CalendarEntry() With {.EntryStart = calEntryTemplate.EntryStart,
                .EntryEnd = calEntryTemplate.EntryEnd, .Type = calEntryTemplate.Type, _
                .EntryDayTime = calEntryTemplate.EntryDayTime, .User = calEntryTemplate.User, _
                .EndVormittag = calEntryTemplate.EndVormittag, .StartNachmittag = calEntryTemplate.StartNachmittag}
            ' The copy carries an APPROVAL change dated today; the ID and remaining fields of the
            ' template are not copied.
            CalEntry_ApprovalCheckVersion.ChangeEntries.Add(New CalendarEntryChange("APPROVAL", "placeholder",
                Date.Today, Nothing))

            Dim user_check As AbsenceUser = GetUser(usr.ID, True, True, True, False, False, 1)
            user_check.ActualRegionHolidays.Clear()
            user_check.ActualRegionHolidays.AddRange(GetHolidayListOfUser(user_check))

            ' The days are computed once for the whole span, before the per-year loop.
            CalEntry_ApprovalCheckVersion.EntryDays = EntryDaysCalculate(CalEntry_ApprovalCheckVersion)
            For Each calc_year As Integer In years
                Dim virtualStartOfYear As DateTime = AbsenceManagementUtil.StartOfYear(calc_year)
                Dim virtualEndOfYear As DateTime = AbsenceManagementUtil.EndOfYear(calc_year)
                ' The cutoff is the earlier of the year end and the entry end; in the 2023/2024
                ' example, 2023 stops at the year end and 2024 stops at 3 Jan, each moved one day
                ' later as an exclusive bound.
                Dim EndOfYear_OverSpan As DateTime =
                        If(CalEntry_ApprovalCheckVersion.EntryEnd > virtualEndOfYear,
                           virtualEndOfYear,
                           CalEntry_ApprovalCheckVersion.EntryEnd)
                'the date range between StartOFYear to EndofYear_overspan (exclusiv, so to overspan +1 day) is referred to as "this entry year"

                EndOfYear_OverSpan = EndOfYear_OverSpan.AddDays(1)
                ' Loads the year's statistics up to the exclusive cutoff; the method name
                ' indicates that a missing statistics row is added.
                Dim vys1 As VacationYearStatistics = GetVacationYearStatisticsForUserWithIDAddMissing(usr.ID, calc_year, EndOfYear_OverSpan)
                'dirty little quick hack zur Berechnung 'ohne' den eingetragenen 
                vys1.UserEntries.RemoveAll(Function(calEntry) calEntry.ID = calEntryTemplate.ID)
                ' The stored version of this entry is removed by ID and replaced with the copy, so
                ' LeaveRemaining counts the entry's days only once.
                vys1.UserEntries.Add(CalEntry_ApprovalCheckVersion)
                ' A negative remaining balance in any year produces a message and raises the
                ' level. Later years are still checked, so one entry can produce several messages.
                If vys1.LeaveRemaining < 0 Then
                    Dim mainmessage As String = String.Format(My.Resources.MSG_EntryExceedsRemainingLeave,
                                                              usr.UserFullName, calc_year)
                    Dim msg_main As New ActionMessageEX()
                    msg_main.AssociatedUser = usr
                    msg_main.ShortText = mainmessage
                    msg_main.LongText = mainmessage
                    Dim mainLevel As EntryCreationWarningLevel

                    ' The entry type's own NotificationTypeWarningLevel picks error or warning
                    ' here, not a global parameter.
                    If CalEntry_ApprovalCheckVersion.Type.NotificationTypeWarningLevel = EntryCreationWarningLevel.ERROR Then
                        msg_main.ActionType = AType.LeaveAlreadyCompleteOccupied_Error
                        mainLevel = EntryCreationWarningLevel.ERROR
                    Else
                        msg_main.ActionType = AType.LeaveAlreadyCompleteOccupied_Warning
                        mainLevel = EntryCreationWarningLevel.LEVEL_1
                        msg_main.dontAskTyp = ActionMessageTyp.EntryExceedsLimit
                    End If

                    InsertActionInfo(msg_main)
                    ' Or-ing keeps the highest level across years, so one ERROR year makes the
                    ' result ERROR.
                    new_overlimit_warningLevel = new_overlimit_warningLevel Or mainLevel
                Else
                    new_overlimit_warningLevel = new_overlimit_warningLevel Or EntryCreationWarningLevel.NONE
                End If
            Next
            Return new_overlimit_warningLevel

        ElseIf calEntryTemplate.Type.CalClass = "OVERTIME_TAKEN" Then
            Dim val As Integer
            ' An OVERTIME_OVERCHARGE_LIMIT that cannot be parsed as an integer acts as a limit of
            ' 0.
            If Not Int32.TryParse(GetGlobalParameter("OVERTIME_OVERCHARGE_LIMIT", True), val) Then
                val = 0
            End If
            ' The limit is how far the balance may go below zero; for example, 600 becomes -600
            ' minutes.
            val = val * -1
            Dim hintLevel As EntryCreationWarningLevel = If(GetGlobalParameter("OVERTIME_EXCEEDING_ACTION", True) = "ERROR",
                                                             EntryCreationWarningLevel.ERROR,
                                                             EntryCreationWarningLevel.LEVEL_1)

            ' Adds up overtime from 1 Jan of the user's entry year through the end of the year in
            ' which the entry ends, then subtracts the minutes this entry takes.
            Dim TotalOvertime As Integer =
                    GetOvertimeEntriesOfUser(usr, New Date(usr.EntryDate.Year, 1, 1),
                                             New Date(calEntryTemplate.EntryEnd.Year, 12, 31, 23, 59, 0), False, False,
                                             True).TotalOvertimeMinutes -
                    calEntryTemplate.OverTimeMinutes
            ' For example, a balance of 200 minus an entry of 900 gives -700, which is below -600
            ' and so raises the message.
            If TotalOvertime < val Then
                Dim mess As String = String.Format(My.Resources.MSG_Entry_Exceeds_Minimum_Overtime,
                                                 usr.UserFullName, calEntryTemplate.EntryStart.Year)
                InsertActionInfo(New ActionMessageEX() With {.AssociatedUser = usr,
                                .ShortText = mess,
                                .LongText = mess,
                                .ActionType = ActionMessageEX.ATypeFromWarningLevel(hintLevel)})
                ' Plain assignment, not Or, because this is the only level this branch can
                ' produce.
                new_overlimit_warningLevel = hintLevel
            End If
            Return new_overlimit_warningLevel
        Else
            Return new_overlimit_warningLevel
        End If

    End Function


    ''' <summary>
    ''' Returns the number of approvals still needed after the change in calEntryChange, and may
    ''' rewrite calEntryChange by reference, turning APPROVAL into PARTIALAPPROVAL or
    ''' PARTIALAPPROVAL into APPROVAL. Any other change value returns ApproveCount unchanged.
    ''' </summary>
    Public Function GetNewApprovalCountForEntry(calEntry As CalendarEntry,
                                                ByRef calEntryChange As String) As Integer
        Dim new_ApprovalCount As Integer
        new_ApprovalCount = calEntry.ApproveCount

        ' With REQUIRE_APPROVAL_BY_ABSENT = "1", absent approvers still count as pending.
        ' Otherwise, only approvers who are not absent today are counted.
        Dim requireApproval As Boolean = (GetGlobalParameter("REQUIRE_APPROVAL_BY_ABSENT", True) = "1")

        Select Case calEntryChange
            Case "APPROVAL"
                'wenn genehmigt, dann zähler dekrementieren, aber: bei partialapproval auch einmal genehmigt
                'falls jmd., teilweise genehmigt hat und durch setzen in preparestauswechsel als genehmigend dazukam zu den anderen
                'behandlungsmöglichkeiten, wird er auch als partial Approval Rest betrachtet

                Dim currentDeviationCount As Boolean = False
                ' An APPROVAL only becomes partial for an entry still in application, deputy
                ' approval or partial approval that needs more than one approval. In every other
                ' case it fully approves, and the count falls to 0.
                If calEntry.ActualStatus = "APPLICATION" OrElse calEntry.ActualStatus = "DEPUTYAPPROVAL" OrElse _
                   calEntry.ActualStatus = "PARTIALAPPROVAL" Then
                    If calEntry.ApproveCount > 1 Then
                        Dim recipientList As List(Of AbsenceUser) = GetRecipientsForEntryMessageFotMultipleApproval(calEntry)
                        ' Only a leader or deputy leader among the recipients can give a partial
                        ' approval.
                        If (recipientList.Exists(Function(eul) eul.ID = LoggedUser.ID AndAlso (
                            eul.UserType = UnitUserType.LEADER OrElse eul.UserType = UnitUserType.DEPUTY_LEADER))) Then
                            Dim storedEntry As CalendarEntry = GetCalendarEntryByID(calEntry.ID, True)
                            ' A repeated approval by someone who has already partially approved
                            ' returns the count unchanged and leaves calEntryChange as APPROVAL.
                            If storedEntry.HasPartialApprovalBy(LoggedUser) Then
                                new_ApprovalCount = calEntry.ApproveCount
                                Return new_ApprovalCount
                            Else
                                Dim DeviationCount As Integer = 0
                                ' Counts the other recipients, not the logged user and not the
                                ' entry's owner, who have no PARTIALAPPROVAL record on the stored
                                ' entry yet.
                                For Each devUser As User In recipientList
                                    If devUser.ID <> LoggedUser.ID AndAlso devUser.ID <> calEntry.User.ID Then
                                        If requireApproval OrElse (UserIsAbsent(GetUser(devUser.ID, False, False, True, False, False, 1), Date.Today, True, True) = False) Then
                                            Dim userHasApproveThisEntry As Boolean = False
                                            For Each change As CalendarEntryChange In storedEntry.ChangeEntries
                                                If (devUser.ID = change.ChangerUser.ID AndAlso change.ChangeID = "PARTIALAPPROVAL") Then
                                                    userHasApproveThisEntry = True
                                                    Exit For
                                                End If
                                            Next

                                            If Not userHasApproveThisEntry Then
                                                DeviationCount += 1
                                            End If
                                        End If
                                    End If
                                Next
                                ' If at least one approver is still pending, this approval is
                                ' recorded as partial. For example, with ApproveCount 3 and two
                                ' present leaders who have not yet approved, the result is
                                ' PARTIALAPPROVAL with a count of 2.
                                If DeviationCount > 0 Then
                                    calEntryChange = "PARTIALAPPROVAL"
                                    currentDeviationCount = True
                                End If

                            End If

                        End If
                    End If
                ElseIf calEntry.ActualStatus = "CANCELAPPLICATION" AndAlso new_ApprovalCount > 1 Then
                    ' For a cancellation request, the user's leaders are the approvers, and the
                    ' entry's owner is not excluded from the pending count.
                    Dim recipientList As List(Of AbsenceUser) = GetLeadersForUser(calEntry.User)
                    If (recipientList.Exists(Function(eul) eul.ID = LoggedUser.ID AndAlso (
                        eul.UserType = UnitUserType.LEADER OrElse eul.UserType = UnitUserType.DEPUTY_LEADER))) Then
                        Dim storedChanges As CalendarEntryChangeList = GetCalendarEntryByID(calEntry.ID, True).ChangeEntries
                        Dim alreadyApproved As Boolean = False
                        For Each change As CalendarEntryChange In storedChanges
                            If LoggedUser.ID = change.ChangerUser.ID AndAlso change.ChangeID = "PARTIALAPPROVAL" Then
                                alreadyApproved = True
                            End If
                        Next

                        ' If the logged user has already partially approved, this branch does not
                        ' return early as the application branch does; currentDeviationCount stays
                        ' False, so the count falls to 0 below.
                        If Not alreadyApproved Then
                            Dim DeviationCount As Integer = 0
                            For Each calDeviationUser As User In recipientList
                                If calDeviationUser.ID <> LoggedUser.ID Then
                                    If requireApproval OrElse (UserIsAbsent(GetUser(calDeviationUser.ID, False, False, True, False, False, 1), Date.Today, True, True) = False) Then
                                        Dim userHasApproveThisEntry As Boolean = False
                                        For Each change As CalendarEntryChange In storedChanges
                                            If (calDeviationUser.ID = change.ChangerUser.ID AndAlso change.ChangeID = "PARTIALAPPROVAL") Then
                                                userHasApproveThisEntry = True
                                                Exit For
                                            End If
                                        Next

                                        If Not userHasApproveThisEntry Then
                                            DeviationCount += 1

                                        End If
                                    End If
                                End If
                            Next
                            If DeviationCount > 0 Then
                                calEntryChange = "PARTIALAPPROVAL"
                                currentDeviationCount = True
                            End If
                        End If
                    End If
                End If

                ' A partial step removes one approval; otherwise this approval completes the
                ' entry.
                If currentDeviationCount Then
                    new_ApprovalCount -= 1
                Else
                    new_ApprovalCount = 0
                End If

            ' For example, a count of 1 drops to 0 and the change is turned into a full APPROVAL.
            Case "PARTIALAPPROVAL"
                new_ApprovalCount -= 1
                If new_ApprovalCount = 0 Then
                    calEntryChange = "APPROVAL"
                End If

            ' A new application starts with the user's configured approval count, but never less
            ' than 1.
            Case "APPLICATION"
                new_ApprovalCount = calEntry.User.EntryApprovalCount
                If new_ApprovalCount < 1 Then
                    new_ApprovalCount = 1
                End If
        End Select

        Return new_ApprovalCount
    End Function


    ''' <summary>
    ''' Decides whether the logged user may edit the entry. The checks run in order and the first
    ''' one that matches decides, falling back to False.
    ''' </summary>
    Public Function MayEditEntry(calEntry As CalendarEntry, Optional allowRemoved As Boolean = True) As Boolean
        ' An entry with ID 0 has not been stored yet, so it can always be edited.
        If calEntry.ID = 0 Then
            Return True
        ElseIf allowRemoved = False AndAlso (calEntry.ActualStatus = "CANCELATION" OrElse calEntry.ActualStatus = "DISAPPROVAL") Then
            Return False
        Else
            ' A logged user with ID 0 may edit any entry that passed the status check.
            If LoggedUser.ID = 0 Then
                Return True
            Else
                ' An entry whose type is not visible can be edited only by users with
                ' UM_ENTRY_CHANGE_DEACTIVATED.
                Dim typInactive As Boolean? = (Not calEntry.Type.Visible)
                If typInactive AndAlso If(
                    LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_DEACTIVATED"), False, True) Then
                    Return False
                Else
                    ' UM_ENTRY_CHANGE_ALL grants the edit here only when the owner's unit lies in
                    ' the user's authorised unit trees.
                    If LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") AndAlso Me._authOrgUnits.IDExistsInTrees(calEntry.User.OrgUnit.ID) Then
                        Return True
                    Else
                        ' Within the same unit, a leader may edit, an assistant may edit with
                        ' UM_TA_CAN_ALLOWED_ALL, and UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES also grants
                        ' the edit. Any other user in that unit falls through to False.
                        If calEntry.User.OrgUnit.ID = LoggedUser.OrgUnit.ID Then
                            If (LoggedUser.OrgUnitLevel = User.LVL_LEADER) Then
                                Return True
                            ElseIf (LoggedUser.OrgUnitLevel = User.LVL_ASSISTANT AndAlso LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL")) Then
                                Return True
                            ElseIf LoggedUser.HasAuthorisation("UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES") Then
                                Return True
                            End If
                        Else
                            Dim absenceClcOrg As AbsenceOrganisationalUnit = Nothing
                            ' A failed lookup is logged and leaves absenceClcOrg as Nothing, which
                            ' denies the edit instead of throwing.
                            Try
                                absenceClcOrg = DirectCast(AuthOrgUnits.GetOrganisationalUnitByIDInTrees(
                                    calEntry.User.OrgUnit.ID), AbsenceOrganisationalUnit)

                            Catch ex As Exception
                                'this occurs occasionally in utestcases, because NewUser from Datafiller lies in unit not in the calendarmanagers deviationList,
                                'when anymoudulsUsers are newly built. A UC must provide the new user as member, but not approving right for the new unit
                                AppLogManager.Error(ex, LogAppModul.General)
                            End Try

                            If absenceClcOrg IsNot Nothing Then
                                ' For another unit, the user must be a leader or assistant in a
                                ' unit matching the owner's unit, or hold UM_ENTRY_CHANGE_ALL.
                                ' That last check has no tree restriction, but it is reached only
                                ' when the unit lookup succeeded.
                                If LoggedUserIsLeaderInUnitIds.Any(Function(leaderOrgunitID As Integer) _
                                                                       absenceClcOrg.EqualsEntryStructureID(
                                                                           leaderOrgunitID)) Then
                                    Return True
                                ElseIf LoggedUserIsAssistentInUnitIds.Any(Function(assistentOrgUnitID As Integer) _
                                                                              absenceClcOrg.EqualsEntryStructureID(
                                                                                  assistentOrgUnitID)) AndAlso
                                       LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL") Then
                                    Return True
                                ElseIf LoggedUser.HasAuthorisation("UM_ENTRY_CHANGE_ALL") Then
                                    Return True
                                End If
                            End If
                        End If
                        ' Every path that grants no edit in the steps above ends here.
                        Return False
                    End If
                End If
            End If
        End If
    End Function
End Class
