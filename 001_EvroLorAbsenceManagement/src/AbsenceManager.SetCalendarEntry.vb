' Saves a change to an absence calendar entry, such as a create, approval, deputy decision or
' cancellation request, and then refreshes everything that depends on it. SetCalendarEntry first
' rejects no-op or duplicate approvals and asks CheckCalendarEntryAction for permission. It then
' updates the five deputy status slots, stores the entry through a stored procedure, and updates
' custom fields, day data, vacation years, carried leave, sync state and the entry cache. Last, it
' sends change mails, refreshes the error settings and queues an out-of-office sync job. The
' smaller methods resend a mail, evict a cached entry, shorten error-setting end dates and
' schedule that sync job.
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.SqlClient
Imports System.Threading
Imports Zeiterfassung.DataAccess

Partial Public Class AbsenceManager


#Region "Funktionen/Sub's"

    ''' <summary>
    ''' eintrag ändern
    ''' </summary>
    ''' <param name="calEntry">eintrag</param>
    ''' <param name="calEntryChange">change type</param>
    ''' <param name="withMsgBox">soll msgbox aufgerufen werden</param>
    ''' <param name="message">message string</param>
    ''' <param name="exceeds">wenn der Eintrag mehr als x Approve hat</param>
    ''' <param name="mailChange">Bei dem Aufruf M code kann eine zu sendende Mail von ausen eingeschossen werden</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCalendarEntry(calEntry As Utils.CalendarEntry, calEntryChange As String, Optional ByVal withMsgBox As Boolean = True,
                                       Optional ByRef message As String = "", Optional exceeds As Boolean = False, Optional mailChange As String = "",
                                       Optional userFieldValues As Dictionary(Of CustomField, String) = Nothing, Optional isUserRecalculation As Boolean = False,
                                       Optional isAlwaysAllowed As Boolean = False, Optional firstEntry As Utils.CalendarEntry = Nothing, Optional sendMails As Boolean = True) As ULong
        ' Letters are appended to localTrace as the save advances, so the error logs in both catch
        ' blocks show the last step reached.
        Dim localTrace As String = "A."
        Dim result As ULong = 0
        Thread.Sleep(50) 'Warten wegen lokalem Cache
        ' The stored copy is reloaded only for the duplicate-approval check below; every other
        ' step works on the caller's calEntry.
        Dim entry As Utils.CalendarEntry = Me.GetCalendarEntryByID(calEntry.ID, True)
        ' The status from before the change is kept here, because later steps compare against it
        ' and SetChangeMail receives it as the previous status.
        Dim actualStatus As String = calEntry.ActualStatus
        ' This is a no-op guard: an existing entry already in the requested status returns its own
        ' ID without saving. For example, entry 42 in APPROVAL asked for APPROVAL returns 42,
        ' while a CHANGE request is always saved.
        If calEntry.ID > 0 AndAlso actualStatus = calEntryChange AndAlso Not calEntryChange = "CHANGE" Then
            Return calEntry.ID
        End If

        ' Only a logged-in user (ID not 0) is checked for approving the same open entry twice.
        If Not LoggedUser.ID = 0 Then
            If calEntryChange = "APPROVAL" OrElse calEntryChange = "PARTIALAPPROVAL" Then
                If Not calEntry.IsCompleted AndAlso entry.HasPartialApprovalBy(LoggedUser) Then
                    ' The message uses a "code:text" form. Return Nothing in a ULong function
                    ' yields 0, the same value a failed save gives.
                    If message IsNot Nothing Then message = "-9:Already approved."
                    If withMsgBox Then
                        MsgBox(My.Resources.MSG_AlreadyApproved, MsgBoxStyle.Exclamation)
                    End If
                    Return Nothing
                End If
            End If
        End If
        ' The approval count is recalculated before CheckCalendarEntryAction, so the check sees
        ' the count this change would produce; completed entries keep their count.
        If Not calEntry.IsCompleted Then
            calEntry.ApproveCount = GetNewApprovalCountForEntry(calEntry, calEntryChange)
        End If
        Dim pendingCheckOK As Boolean = False
        ' A veto from the check ends the call with 0 before anything is written.
        If Not CheckCalendarEntryAction(calEntry, calEntryChange, withMsgBox, message, pendingCheckOK, isAlwaysAllowed) Then
            Return Nothing
        End If
        ' Deputy slots are not touched when creating or recalculating an entry.
        If Not calEntryChange = "CREATE" And Not calEntryChange = "RECALCULATION" Then
            If calEntryChange = "APPROVAL" Then
                ' A full approval marks every assigned deputy slot (ID above 0) as approved,
                ' whoever the deputy is.
                If calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID > 0 Then
                    SetDeputyStatus(calEntry.ID, "status1", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID > 0 Then
                    SetDeputyStatus(calEntry.ID, "status2", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID > 0 Then
                    SetDeputyStatus(calEntry.ID, "status3", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID > 0 Then
                    SetDeputyStatus(calEntry.ID, "status4", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID > 0 Then
                    SetDeputyStatus(calEntry.ID, "status5", Utils.DeputyStatus.Approved)
                End If
            End If
            ' A deputy approval marks only the slots held by the logged-in user; one user in
            ' several slots updates each of them.
            If calEntryChange = "DEPUTYAPPROVAL" Then
                If calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status1", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status2", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status3", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status4", Utils.DeputyStatus.Approved)
                End If
                If calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status5", Utils.DeputyStatus.Approved)
                End If
                ' While another deputy has not yet approved, the method returns the ID here
                ' without saving the entry, so it stays as it was until the last deputy approves.
                If Not IsDeputyApproved(calEntry.ID) Then
                    Return calEntry.ID
                End If
            End If
            ' A deputy disapproval marks the user's slots and, unlike approval, carries on, so the
            ' entry itself is saved with the new status.
            If calEntryChange = "DEPUTYDISAPPROVAL" Then
                If calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status1", Utils.DeputyStatus.Disapproved)
                End If
                If calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status2", Utils.DeputyStatus.Disapproved)
                End If
                If calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status3", Utils.DeputyStatus.Disapproved)
                End If
                If calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status4", Utils.DeputyStatus.Disapproved)
                End If
                If calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status5", Utils.DeputyStatus.Disapproved)
                End If
            End If

            ' This tests the status from before this change, captured before any update. Any
            ' pending deputy cancellation request is turned back into an approval, except in a
            ' slot the logged-in user has just disapproved.
            If actualStatus = "CANCELAPPLICATION" Then
                If calEntry.deputyStatus1 = Utils.DeputyStatus.Cancelationrequest AndAlso Not (calEntryChange = "DEPUTYDISAPPROVAL" AndAlso calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID = LoggedUser.ID) Then SetDeputyStatus(calEntry.ID, "status1", Utils.DeputyStatus.Approved)
                If calEntry.deputyStatus2 = Utils.DeputyStatus.Cancelationrequest AndAlso Not (calEntryChange = "DEPUTYDISAPPROVAL" AndAlso calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID = LoggedUser.ID) Then SetDeputyStatus(calEntry.ID, "status2", Utils.DeputyStatus.Approved)
                If calEntry.deputyStatus3 = Utils.DeputyStatus.Cancelationrequest AndAlso Not (calEntryChange = "DEPUTYDISAPPROVAL" AndAlso calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID = LoggedUser.ID) Then SetDeputyStatus(calEntry.ID, "status3", Utils.DeputyStatus.Approved)
                If calEntry.deputyStatus4 = Utils.DeputyStatus.Cancelationrequest AndAlso Not (calEntryChange = "DEPUTYDISAPPROVAL" AndAlso calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID = LoggedUser.ID) Then SetDeputyStatus(calEntry.ID, "status4", Utils.DeputyStatus.Approved)
                If calEntry.deputyStatus5 = Utils.DeputyStatus.Cancelationrequest AndAlso Not (calEntryChange = "DEPUTYDISAPPROVAL" AndAlso calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID = LoggedUser.ID) Then SetDeputyStatus(calEntry.ID, "status5", Utils.DeputyStatus.Approved)
            End If
            'Löschanfrage abbrechen
            If calEntryChange = "CANCELAPPLICATION" AndAlso Not actualStatus = "DELETION" AndAlso Not actualStatus = "CANCELATION" AndAlso
                Not actualStatus = "CANCELAPPROVAL" AndAlso Not actualStatus = "DISAPPROVAL" AndAlso Not actualStatus = "DEPUTYDISAPPROVAL" AndAlso
                calEntry.isDeputyAndStatus(LoggedUser.ID, Utils.DeputyStatus.Approved) Then
                ' A deputy who had approved asks for cancellation. This is only allowed when the
                ' previous status was not already a deletion, cancellation or disapproval, and it
                ' marks each slot the user holds.
                If calEntry.Deputy IsNot Nothing AndAlso calEntry.Deputy.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status1", Utils.DeputyStatus.Cancelationrequest)
                End If
                If calEntry.Deputy2 IsNot Nothing AndAlso calEntry.Deputy2.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status2", Utils.DeputyStatus.Cancelationrequest)
                End If
                If calEntry.Deputy3 IsNot Nothing AndAlso calEntry.Deputy3.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status3", Utils.DeputyStatus.Cancelationrequest)
                End If
                If calEntry.Deputy4 IsNot Nothing AndAlso calEntry.Deputy4.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status4", Utils.DeputyStatus.Cancelationrequest)
                End If
                If calEntry.Deputy5 IsNot Nothing AndAlso calEntry.Deputy5.ID = LoggedUser.ID Then
                    SetDeputyStatus(calEntry.ID, "status5", Utils.DeputyStatus.Cancelationrequest)
                End If
            End If
        End If

        'Speichern des Eintages
        '-----------------------
        '-----------------------

        If Not calEntry.Type.IsOvertime Then
            ' Most non-overtime entries are cut to whole days, so a start at 08:30 becomes 00:00
            ' of the same day. Times are kept only when the type is both IsZeAbsenceDays and
            ' IstOverTimeCustom.
            If Not calEntry.Type.IsZeAbsenceDays OrElse Not calEntry.IstOverTimeCustom Then
                calEntry.EntryStart = calEntry.EntryStart.Date
                calEntry.EntryEnd = calEntry.EntryEnd.Date
            End If
        End If

        ' sucess becomes False if either save block throws. The deputy save, the mails and the
        ' sync job depend on it, but the error-settings refresh runs anyway.
        Dim sucess As Boolean = True

        Try
            localTrace &= "B."
            ' The comment text is escaped for single quotes before it reaches the stored
            ' procedure. The ID it returns is both reloaded below and returned by this method.
            result = Utils.Data.BL.StoredProceduresManager.SetCalendarEntry(Me.LoggedUser.ID, calEntry, calEntryChange, EscapeSingleQuotes(calEntry.Comment))
            localTrace &= "C."
            ' A calendar sync object is flagged for the entry's owner, not for the logged-in user.
            Utils.Data.BL.SyncManager.UpdateSyncObject(New Utils.SyncObject() With {.SyncTyp = Utils.SyncTypEnum.Event_Calendar, .UserId = calEntry.User.ID}, LoggedUser.ID)
        Catch ex As Exception
            ' The failure is logged but not rethrown, so the later steps still run and result can
            ' stay 0.
            Utils.Data.BL.AppLogManager.Error(ex, $"ERROR bei Speichern des Entrys, ID:{calEntry.ID}; LocalTrace:{localTrace}", Utils.LogAppModul.General)
            sucess = False
        End Try

        Try
            If result > 0 Then
                ' Only the newest change record of the saved entry is copied onto calEntry, so the
                ' caller's object shows the history line this save wrote.
                Thread.Sleep(50)
                Dim newCalEntry As Utils.CalendarEntry = Me.GetCalendarEntryByID(result, True)
                If newCalEntry.ChangeEntries.Count > 0 Then
                    calEntry.ChangeEntries.Add(newCalEntry.ChangeEntries(newCalEntry.ChangeEntries.Count - 1))
                End If
            End If
            localTrace &= "D."

            ' Custom field values are stored after the entry itself, one call per key.
            If Not userFieldValues Is Nothing Then
                For Each kvp As KeyValuePair(Of CustomField, String) In userFieldValues
                    SetCustomFieldByEntryID(calEntry, kvp.Key, kvp.Value, True)
                Next
            End If

            localTrace &= "E."

            ' calEntry.ID is tested after the save; when it is 0, only the "created" log line is
            ' written and the connected-days and day updates are skipped.
            If Not calEntry.ID = 0 Then
                EntriesDB.ChangeEntryZusammenhaengendeTageInfos(calEntry, _connection, True)
                localTrace &= "F."
                SetCalendarEntryDays(calEntry, calEntryChange, True)
                localTrace &= "G."
                ' Calls with isAlwaysAllowed write no info log.
                If Not isAlwaysAllowed Then Utils.Data.BL.AppLogManager.Info($"CalendarEntry, entry changed, ID({result}), UserId({calEntry.User.ID}), startDate({calEntry.EntryStart.ToShortDateString}), endDate({calEntry.EntryEnd.ToShortDateString}), Typ({calEntry.Type.AbsName}), Status({calEntry.ActualStatus}), first deputyId({calEntry.Deputy?.ID}))", Utils.LogAppModul.General)
            Else
                If Not isAlwaysAllowed Then Utils.Data.BL.AppLogManager.Info($"CalendarEntry, entry created, ID({result}), UserId({calEntry.User.ID}), startDate({calEntry.EntryStart.ToShortDateString}), endDate({calEntry.EntryEnd.ToShortDateString}), Typ({calEntry.Type.AbsName}), Status({calEntry.ActualStatus}), first deputyId({calEntry.Deputy?.ID}))", Utils.LogAppModul.General)
            End If

            ' A user recalculation skips this step. Otherwise the vacation years spanned by the
            ' entry are ensured, and carried leave is updated for the year after the start year,
            ' so an entry starting in year Y updates carry-over into Y+1.
            If Not isUserRecalculation Then
                localTrace &= "H."
                EnsureVacationYearsForUser(calEntry.User, calEntry.EntryStart.Year, calEntry.EntryEnd.Year)
                localTrace &= "I."
                UpdateCarriedLeaveForUser(calEntry.User, calEntry.EntryStart.Year + 1)
            End If

            localTrace &= "L."

            ' A recalculation leaves the sync status and change GUID unchanged. Other changes also
            ' drop the entry from _calEntryCache, so later lookups by ID do not return the old
            ' copy.
            If Not calEntryChange = "RECALCULATION" Then
                localTrace &= "J."
                SetCalendarEntrySyncStatus(calEntry, False, True)

                localTrace &= "K."

                SetChangeGuid(calEntry, True)

                If _calEntryCache.ContainsKey(calEntry.ID) Then _calEntryCache.Remove(calEntry.ID)

            End If
        Catch ex As Exception
            ' The trace letters are not alphabetical (L comes before J and K). A trace ending in
            ' "F." means the failure happened inside SetCalendarEntryDays.
            Utils.Data.BL.AppLogManager.Error(ex, $"ERROR bei Speichern(2) des Entrys, ID:{calEntry.ID}; LocalTrace:{localTrace}", Utils.LogAppModul.General)
            sucess = False
        End Try


        '-------------
        'Mail & Status
        '--------------
        If Not calEntryChange = "RECALCULATION" Then

            ' Other deputies are saved only for changes to an existing entry, and only after a
            ' successful save.
            If Not calEntryChange = "CREATE" Then
                If sucess Then Utils.Data.BL.CalendarEntryManager.SaveOtherDeputys(calEntry)
            End If

            If Not calEntryChange = "CREATE" Then
                If sucess Then
                    If sendMails Then 'Zum schalten der Mails in M-Code
                        ' An entry in a series (SerialID not 0) gets a mail only when the global
                        ' parameter SERIEN_ENTRY_NO_NOTIF is "0".
                        If calEntry.SerialID = 0 OrElse GetGlobalParameter("SERIEN_ENTRY_NO_NOTIF", True) = "0" Then
                            ' A non-empty mailChange replaces the change type used for the mail,
                            ' while the stored change stays calEntryChange.
                            If String.IsNullOrEmpty(mailChange) Then
                                SetChangeMail(calEntry, calEntryChange, exceeds, actualStatus, firstEntry)
                            Else
                                SetChangeMail(calEntry, mailChange, exceeds, actualStatus, firstEntry)
                            End If
                        End If
                    End If
                End If
            End If
            'Fehlerliste soll beim löschen eines Eintages aktuallisiert werden
            RefreshErrorSettingsMitCalendarEntry(calEntry)
            ' The out-of-office sync job is queued only after a successful change to an existing
            ' entry, never on create or recalculation.
            If Not calEntryChange = "CREATE" Then
                If sucess Then
                    SetSyncServiceJob(calEntry)
                End If
            End If
        End If

        ' The result is 0 when the stored procedure threw, or when it returned 0.
        Return result

    End Function

    ''' <summary>
    ''' The mail is rebuilt from the stored entry, with its current status as the change type, an
    ''' empty previous status and no first entry.
    ''' </summary>
    Public Sub MailNochmalSenden(entryId As ULong)
        Dim entry As Utils.CalendarEntry = GetCalendarEntryByID(entryId, True)
        SetChangeMail(entry, entry.ActualStatus, False, "", Nothing)
    End Sub

    ''' <summary>
    ''' Lets other code evict one entry so its next lookup is not served from the cache.
    ''' </summary>
    Public Sub CalEntryCache_removeId(calEntryId As ULong)
        If _calEntryCache.ContainsKey(calEntryId) Then _calEntryCache.Remove(calEntryId)
    End Sub

    ''' <summary>
    ''' Enddatum der TimeTableErrorSettings um einen Monat reduzieren
    ''' </summary>
    Public Sub UpdateErrorSettings()
        Dim list = TimeTableErrorSettingsManager.GetList(False)
        ' A failed load gives Nothing; then there is nothing to shorten.
        If list Is Nothing Then Exit Sub
        For Each entry In list
            ' End dates in the year 1900 are left unchanged. Others move back one month, and
            ' AddMonths clamps the day, so day 31 before a 30-day month becomes day 30.
            If entry.EndDate.Year <> 1900 Then
                entry.EndDate = entry.EndDate.AddMonths(-1)
                ' Each shortened setting is saved on its own, so a failure partway leaves the
                ' earlier ones already changed.
                TimeTableErrorSettingsManager.Save(entry)
            End If
        Next
    End Sub

    Public Sub SetSyncServiceJob(entry As Utils.CalendarEntry)

        ' A one-time job is built for the entry's owner. IntervalDaten must come before NextTermin
        ' in this initializer, because NextTermin is computed from it.
        Dim job = New Utils.SyncService.SyncServiceJob With {
            .UserId = entry.User.ID,
            .Name = "OutOfOfficeOneMitarbeiter",
            .JobTyp = Utils.SyncService.SyncServiceJobs.SetOutOfOfficeOfMitarbeiter,
            .IntervalDaten = New Utils.IntervalObject With {
                .Interval = Utils.SyncService.Interval.OneTime
            },
            .ContextTyp = 2,
            .NextTermin = .IntervalDaten.GetNexttermin(False),
            .Status = Utils.SyncService.JobStatus.Auto
        }

        ' The job is stored under the logged-in user's ID.
        Utils.Data.BL.SyncManager.AddUpdateJob(job, Me.LoggedUser.ID)

    End Sub

    'Fehlerliste soll beim löschen eines Eintages aktuallisiert werden
    Public Sub RefreshErrorSettingsMitCalendarEntry(entry As Utils.CalendarEntry)

        ' A refresh is needed only for absence types that are not pending and whose current status
        ' is not CREATE; every other entry returns without saving.
        Dim resultIstZuBerechnen As Boolean = If(Not entry.ActualStatus = "CREATE" AndAlso entry.Type.IsAbsence AndAlso
                                                 Not entry.IsPending,
                                                 True, False)
        If Not resultIstZuBerechnen Then Exit Sub

        TimeTableErrorSettingsManager.Save(entry)

    End Sub

#End Region 'Funktionen/Sub's


End Class
