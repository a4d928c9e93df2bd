' Runs the checks that come before a calendar entry is saved for a user and turns their outcome
' into an EntryCreationWarningLevel. TestEntryCreateRights chains employment, deputy-count,
' org-unit absence-limit, exclusion and project-collision checks. The deputy-collision and skill
' checks are separate entry points. Every check reports through InsertActionInfo with an
' ActionMessageEX and ORs its level into a running result, so callers get the combined flags and
' the message list together. Two global parameters decide whether a collision aborts the action or
' only warns: DEPUTY_ENTRY_COLLISION_ACTION for deputies and ABSENCE_EXCLUSION_ACTION for
' exclusions.
Imports System.Data.SqlClient
Imports EvroLor.Utils

Partial Public Class AbsenceManager

    ''' <summary>
    ''' Runs every creation check in a fixed order and ORs each check's level into one result. Only
    ''' the employment check can stop the rest. All other checks always run, so one call can queue
    ''' several messages. seriesUsers lists the users who will get the same entry, and each of them
    ''' is counted as absent in the org-unit limit check.
    ''' </summary>
    Public Function TestEntryCreateRights(ByVal calendarEntryTemplate As CalendarEntry, ByVal entryUser As AbsenceUser, ByVal seriesUsers As IEnumerable(Of UserManagement.User)) As EntryCreationWarningLevel
        ' Starts at NoAction so that each later Or only adds flags and never clears one.
        Dim creationWarningLevel As EntryCreationWarningLevel = EntryCreationWarningLevel.NoAction
        creationWarningLevel = creationWarningLevel Or TestForEmploymentForEntry(calendarEntryTemplate, entryUser)
        ' Returns early only when the employment test yields exactly Forbidden; in that case no
        ' further messages are queued.
        If creationWarningLevel = EntryCreationWarningLevel.Forbidden Then Return creationWarningLevel

        'check for deputy obligation
        Dim isObligationCheck = True
        ' Past-dated entries skip the deputy-count checks only when DEPUTY_BEFORE_DEACTIVATE is
        ' "1". Otherwise isObligationCheck stays True for every start date.
        If GetGlobalParameter("DEPUTY_BEFORE_DEACTIVATE", True) = "1" Then
            'if the entry starts before today the check for obligation must be skipped
            If calendarEntryTemplate.EntryStart < Date.Now.Date() Then
                isObligationCheck = False
            End If
        End If
        'check for obligation to deputy
        If calendarEntryTemplate.isStellvetreterMussSein(entryUser) AndAlso calendarEntryTemplate.DeputyCount < entryUser.ObligatorySubstitutionNumber AndAlso isObligationCheck <> False Then
            InsertActionInfo(New ActionMessageEX With {
                     .AssociatedUser = entryUser,
                     .ShortText = String.Format(My.Resources.Resources.MsgObligatorischeAnzahlStellvertreter, entryUser.ObligatorySubstitutionNumber),
                     .LongText = String.Format(My.Resources.Resources.MsgObligatorischeAnzahlStellvertreter, entryUser.ObligatorySubstitutionNumber),
                     .ActionType = AType.Error,
                     .dontAskTyp = ActionMessageTyp.Obligatorische_Anzahl_Stellvertreter})

            ' ActionAborted is ORed in rather than returned, so the later checks still run and add
            ' their own messages.
            creationWarningLevel = creationWarningLevel Or EntryCreationWarningLevel.ActionAborted
        Else
            ' This branch is reached when the mandatory test fails for any reason, including when
            ' isObligationCheck is False. The optional-deputy warning is then still gated by
            ' isObligationCheck inside it.
            If calendarEntryTemplate.isStellvetreterKann(entryUser) AndAlso calendarEntryTemplate.DeputyCount < entryUser.ObligatorySubstitutionNumber Then
                If isObligationCheck Then

                    ' When more than one deputy is expected, the message names the number. With
                    ' exactly one, or fewer, the generic substitution-required text is used
                    ' instead.
                    If entryUser.ObligatorySubstitutionNumber > 1 Then
                        InsertActionInfo(New ActionMessageEX With {
                         .AssociatedUser = entryUser,
                         .ShortText = String.Format(My.Resources.Resources.MsgObligatorischeAnzahlStellvertreterSoll, entryUser.ObligatorySubstitutionNumber),
                         .LongText = String.Format(My.Resources.Resources.MsgObligatorischeAnzahlStellvertreterSoll, entryUser.ObligatorySubstitutionNumber),
                         .ActionType = AType.Warning,
                         .dontAskTyp = ActionMessageTyp.Obligatorische_Anzahl_Stellvertreter})
                    Else
                        InsertActionInfo(New ActionMessageEX With {
                         .AssociatedUser = entryUser,
                         .ShortText = My.Resources.Resources.MSG_Substitution_Required,
                         .LongText = My.Resources.Resources.MSG_Substitution_Required,
                         .ActionType = AType.Warning,
                         .dontAskTyp = ActionMessageTyp.Obligatorische_Anzahl_Stellvertreter})
                    End If

                    creationWarningLevel = creationWarningLevel Or EntryCreationWarningLevel.WarningOnCreate

                End If

            End If
        End If

        ' The org-unit head-count limits apply only to absence types. Vacation locks (CalClass
        ' "VACATION_LOCK") and sickness types are excluded from them.
        If calendarEntryTemplate.Type.IsAbsence AndAlso calendarEntryTemplate.Type.CalClass <> "VACATION_LOCK" AndAlso Not calendarEntryTemplate.Type.IsSickness Then
            'check for mininum user abwesend count
            'reload the user to get the actual organisational unit
            Dim actuallyLoadedUser = GetUser(entryUser.ID, False, False, True, False, False, 1)
            ' The org unit comes from a freshly loaded user rather than from entryUser, so a
            ' recent change of unit is taken into account.
            Dim ou = GetOrganisationalUnitByIDLight(actuallyLoadedUser.OrgUnit.ID)
            ' Zero or less in both MaxAbsentPersons and MinPresentPersons means no limit, and the
            ' whole per-day count is skipped.
            If ou.MaxAbsentPersons > 0 OrElse ou.MinPresentPersons > 0 Then
                Dim users = GetUserListLight(ou, 1, False, "NORMAL")

                'get calendar entries of all users
                For Each u As AbsenceUser In users
                    'get the calendar entries of this user for the absence timespan of the entry template
                    Dim actUserCalEntries = GetCalendarEntriesOfUser(u.ID,
                                                                     calendarEntryTemplate.EntryStart,
                                                                     calendarEntryTemplate.EntryEnd,
                                                                     True, True, False, False)
                    ' Each colleague's non-deleted entries in the template's range are cached on
                    ' ActualCalendarEntries, so the day loop below reads no more data.
                    u.ActualCalendarEntries = New CalendarEntryList
                    u.ActualCalendarEntries.AddRange(actUserCalEntries.FindAll(Function(c As CalendarEntry) c.IsDeleted = False).ToList)
                Next

                ' startTag keeps the time of day of EntryStart and moves forward one day at a
                ' time. Each day from start to end is checked separately, and a message is queued
                ' for every day that breaks a limit.
                Dim startTag = calendarEntryTemplate.EntryStart
                While startTag <= calendarEntryTemplate.EntryEnd
                    'count the absent employees for the actual day
                    Dim absentEmployees As Integer = 0
                    Dim presentEmployees As Integer = 0
                    For Each user As AbsenceUser In users
                        Dim seriesUserIDs As Long = user.ID
                        ' A colleague who is among seriesUsers counts as absent without checking
                        ' their existing entries, because the new entry will make them absent.
                        If seriesUsers.Any(Function(u As UserManagement.User) u.ID = seriesUserIDs) Then
                            'this user will also get the same entry, so he  will be also absent
                            'increment the absent entries count
                            absentEmployees += 1
                            Continue For
                        End If
                        'get the calendar entry of the actual user for the startTag day of the template entry
                        For Each ce In user.ActualCalendarEntries
                            If ce.Type.IsAbsence Then
                                ' The entry end is widened to 23:59 of its end date. An entry
                                ' ending on the 5th at 00:00 therefore still covers startTag on
                                ' the 5th at 08:00. Exit For makes sure each colleague is counted
                                ' once per day, even with overlapping absences.
                                If startTag >= ce.EntryStart AndAlso startTag <= ce.EntryEnd.Date.AddDays(1).AddMinutes(-1) Then
                                    'increment the absent entries count
                                    absentEmployees += 1
                                    Exit For
                                End If
                            End If
                        Next
                    Next

                    ' Present is the rest of the unit. For example, 10 users with 4 absent gives 6
                    ' present.
                    presentEmployees = users.Count - absentEmployees

                    'check for max absent count exeeded
                    If ou.MaxAbsentPersons < absentEmployees AndAlso ou.MaxAbsentPersons > 0 Then
                        ' This is reached when the absent count is above a positive
                        ' MaxAbsentPersons. With a maximum of 3 and 4 absent, the warning is
                        ' queued for that day.
                        InsertActionInfo(New ActionMessageEX With {
                                .AssociatedUser = entryUser,
                                .ShortText = My.Resources.Resources.MSG_MaxAbsentCountLimit,
                                .LongText = My.Resources.Resources.MSG_MaxAbsentCountLimit & " " & String.Format(My.Resources.Resources.MSG_MaxAbsentCountLimitDetails, ou.Name, ou.MaxAbsentPersons),
                                .ActionType = AType.Warning,
                                .dontAskTyp = ActionMessageTyp.MaximaleAnzahlAbwesendeErreicht})

                        creationWarningLevel = creationWarningLevel Or EntryCreationWarningLevel.WarningOnCreate

                    End If

                    'check for min present count 
                    If PersonalLizenz Then
                        ' The minimum-presence check runs only when PersonalLizenz is set. With
                        ' MinPresentPersons 7 and 6 present, a warning is queued.
                        If presentEmployees < ou.MinPresentPersons AndAlso ou.MinPresentPersons > 0 Then
                            InsertActionInfo(New ActionMessageEX With {
                                    .AssociatedUser = entryUser,
                                    .ShortText = My.Resources.Resources.MSG_MinPresentCountLimit,
                                .LongText = My.Resources.Resources.MSG_MinPresentCountLimit & String.Format(My.Resources.Resources.MSG_MinPresentCountLimitDetails, ou.Name, ou.MinPresentPersons),
                                    .ActionType = AType.Warning,
                                    .dontAskTyp = ActionMessageTyp.MindestAnzahlVerfuegbareErreicht})

                            creationWarningLevel = creationWarningLevel Or EntryCreationWarningLevel.WarningOnCreate

                        End If
                    End If

                    ' Moving by whole days keeps the loop finite, because EntryEnd is fixed.
                    startTag = startTag.AddDays(1)
                End While
            End If

        End If


        'search for exclusions
        Dim exclusions = GetExclusionUsers(entryUser.ID)
        ' Exclusion users are colleagues whose relevant entries in the same period are reported as
        ' conflicts with this entry.
        If exclusions.Count > 0 Then
            For Each exclusionUser In exclusions
                'get the entries of the exclusion user
                Dim userEntries = _
                        GetCalculationEntriesOfUser(exclusionUser,
                                                    calendarEntryTemplate.EntryStart,
                                                    calendarEntryTemplate.EntryEnd,
                                                    False, False, True)
                ' An entry counts only if its type has a positive ID and is exclusion-relevant,
                ' and its status carries a warning or error flag.
                Dim entries = userEntries.Where(Function(ce As CalendarEntry) ce.Type.ID > 0 AndAlso ce.Type.IsExclusionRelevant AndAlso (ce.Status.isKAction2Warning OrElse ce.Status.isKAction2Error))
                For Each exclusionEntry In entries
                    ' The global parameter is read again for each conflicting entry. "ERROR"
                    ' aborts the action, and any other value only warns.
                    Dim actionWarning = If(GetGlobalParameter("ABSENCE_EXCLUSION_ACTION", True) = "ERROR", EntryCreationWarningLevel.ActionAborted, EntryCreationWarningLevel.WarningOnCreate)
                    Dim msg = String.Format(My.Resources.Resources.MSG_AbsenceExclusion,
                                            exclusionUser.UserFullName,
                                exclusionEntry.Type.AbsName,
                                exclusionEntry.EntryStart.ToShortDateString,
                                exclusionEntry.EntryEnd.ToShortDateString)

                    InsertActionInfo(New ActionMessageEX With {
                        .AssociatedUser = exclusionUser,
                        .ShortText = String.Format(My.Resources.Resources.MSG_AbsenceExclusionShort, exclusionUser.UserFullName),
                        .LongText = msg,
                        .ActionType = ActionMessageEX.ATypeFromWarningLevel(actionWarning),
                        .dontAskTyp = ActionMessageTyp.Urlaubsausgleich})
                    ' The message's ActionType is derived from the same level that is ORed into
                    ' the result, so the two always match.
                    creationWarningLevel = creationWarningLevel Or actionWarning
                Next
            Next
        End If

        If calendarEntryTemplate.Type.IsAbsence Then
            ' TestForProjectException
            Dim projects As DateListCollection = GetUserProjects(entryUser)
            For Each proj As DateList In projects
                If proj.Dates.Any Then

                    ' The project span is taken from the first and last element of Dates. Lists
                    ' without dates are skipped by the Any test above.
                    Dim projStartDate = proj.Dates(0).DateValue
                    Dim projEndDate = proj.Dates(proj.Dates.Count - 1).DateValue

                    ' The overlap test includes both ends. An entry from the 10th to the 12th
                    ' collides with a project running from the 12th to the 20th.
                    If calendarEntryTemplate.EntryEnd >= projStartDate AndAlso calendarEntryTemplate.EntryStart <= projEndDate Then
                        Dim msg = String.Format(My.Resources.Resources.MSG_ProjectCollision,
                                        proj.DateListName, entryUser.FirstName & " " & entryUser.SurName,
                                        projStartDate.ToShortDateString, projEndDate.ToShortDateString)
                        InsertActionInfo(New ActionMessageEX With {
                        .AssociatedUser = entryUser,
                        .ShortText = String.Format(My.Resources.Resources.MSG_ProjectCollisionShort, proj.DateListName),
                        .LongText = msg,
                        .ActionType = AType.Warning,
                        .dontAskTyp = ActionMessageTyp.Abwesenheit_Projektkollision})

                        creationWarningLevel = creationWarningLevel Or EntryCreationWarningLevel.WarningOnCreate
                    End If

                End If
                
            Next
        End If
        Return creationWarningLevel
    End Function

    ''' <summary>
    ''' Convenience overload: it wraps the single user in a list, loads the entries of that user's
    ''' deputies for the entry's period and delegates to the overload below.
    ''' </summary>
    Public Function TestForDeputyCollisions(ByVal calEntry As CalendarEntry,
                                            ByVal entryUser As AbsenceUser) As EntryCreationWarningLevel

        Dim entryList As New List(Of AbsenceUser)
        entryList.Add(entryUser)
        Dim depEntryList As CalendarEntryList = GetCalendarEntriesOfDeputies(entryList, calEntry.EntryStart, calEntry.EntryEnd, True, False, False)
        Return TestForDeputyCollisions(calEntry, entryUser, depEntryList)
    End Function

    ''' <summary>
    ''' Checks existing entries of the entry user's deputies against the new absence. Each collision
    ''' queues one message and ORs the configured level into the result.
    ''' </summary>
    Public Function TestForDeputyCollisions(ByVal calEntry As CalendarEntry,
                                            ByVal entryUser As AbsenceUser,
                                            ByVal deputyEntryList As CalendarEntryList) As EntryCreationWarningLevel

        'testing is only necessary for Absence entries 
        If Not calEntry.Type.IsAbsence Then Return EntryCreationWarningLevel.NoAction

        Dim result As EntryCreationWarningLevel = EntryCreationWarningLevel.NoAction
        Dim warningIfDeputyEnaTrue As EntryCreationWarningLevel
        ' "ERROR" in DEPUTY_ENTRY_COLLISION_ACTION makes each collision abort the action. Any
        ' other value makes it a warning.
        If GetGlobalParameter("DEPUTY_ENTRY_COLLISION_ACTION", True) = "ERROR" Then
            warningIfDeputyEnaTrue = EntryCreationWarningLevel.ActionAborted
        Else
            warningIfDeputyEnaTrue = EntryCreationWarningLevel.WarningOnCreate
        End If

        ' A deputy entry counts only if it is neither cancelled nor disapproved, both types have
        ' priority above 2, the deputy's type is not presence-and-available, and collidesWith
        ' reports an overlap with the new entry.
        For Each depEntry In deputyEntryList
            'skip entries of types with prio smaller then 3 oder deleted entries
            If depEntry.ActualStatus <> "CANCELATION" AndAlso depEntry.ActualStatus <> "DISAPPROVAL" AndAlso calEntry.Type.prioritaet > 2 AndAlso depEntry.Type.prioritaet > 2 AndAlso Not depEntry.Type.IsPresenceAndVerfuegbar(False) AndAlso depEntry.collidesWith(calEntry, True) Then
                Dim msg = String.Format(My.Resources.Resources.MSG_DeputyCollision,
                                        depEntry.User.UserFullName,
                                        depEntry.EntryStart.ToShortDateString(),
                                        depEntry.EntryEnd.ToShortDateString())
                Dim act As New ActionMessageEX

                act.AssociatedUser = entryUser
                act.ShortText = String.Format(My.Resources.Resources.MSG_DeputyCollisionShort,
                                        depEntry.EntryStart.ToShortDateString(),
                                        depEntry.EntryEnd.ToShortDateString())
                act.LongText = msg
                If warningIfDeputyEnaTrue = EntryCreationWarningLevel.ActionAborted Then
                    act.ActionType = AType.Error
                Else
                    act.ActionType = AType.Warning
                End If

                act.dontAskTyp = ActionMessageTyp.AbwesenheitStellCollision

                InsertActionInfo(act)

                ' The level does not depend on how many collisions occur, so several collisions
                ' give the same result as one.
                result = result Or warningIfDeputyEnaTrue
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Checks the deputies named on the entry itself, not the user's configured deputies. Collision
    ''' messages are tied to the first deputy (calEntry.Deputy).
    ''' </summary>
    Public Function TestForDeputyCollisionsRG(ByVal calEntry As CalendarEntry) As EntryCreationWarningLevel
        Dim result As EntryCreationWarningLevel = EntryCreationWarningLevel.NoAction

        'loop over all deputys in the calendarentry

        Dim entryUser = calEntry.Deputy

        'loop onver all deputies 
        Dim deputies As New List(Of AbsenceUser)
        Dim warningIfDeputyEnaTrue As EntryCreationWarningLevel
        ' Deputies are taken in order, Deputy to Deputy5. The nesting stops at the first slot that
        ' is Nothing or has an ID of 0 or less, so later slots after a gap are not collected.
        If calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID > 0 Then
            deputies.Add(calEntry.Deputy)
            If calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID > 0 Then
                deputies.Add(calEntry.Deputy2)
                If calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID > 0 Then
                    deputies.Add(calEntry.Deputy3)
                    If calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID > 0 Then
                        deputies.Add(calEntry.Deputy4)
                        If calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID > 0 Then
                            deputies.Add(calEntry.Deputy5)
                        End If
                    End If
                End If
            End If
        End If
        Dim sdepList As New CalendarEntryList
        ' The deputies' entries are fetched only for the new entry's period, which is the only
        ' date limit in this method. Unlike the other overload, there is no collidesWith call.
        sdepList.AddRange(GetCalendarEntriesOfUsers(deputies, calEntry.EntryStart, calEntry.EntryEnd, False, True, True, False, False))
        If GetGlobalParameter("DEPUTY_ENTRY_COLLISION_ACTION", True) = "ERROR" Then
            warningIfDeputyEnaTrue = EntryCreationWarningLevel.ActionAborted
        Else
            warningIfDeputyEnaTrue = EntryCreationWarningLevel.WarningOnCreate
        End If

        ' Counted entries must be non-deleted and not in status "CREATE", and both types must have
        ' priority above 2 and must not be presence-and-available.
        For Each depEntry In sdepList
            'skip entries of types with prio smaller then 3 oder deleted entries
            If Not depEntry.IsDeleted AndAlso depEntry.ActualStatus <> "CREATE" AndAlso calEntry.Type.prioritaet > 2 AndAlso depEntry.Type.prioritaet > 2 AndAlso Not depEntry.Type.IsPresenceAndVerfuegbar(False) Then
                Dim msg = String.Format(My.Resources.Resources.MSG_DeputyCollision,
                                        depEntry.User.UserFullName,
                                        depEntry.EntryStart.ToShortDateString(),
                                        depEntry.EntryEnd.ToShortDateString())
                Dim act As New ActionMessageEX

                act.AssociatedUser = entryUser
                act.ShortText = String.Format(My.Resources.Resources.MSG_DeputyCollisionShort,
                                        depEntry.EntryStart.ToShortDateString(),
                                        depEntry.EntryEnd.ToShortDateString())
                act.LongText = msg
                If warningIfDeputyEnaTrue = EntryCreationWarningLevel.ActionAborted Then
                    act.ActionType = AType.Error
                Else
                    act.ActionType = AType.Warning
                End If

                act.dontAskTyp = ActionMessageTyp.AbwesenheitStellCollision

                InsertActionInfo(act)

                result = result Or warningIfDeputyEnaTrue
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' A locked start or end year aborts the action at once. Otherwise the result depends on
    ''' whether the helper's returned request list has any items.
    ''' </summary>
    Public Function TestSkillAttendance(ByVal entry As CalendarEntry) As EntryCreationWarningLevel
        ' Both years are checked, so an entry spanning New Year aborts if either year is locked.
        If IsLockedYear(entry.EntryStart.Year) Or IsLockedYear(entry.EntryEnd.Year) Then
            Dim msgYearLocked = My.Resources.Resources.MSG_Year_Locked
            Dim msgError = My.Resources.Resources.MSG_Error
            Return EntryCreationWarningLevel.ActionAborted

        Else
            Dim exceeding As Boolean = False
            Dim calendarEntriesList = createUsersCalendarEntryList(entry, entry.User, exceeding)
            ' An empty or Nothing list gives NoAction. Any skill warnings queued by the helper
            ' stay in the action info either way.
            If calendarEntriesList Is Nothing Or calendarEntriesList.Count = 0 Then
                Return EntryCreationWarningLevel.NoAction

            End If

            Return EntryCreationWarningLevel.WarningOnCreate

        End If

    End Function

    ''' <summary>
    ''' With the Schichten module licensed, this builds the users' date-range associations. For
    ''' absence types it then runs the day-by-day skill test, which queues its own warnings.
    ''' Whatever branch is taken, it returns a new empty request list.
    ''' </summary>
    Private Function createUsersCalendarEntryList(ByVal calendarEntryTemplate As CalendarEntry, ByVal user As AbsenceUser, Optional ByRef exceeding As Boolean = False) As List(Of CalendarEntryCreationRequest)
        Dim usersLst As New List(Of AbsenceUser)
        usersLst.Add(user)

        Dim depEntryList As CalendarEntryList = GetCalendarEntriesOfDeputies(usersLst, calendarEntryTemplate.EntryStart, calendarEntryTemplate.EntryEnd, True, False, False)
        Dim NewEntryLst As New List(Of CalendarEntryCreationRequest)


        ' Skill attendance is evaluated only when the active licence has the Schichten module
        ' enabled.
        If Utils.Licence.LicensManager.ActiveLicense.IsModulAktiviert(Utils.Licence.ModulList.Schichten) Then
            Dim userDateRangesAssociations As UserEntriesTimespans = CreateDateRangeUserAssociations(usersLst, calendarEntryTemplate)

            ' Check for Skill attendance
            If calendarEntryTemplate.Type.IsAbsence Then

                Dim lostSkills As New List(Of Skill)

                TestSkillAttendanceOnDatesRG(calendarEntryTemplate.EntryStart, calendarEntryTemplate.EntryEnd, userDateRangesAssociations.Associations, lostSkills)

            End If
        End If

        Return New List(Of CalendarEntryCreationRequest)

    End Function

    ''' <summary>
    ''' Checks, for each active skill, whether enough skilled people remain on each day from
    ''' startDate to endDate. Every short skill is appended to the ByRef list, which must already
    ''' exist. Returns True only if no active skill is short on any day.
    ''' </summary>
    Public Function TestSkillAttendanceOnDatesRG(ByVal startDate As Date, ByVal endDate As DateTime, ByVal userExclusionsTimespans As Dictionary(Of ULong, List(Of Tuple(Of DateTime, DateTime))), ByRef skills As List(Of Skill)) As Boolean

        Dim isSufficient As Boolean = True
        'User skill availability
        Dim allSkills As List(Of Skill) = GetSkills().FindAll(Function(sk As Skill) sk.Active)

        For Each currentSkill In allSkills

            Dim skillAttendanceCount As Dictionary(Of DateTime, Integer) = New Dictionary(Of DateTime, Integer)

            Dim skillDistribution = GetSkillDistribution(currentSkill)
            Dim presentSkillCount As Integer = 0

            Dim datum As Date = startDate

            ' Skills that no user holds with a positive value are skipped entirely, so they never
            ' count as short.
            If skillDistribution.Exists(Function(pair As KeyValuePair(Of UserManagement.User, Integer)) pair.Value > 0) Then

                'Iterate over all dates between Start- and Enddate
                While datum.Date <= endDate.Date

                    'Returns the Skilled members of the specified user
                    Dim usersSkillDistribution = skillDistribution.FindAll(Function(pair As KeyValuePair(Of UserManagement.User, Integer)) pair.Value > 0 AndAlso CheckTimespanOverlapWithUserList(pair.Key, datum, datum, userExclusionsTimespans))

                    ' The day's presence is the sum of the values of skilled users who pass
                    ' CheckTimespanOverlapWithUserList for that day. For example, two users with
                    ' value 1 each give 2.
                    presentSkillCount = usersSkillDistribution.Sum(Function(pair As KeyValuePair(Of UserManagement.User, Integer)) pair.Value)

                    ' Only days below the skill's Availability are recorded. With Availability 3
                    ' and a sum of 2, that day is stored with count 2. Each date occurs once, so
                    ' Add never meets a duplicate key.
                    If presentSkillCount < currentSkill.Availability Then
                        skillAttendanceCount.Add(datum, presentSkillCount)
                    End If

                    datum = datum.AddDays(1)

                End While

            End If

            ' A single message covers all short days of one skill, instead of one message per day.
            If skillAttendanceCount.Count > 0 Then
                Dim msg = New ActionMessageEX
                Dim ShortText As String = ""

                ' Skills whose category ID is 0 are shown by name alone. Otherwise the text is
                ' "Category - Skill".
                If currentSkill.Category.ID = 0 Then
                    ShortText = currentSkill.Name

                Else
                    ShortText = currentSkill.Category.Name + " - " + currentSkill.Name
                End If

                ' The ByRef list lets callers see which skills were short, not only the combined
                ' Boolean.
                skills.Add(currentSkill)

                msg.AssociatedUser = LoggedUser
                msg.ShortText = String.Format(My.Resources.Resources.MSG_Insufficient_Skill_Presence_Short, ShortText)
                ' The long text is the short text followed by one "date : count" line per short
                ' day.
                msg.LongText = String.Format(My.Resources.Resources.MSG_Insufficient_Skill_Presence_Short, ShortText) &
                    vbNewLine & String.Join(vbNewLine, skillAttendanceCount.Select(Function(kv) kv.Key & " : " & kv.Value))

                msg.ActionType = AType.Warning

                InsertActionInfo(msg)


                isSufficient = False

            End If

        Next

        ' isSufficient is only ever set to False, so one short skill is enough to make the result
        ' False.
        Return isSufficient

    End Function

    ''' <summary>
    ''' The shift module counts as active only when the SHIFT_MODULE global parameter is exactly
    ''' "1".
    ''' </summary>
    Public Function IsSchichtenModulAktiv() As Boolean
        Return GetGlobalParameter("SHIFT_MODULE", True) = "1"
    End Function

End Class
