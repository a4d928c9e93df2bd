Imports System.Data.SqlClient

Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports EvroLor.Utils.Data
Imports Zeiterfassung.DataAccess
Imports EvroLor.Utils
Imports EvroLor.Kommunikation
Imports EvroLor.Utils.Export
Imports EvroLor.UserManagement
Imports EvroLor.Utils.Comm
Imports System.Timers
Imports Zeiterfassung.DataAccess.Connections.SMO
Imports System.Net.Security
Imports System.Security.Permissions

Partial Public Class AbsenceManager

    ''' <summary>
    ''' Liefert true, wenn der User an diesem Tag nicht verfügbar bist
    ''' Ob ausserbetrieblich des jeweiligen Eintrages (Mo-Fr)ist ob anwesend wird hier im Gegensatz zur Funktion UserIsPresenceAndVerfuegbar nicht berücksichiciger
    ''' </summary>
    ''' <param name="u">User Object</param>
    ''' <param name="searchDate">Datum der Abfrage</param>
    ''' <param name="ignoreWorkdays">Wenn der Benutzer die Betriebswoche ändern kann, dann würde sie hier verwendet werden. 
    ''' Da nur eine definierte Betriebswoche pro Benutzer möglich ist kann dieser Parameter weggelassen werden</param>
    ''' <returns>Ein Boolescher Wert ob True, nicht vorhanden ist, oder im Falle einer halben Abwesenheit über Mittag
    ''' Es wird differenziert zwischen Vormittag und Nachmittag.
    ''' Ist der Mitarbeiter am Vormittag abwesend und der Nachmittag verfügbar wird False als Ergebnis geliefert
    ''' </returns>
    Public Function UserIsAbsent(u As AbsenceUser, searchDate As DateTime, Optional ignoreWorkdays As Boolean = False, Optional ignoreVerfuegbar As Boolean = True) As Boolean
        ' Days outside the employment period count as absent before any calendar or holiday
        ' lookup.
        If Not u.CheckEmployment(searchDate) Then
            Return True
        End If

        Dim morning As Boolean = False
        Dim morningVerfuegbar As Boolean = False
        Dim afternoon As Boolean = False
        Dim afternoonVerfuegbar As Boolean = False

        ' User Calendar Loop
        For Each cal As CalendarEntry In GetCalculationEntriesOfUser(u, searchDate, searchDate.AddDays(1).AddSeconds(-1), False, False, True).Where(Function(ce) ce.IsCompleted) '--5190--
            If cal.IsCompleted Then
                'Auf morning und afternoon checken da sonst die Stunden nicht gefüllt sind 
                If (cal.IsFirstDayAfternoon) Then
                    'Verfügbar als AbWesend prüfenn wenn Zeitvorgabe
                    afternoon = afternoon OrElse Not cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)
                    afternoonVerfuegbar = afternoonVerfuegbar OrElse cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)
                ElseIf cal.IsLastDayMorning() Then
                    morning = morning OrElse Not cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)
                    morningVerfuegbar = morningVerfuegbar OrElse cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)
                Else
                    morning = morning OrElse Not cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)
                    afternoon = afternoon OrElse Not cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)

                    morningVerfuegbar = morningVerfuegbar OrElse cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)
                    afternoonVerfuegbar = afternoonVerfuegbar OrElse cal.Type.IsPresenceAndVerfuegbar(ignoreVerfuegbar)
                End If
            End If
        Next

        ' A holiday returns True before any entry is weighed, even when an available-type entry
        ' covers the day.
        If GetHolidayListOfUser(u).Any(Function(hd) hd.CalendarDateID = searchDate.Date) Then
            Return True
        ElseIf (morning) AndAlso (afternoon) Then
            Return True
        ElseIf (morningVerfuegbar AndAlso Not morning) OrElse (afternoonVerfuegbar AndAlso Not afternoon) Then
            Return False
        ElseIf Not ignoreWorkdays Then
            If IsWorkDay(u.ID, searchDate) Then
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Liefert 0 wenn der User an diesem Tag nicht da bist und 1 wenn er morgens da bist, 2 wenn er Nachmittag da ist 3 wenn er den ganzen Tag da ist, sonst nichts
    ''' Ob ausserbetrieblich oder nicht wird jedoch aus der Berechnung ausgeschlossen und immer als anwesend betrachtet
    ''' </summary>
    ''' <param name="u">User Object </param>
    ''' <param name="searchDate">Datum der Abfrage</param>
    ''' <returns>0,1,2,3 oder Nichts</returns>
    Public Function UserOOFPresenteTime(u As AbsenceUser, searchDate As Date) As Integer
        If Not u.CheckEmployment(searchDate) Then
            Return 0
        End If
        ' Nothing means no entry or holiday touched that half. True means present, because the
        ' entry type sends no out-of-office mail. False means absent.
        Dim morning As Boolean? = Nothing
        Dim afternoon As Boolean? = Nothing

        Dim daytime As String = Nothing
        ' User Calendar Loop
        For Each cal As CalendarEntry In GetCalendarEntriesOfUser(u.ID, searchDate, searchDate.AddDays(1).AddSeconds(-1), True, True, False, False) _
            .Where(Function(cd) cd.Type.IsAn_AbWesenEntry)

            If cal.IsCompleted Then
                daytime = cal.GetEntryDayTimeWitcCustom(searchDate)
                ' Only "MORNING", "AFTERNOON" and "ALL_DAY" are handled. Any other day part leaves
                ' both halves unchanged.
                If daytime = "MORNING" Then
                    If Not morning.HasValue Then
                        ' The first entry sets the half. Later entries are combined with OrElse,
                        ' so one entry type without OutOfOfficeMail keeps that half present.
                        morning = Not cal.Type.OutOfOfficeMail
                    Else
                        morning = morning OrElse Not cal.Type.OutOfOfficeMail
                    End If
                ElseIf daytime = "AFTERNOON" Then
                    If Not afternoon.HasValue Then
                        afternoon = Not cal.Type.OutOfOfficeMail
                    Else
                        afternoon = afternoon OrElse Not cal.Type.OutOfOfficeMail
                    End If
                ElseIf daytime = "ALL_DAY" Then
                    If Not morning.HasValue Then
                        morning = Not cal.Type.OutOfOfficeMail
                    Else
                        morning = morning OrElse Not cal.Type.OutOfOfficeMail
                    End If
                    If Not afternoon.HasValue Then
                        afternoon = Not cal.Type.OutOfOfficeMail
                    Else
                        afternoon = afternoon OrElse Not cal.Type.OutOfOfficeMail
                    End If
                End If

            End If
        Next

        Dim holiday As List(Of CalendarDate) = GetHolidayListOfUser(u).Where(Function(hd) hd.CalendarDateID = searchDate.Date).ToList()

        For Each entry In holiday
            ' A holiday only fills halves that no entry has set. A value of zero makes both halves
            ' absent. A value between zero and one makes only the afternoon absent. A value of one
            ' or more changes nothing.
            If entry.VacationSubtractionValue = Decimal.Zero Then
                If Not morning.HasValue Then morning = False
                If Not afternoon.HasValue Then afternoon = False
            ElseIf entry.VacationSubtractionValue < Decimal.One Then
                If Not afternoon.HasValue Then afternoon = False
            End If
        Next

        ' When no entry or holiday touched the day, the workday rule alone decides between
        ' WholeDay and Nothing.
        If Not morning.HasValue AndAlso Not afternoon.HasValue Then
            If IsWorkDay(u.ID, searchDate) Then
                Return TWelveHoursPresence.WholeDay
            Else
                Return TWelveHoursPresence.[Nothing]
            End If
        ElseIf (morning OrElse Not morning.HasValue) AndAlso (afternoon OrElse Not afternoon.HasValue) Then
            Return TWelveHoursPresence.WholeDay
        ElseIf morning OrElse Not morning.HasValue Then
            Return TWelveHoursPresence.Morning
        ElseIf afternoon OrElse Not afternoon.HasValue Then
            Return TWelveHoursPresence.Afternoon
        ElseIf Not morning AndAlso Not afternoon Then
            Return TWelveHoursPresence.[Nothing]
        End If

        ' Nothing as an Integer is 0, the same as TWelveHoursPresence.Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' WholeDay equals Morning plus Afternoon (1 + 2 = 3). Callers receive these values as plain
    ''' integers.
    ''' </summary>
    Private Enum TWelveHoursPresence As Integer
        [Nothing] = 0
        Morning = 1
        Afternoon = 2
        WholeDay = 3
    End Enum

    ''' <summary>
    ''' Liefert eine Boolean ob der User u zum Datum searchDate überhaupt anwesend ist. 
    ''' Somit ein True wenn er der Mitarbeiter kündigt und erst übermorgen geht.
    ''' Morgen abwesend ist. Dann macht es jawohl sinn, ihm trotzdem die Mail zu schicken.
    ''' </summary>
    ''' <param name="u">User Object</param>
    ''' <param name="searchDate">Datum der Abfrage</param>
    ''' <returns></returns>
    Public Function UserIsPresenceAndVerfuegbar(u As AbsenceUser, searchDate As DateTime) As Boolean
        If Not u.CheckEmployment(searchDate) Then
            Return False
        End If
        ' Both halves start present, and only entries can clear them.
        Dim morning As Boolean = True
        Dim afternoon As Boolean = True

        Dim requestedWeekDayList As New List(Of KeyValuePair(Of Date, Boolean))
        ' Walks forward from searchDate up to and including the first workday that is not a
        ' holiday. Example: a Saturday with Saturday and Sunday off and Monday a workday collects
        ' three days. The loop ends only when such a day is found.
        Dim lauftag As Date = searchDate
        Dim ruleIsWorkday As Boolean
        Do
            ruleIsWorkday = IsWorkDay(u.ID, lauftag)
            If ruleIsWorkday Then ruleIsWorkday = Not GetHolidayListOfUser(u).Any(Function(hd) hd.CalendarDateID = lauftag.Date)
            requestedWeekDayList.Add(New KeyValuePair(Of Date, Boolean)(lauftag, ruleIsWorkday))
            lauftag = lauftag.AddDays(1)
        Loop Until ruleIsWorkday

        ' The range ends Count - 1 days after searchDate, at the same time of day as searchDate.
        ' With three collected days it ends two days later.
        Dim loopEntries = GetCalculationEntriesOfUser(u, searchDate, searchDate.AddDays(requestedWeekDayList.Count - 1), False, False, True).Where(Function(ce) ce.IsCompleted)

        ' Entries across the whole range are combined with AndAlso. Any entry that is not
        ' available clears its half for good.
        For Each cal As CalendarEntry In loopEntries
            If cal.IsFirstDayAfternoon Then
                afternoon = (afternoon) AndAlso (cal.Type.IsPresenceAndVerfuegbar(False))
            ElseIf cal.IsLastDayMorning Then
                morning = (morning) AndAlso (cal.Type.IsPresenceAndVerfuegbar(False))
            Else
                morning = (morning) AndAlso (cal.Type.IsPresenceAndVerfuegbar(False))
                afternoon = (afternoon) AndAlso (cal.Type.IsPresenceAndVerfuegbar(False))
            End If
        Next
        ' True when at least one half stays present across the whole range, so a day with only the
        ' morning blocked still counts as available.
        Return (morning) OrElse (afternoon)
    End Function

    ''' <summary>
    ''' Liefert ein Datum, das User das erste mal an Arbeit zu erwarten ist, ausgehend von dem als lauftag angegebne Datum.
    ''' </summary>
    ''' <param name="usr"></param>
    ''' <param name="lauftag">Ausgangs-Datum der Suche</param>
    ''' <returns></returns>
    Public Function GetNextUserPresenceDay(usr As AbsenceUser, lauftag As Date, Optional OutOfOffice As Boolean = True) As Date
        ' The search stops at RetirementDate. Leaving employment and running past that date both
        ' return the same fixed far date.
        Do While lauftag <= usr.RetirementDate
            If Not usr.CheckEmployment(lauftag) Then
                Return New Date(2200, 1, 1)
            ElseIf Not UserIsAbsent(usr, lauftag, False, False) Then
                Return lauftag
            End If
            lauftag = lauftag.AddDays(1)
        Loop
        Return New Date(2200, 1, 1)
    End Function


    ''' <summary>
    ''' Liefert einen Beschreibungstext über einen Termin bzw einen Abwesenheitseintrag 
    ''' </summary>
    ''' <param name="cal">Kalendereintrag</param>
    ''' <returns>Einen Textblock als String</returns>
    Private Function GetEntryDetailsText(cal As CalendarEntry) As String
        ' Starts empty so the Catch can log whatever text was built and still return it.
        Dim details As String = String.Empty
        Dim fullinfo As Boolean
        Try
            ' Any value other than "0" turns on the personal number and remaining-leave lines.
            Dim fullInfoValue As String = GetGlobalParameter("SUITE_MAILVORLAGE_VOLL", True)
            If fullInfoValue <> "0" Then fullinfo = True Else fullinfo = False
            ' Overtime is read for whole calendar years. An entry spanning New Year reads both
            ' years.
            Dim oTiming As CalendarEntryList = GetOvertimeEntriesOfUser(cal.User, New Date(cal.EntryStart.Year, 1, 1), New Date(cal.EntryEnd.Year, 12, 31, 23, 59, 59), True, True, True)
            ' Statistics are taken for today's year, not the year of the entry.
            Dim stat As VacationYearStatistics = GetVacationYearStatisticsForUserWithID(cal.User.ID, Date.Today.Year, Date.Today, False, Date.MinValue, Date.MinValue)
            ' The statistics cover only the current year. An entry missing from that list is
            ' loaded by its ID.
            Dim c As CalendarEntry = stat.UserEntries.Find(Function(calEntr) calEntr.ID = cal.ID)
            If c Is Nothing Then c = GetCalendarEntryByID(cal.ID, True)
            details = My.Resources.WORD_Information & vbNewLine
            details &= "----------" & vbNewLine
            details &= My.Resources.WORD_Type & ": " & c.Type.AbsName & vbNewLine
            details &= My.Resources.WORD_DayTime & ": " & c.EntryDayTime.Name & vbNewLine

            'Entries (Overtime/Vacation/...)
            If c.Type.CalClass.Contains("OVERTIME") Then
                details &= My.Resources.WORD_Start & ": " & c.EntryStart.ToString & vbNewLine
                details &= My.Resources.WORD_End & ": " & c.EntryEnd.ToString & vbNewLine
            ElseIf c.Type.IstAusZahlung OrElse c.Type.IsZeAbsenceDays Then
                details &= My.Resources.WORD_Start & ": " & c.EntryStart.ToString & vbNewLine
            Else
                details &= My.Resources.WORD_Start & ": " & c.EntryStart.ToShortDateString & vbNewLine
                details &= My.Resources.WORD_End & ": " & c.EntryEnd.ToShortDateString & vbNewLine
            End If

            'User Information
            'PersonalNummer & Stellvertreter
            details &= My.Resources.WORD_AppliesTo & ": " & c.User.FirstName & " " & c.User.SurName & vbNewLine
            If fullinfo AndAlso Not String.IsNullOrWhiteSpace(c.User.PersonalNumber) Then
                details &= My.Resources.WORD_Personalnumber & ": " & c.User.PersonalNumber & vbNewLine
            End If

            If Not c.Deputy Is Nothing AndAlso c.Deputy.ID > 0 Then
                details &= My.Resources.WORD_Deputy & ": " & c.Deputy.FirstName & " " & c.Deputy.SurName & vbNewLine
            End If

            'Fix Portion per Entry
            If c.Type.CalClass.Contains("OVERTIME") Then
                If c.Type.CalClass = "OVERTIME_MADE" Then
                    ' Minutes become hours, so 90 gives 1.5. Taken overtime always shows a minus
                    ' before the absolute value, whatever the stored sign.
                    details &= My.Resources.WORD_Hours & ": " & Math.Abs(c.OverTimeMinutes / 60) & vbNewLine
                ElseIf c.Type.CalClass = "OVERTIME_TAKEN" Then
                    details &= My.Resources.WORD_Hours & ": -" & Math.Abs(c.OverTimeMinutes / 60) & vbNewLine
                End If
                ' The sum is rounded to two decimals away from zero, so 2.125 gives 2.13.
                ' Carry-over comes from the year of Now.
                details &= My.Resources.WORD_Overtime_Available & ": " & Math.Round(GetOverTimeLeaveOfPrevYearInHours(cal.User, Now.Year) + oTiming.TotalOvertimeInHours, 2, MidpointRounding.AwayFromZero) & vbNewLine
            ElseIf c.Type.IstAusZahlung OrElse c.Type.IsZeAbsenceDays Then
                details &= My.Resources.WORD_Hours & ": -" & Math.Abs(c.OverTimeMinutes / 60) & vbNewLine
            Else
                details &= My.Resources.WORD_TotalWeekDays & ": " & c.TotalLengthInDays & vbNewLine
                details &= My.Resources.WORD_ChargeValueInDays & ": " & cal.TotalChargeValueInDaysStartYear & vbNewLine
                ' "0.##" shows at most two decimals, so 12.5 shows as "12.5" and 12 as "12".
                If fullinfo Then details &= My.Resources.WORD_Remaining_Leave & ": " & stat.LeaveRemaining.ToString("0.##") & vbNewLine
            End If

            'Dynamic Part = benutzerdefinierte Spalten
            Dim userDefList As CustomFieldList = GetUserDefinedFields(cal.Type)
            ' Compares y with x, so custom fields are listed by name in descending order.
            userDefList.Sort(Function(x, y) String.Compare(y.Name, x.Name))
            Dim s As String
            Dim userDefValue As String
            For Each userDef As CustomField In userDefList
                s = userDef.Name & ": "
                userDefValue = GetUserDefinedFieldValue(cal, userDef)
                details &= s & userDefValue & vbNewLine
            Next
            If Not Stellvertreter.ToStringOrDefault.Length = 0 Then details &= vbNewLine & vbNewLine & Stellvertreter & vbNewLine

            'Comment
            If Not c.Comment.ToStringOrDefault.Trim = String.Empty Then
                details &= My.Resources.WORD_Comment & ": " & c.Comment
            End If

        Catch ex As Exception
            ' Errors are logged, not rethrown. The caller gets the partial text.
            EvroLor.Utils.Data.BL.AppLogManager.Error(ex, details, LogAppModul.None)
        End Try
        Return details
    End Function




    ''' <summary>
    ''' Überprüft alle Users auf ihre evtl durch die Einträge veränderten Zeiten in einem Zeitraum von Datum zu Datum
    ''' also nicht nur Datum überschneidung sondern an einem Tag -wenns reicht- auch nur 1 Stunde darüber !!!
    ''' </summary>
    ''' <param name="Users">Liste der Userobjects</param>
    ''' <param name="entryTemplate">Eintrag, dessen Zeitraum für alle User übernommen wird</param>
    ''' <returns>Gibt den Zeitraum zurück, wo die Verfügbarkeiten der User beeinträchtigt werden</returns>
    Public Function CreateDateRangeUserAssociations(Users As IEnumerable(Of User), entryTemplate As CalendarEntry) As UserEntriesTimespans
        'Den zeitraum & Usereinträge ermitteln
        Dim TimeperiodEachUser As New Dictionary(Of ULong, List(Of Tuple(Of Date, Date)))
        Dim CrossingAbsentDates As New List(Of Date)
        ' The day list is built from the first user only, since every user gets the same template
        ' range.
        Dim nurHoursCompare As Boolean = False

        For Each u As User In Users
            ' Dictionary.Add throws on a duplicate user ID.
            TimeperiodEachUser.Add(u.ID, New List(Of Tuple(Of Date, Date)))
            TimeperiodEachUser(u.ID).Add(New Tuple(Of Date, Date)(entryTemplate.EntryStart, entryTemplate.EntryEnd))
            If Not nurHoursCompare Then
                Dim lauftag As Date = entryTemplate.EntryStart.Date
                ' Whole days are counted, so an entry from the afternoon of one day to the morning
                ' of the day after next adds three dates.
                Do While lauftag.Date <= entryTemplate.EntryEnd.Date
                    If Not CrossingAbsentDates.Exists(Function(r) r.Date = lauftag.Date) Then
                        CrossingAbsentDates.Add(lauftag.Date)
                    End If
                    lauftag = lauftag.AddDays(1)
                Loop
                nurHoursCompare = True
            End If
        Next
        Return New UserEntriesTimespans(CrossingAbsentDates, TimeperiodEachUser)
    End Function


    ''' <summary>
    ''' Erstellt eine de MailBody der Nachricht die der User als Mail bekommen soll und verschickt sie
    ''' </summary>
    ''' <param name="calEntry">Die eingetragene Anfrage </param>
    Public Sub SetDeputyRequestMail(calEntry As CalendarEntry)
        'Mail anlegen und senden und ins array adden 
        If Not calEntry.Deputy Is Nothing AndAlso calEntry.Deputy.ID > 0 Then
            If calEntry.Deputy.IsActive Then
                Dim dMsg As UserMessage = Me.BuildMessageForDeputyRequest(Me.LoggedUser, calEntry.Deputy, calEntry, True)
                Me.SetUserMailMessage(dMsg) 'Mail unigeshicht
                Dim actiondMSg As ActionMessageEX = Me.BuildMailActionMessage(calEntry.Deputy, False)
                ' The action message carries the same MsgContext as the mail, so the two can be
                ' matched.
                actiondMSg.MsgContext = dMsg.MsgContext
                ' _lastActionInfo is not created in this method, so it must exist before the call.
                _lastActionInfo.Add(actiondMSg)
            End If
            If Not calEntry.Deputy2 Is Nothing AndAlso calEntry.Deputy2.ID > 0 Then
                If calEntry.Deputy2.IsActive Then 'Fall der letzte einen letztendlich vorbehalt aussprechen darf aus welchem Grund auch immer

                    Dim dMsg As UserMessage = Me.BuildMessageForDeputyRequest(Me.LoggedUser, calEntry.Deputy2, calEntry, True)
                    Me.SetUserMailMessage(dMsg) 'Mail unigeshicht
                    Dim actiondMSg As ActionMessageEX = Me.BuildMailActionMessage(calEntry.Deputy2, False)
                    actiondMSg.MsgContext = dMsg.MsgContext
                    _lastActionInfo.Add(actiondMSg)
                End If 'Nur wenn User aktiev ist.. nothing wegen 2 !!!
                If Not calEntry.Deputy3 Is Nothing AndAlso calEntry.Deputy3.ID > 0 Then
                    If calEntry.Deputy3.IsActive Then
                        Dim dMsg As UserMessage = Me.BuildMessageForDeputyRequest(Me.LoggedUser, calEntry.Deputy3, calEntry, True)
                        Me.SetUserMailMessage(dMsg) 'Mail unigeshicht
                        Dim actiondMSg As ActionMessageEX = Me.BuildMailActionMessage(calEntry.Deputy3, False)
                        actiondMSg.MsgContext = dMsg.MsgContext
                        _lastActionInfo.Add(actiondMSg)
                    End If
                    If Not calEntry.Deputy4 Is Nothing AndAlso calEntry.Deputy4.ID > 0 Then
                        If calEntry.Deputy4.IsActive Then
                            Dim dMsg As UserMessage = Me.BuildMessageForDeputyRequest(Me.LoggedUser, calEntry.Deputy4, calEntry, True)
                            Me.SetUserMailMessage(dMsg) 'Mail unigeshicht
                            Dim actiondMSg As ActionMessageEX = Me.BuildMailActionMessage(calEntry.Deputy4, False)
                            actiondMSg.MsgContext = dMsg.MsgContext
                            _lastActionInfo.Add(actiondMSg)
                        End If
                        If Not calEntry.Deputy5 Is Nothing AndAlso calEntry.Deputy5.ID > 0 AndAlso calEntry.Deputy5.IsActive Then
                            Dim dMsg As UserMessage = Me.BuildMessageForDeputyRequest(Me.LoggedUser, calEntry.Deputy5, calEntry, True)
                            Me.SetUserMailMessage(dMsg) 'Mail unigeshicht
                            Dim actiondMSg As ActionMessageEX = Me.BuildMailActionMessage(calEntry.Deputy5, False)
                            actiondMSg.MsgContext = dMsg.MsgContext
                            _lastActionInfo.Add(actiondMSg)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

End Class
