Imports System.Collections.Generic
Imports EvroLor.Utils
Imports Evrolor.Zeiterfassung.Logic
Imports Evrolor.Zeiterfassung.Data
Imports EvroLor.AbsenceManagement
Imports Evrolor.Zeiterfassung.Data.Overtime
Imports EvroLor.UserManagement
Imports OrganisationalUnit = Evrolor.Zeiterfassung.Data.OrganisationalUnit
Imports Evrolor.Common.Core
Imports System.Reflection


''' <summary>
''' Builds an overtime withdrawal request (UeberstundenAntrag) from a calendar absence entry, but
''' only when time recording is active and the entry type's class is ZE_MOD_ABSENCE_DAYS; otherwise
''' the newly created, unfilled request is returned. GetUeberstundenEntry copies the absence user
''' from the AbsenceManager into a time-recording User and asks the passed facade for that day's
''' worktime. If the facade has none, it falls back to the user's weekday worktime or to
''' GetWorktimeOfEntry, which adds up worktime minutes over every day of the entry. The minutes
''' become the request's hours, halved for half days. Fixed withdrawal and account types, the
''' logged-in user and the time of day are then set before current account stats are queried.
''' </summary>
Public Class EntryService

    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)


    ''' <summary>
    ''' When entryReq carries a CreationEntry, ID, date, employee and worktime come from that entry
    ''' being created; otherwise from _calEntry. _calEntry still supplies the type check, comment,
    ''' time of day and user in both cases.
    ''' </summary>
    Public Shared Function GetUeberstundenEntry(_calEntry As CalendarEntry, ZEIsActive As Boolean, UM4 As AbsenceManager, ZEFacade As AbstractBusinessFacade, Optional entryReq As CalendarEntryCreationRequest = Nothing) As UeberstundenAntrag
        Dim UAntrag As New UeberstundenAntrag
        If ZEIsActive AndAlso _calEntry.Type.CalClass.Equals("ZE_MOD_ABSENCE_DAYS") Then
            Dim CalulationUser As Evrolor.Zeiterfassung.Data.User
            CalulationUser = New Evrolor.Zeiterfassung.Data.User()
            Dim ouCalulationUser As OrganisationalUnit = New OrganisationalUnit()

            If (entryReq IsNot Nothing AndAlso entryReq.CreationEntry IsNot Nothing) Then
                Log.Debug("Ein ZE-Eintrag wird vorbereitet für Freigabe bei Erstellung: " & entryReq.CreationEntry.ID)
                UAntrag.CalendarEntryId = entryReq.CreationEntry.ID
                UAntrag.Datum = entryReq.CreationEntry.EntryStart
                UAntrag.MitarbeiterId = entryReq.CreationEntry.User.ID
                ' Only entries with a positive work-day length get hours on the creation path;
                ' otherwise Stunden is left as created.
                If entryReq.CreationEntry.TotalLengthInWorkDays > 0 Then

                    'Abholen der Absenceuser ermhglicht das feststellen der Arbeitszeit fr betreffenden Mitarbeiter.
                    Dim aUser As AbsenceUser = UM4.GetUser(entryReq.CreationEntry.User.ID, False, True, False, False)
                    CalulationUser.ID = aUser.ID
                    CalulationUser.FirstName = aUser.FirstName
                    CalulationUser.SurName = aUser.SurName
                    If Not aUser.OrgUnit Is Nothing Then
                        ouCalulationUser.ID = aUser.OrgUnit.ID
                        ouCalulationUser.Name = aUser.OrgUnit.Name
                        CalulationUser.OrgUnit = ouCalulationUser
                    End If
                    CalulationUser.PersonnelNumber = aUser.PersonalNumber
                    CalulationUser.EntryDate = aUser.EntryDate

                    Dim mitarbeiterquery As New Mitarbeiter(CalulationUser)

                    '20171120 Korrektur in Zusammenhang mit solid: Keine direkte Abhngigkeit der Facade
                    Dim ArbeitszeitenInfos As WorktimeInfo = ZEFacade.GetWorkTimeOnDay(entryReq.CreationEntry.EntryStart, mitarbeiterquery)
                    ' A facade value wins; without one, the absence user's worktime for that
                    ' weekday is used.
                    Dim defArb As Nullable(Of Decimal) = ArbeitszeitenInfos.Worktime
                    Dim arbeitzeit As Decimal = 0
                    If defArb.HasValue Then '1 = treffers up to now
                        arbeitzeit = defArb.Value
                    Else
                        arbeitzeit = aUser.WorkTimeOnDay(entryReq.CreationEntry.EntryStart.DayOfWeek)
                    End If

                    ' Convert.ToInt32 rounds a Decimal to the nearest integer, with ties going to
                    ' the even number, so 450.5 becomes 450.
                    Dim arbeitzeitInt As Integer = Convert.ToInt32(arbeitzeit)
                    ' The worktime is read as minutes: 480 gives 480*60 = 28800 seconds, which is
                    ' 8 hours.
                    Dim days As TimeSpan = New TimeSpan(0, 0, Convert.ToInt32(Math.Floor(New [Decimal](arbeitzeitInt * 60))))
                    ' Exact comparison: only 0.5 halves the time (480 minutes gives 240) and only
                    ' 1 takes it whole; any other length leaves Stunden unset.
                    If (entryReq.CreationEntry.TotalLengthInWorkDays = 0.5) Then
                        UAntrag.Stunden = New TimeSpan(0, CInt(days.TotalMinutes / 2), 0)
                    ElseIf (entryReq.CreationEntry.TotalLengthInWorkDays = 1) Then
                        UAntrag.Stunden = days
                    End If
                End If
            Else
                Log.Debug("Ein ZE-Eintrag wird vorbereitet für nachträgliche Freigabe: " & _calEntry.ID)
                UAntrag.CalendarEntryId = _calEntry.ID
                UAntrag.Datum = _calEntry.EntryStart
                UAntrag.MitarbeiterId = _calEntry.User.ID

                If _calEntry.TotalLengthInWorkDays > 0 Then

                    'Abholen der Absenceuser ermhglicht das feststellen der Arbeitszeit fr betreffenden Mitarbeiter.
                    Dim aUser As AbsenceUser = UM4.GetUser(_calEntry.User.ID, False, True, False, False)
                    ' Fills a missing OrgUnit on the entry's own user from the absence user, which
                    ' mutates the caller's entry; the account stats step later reads this OrgUnit.
                    If _calEntry.User.OrgUnit Is Nothing Then
                        _calEntry.User.OrgUnit = aUser.OrgUnit
                    End If
                    CalulationUser.ID = aUser.ID
                    CalulationUser.FirstName = aUser.FirstName
                    CalulationUser.SurName = aUser.SurName
                    If Not aUser.OrgUnit Is Nothing Then
                        ouCalulationUser.ID = aUser.OrgUnit.ID
                        ouCalulationUser.Name = aUser.OrgUnit.Name
                        CalulationUser.OrgUnit = ouCalulationUser
                    End If
                    CalulationUser.PersonnelNumber = aUser.PersonalNumber
                    CalulationUser.EntryDate = aUser.EntryDate

                    Dim mitarbeiterquery As New Mitarbeiter(CalulationUser)

                    '20171120 Korrektur in Zusammenhang mit solid: Keine direkte Abhngigkeit der Facade
                    Dim ArbeitszeitenInfos As WorktimeInfo = ZEFacade.GetWorkTimeOnDay(_calEntry.EntryStart, mitarbeiterquery)
                    Dim defArb As Nullable(Of Decimal) = ArbeitszeitenInfos.Worktime
                    Dim arbeitzeit As Decimal = 0
                    If defArb.HasValue Then '1 = treffers up to now
                        arbeitzeit = defArb.Value
                    Else
                        ' Without a facade value the fallback is the minute total over every day
                        ' of the entry, not a single weekday value.
                        Dim defaultArbeitszeit As Integer = GetWorktimeOfEntry(_calEntry, aUser, UM4)

                        arbeitzeit = defaultArbeitszeit '20131202: set fulltime to US
                    End If

                    Dim arbeitzeitInt As Integer = Convert.ToInt32(arbeitzeit)
                    ' Same minutes as on the creation path, built directly as minutes: 480 gives
                    ' an 8 hour TimeSpan.
                    Dim days As TimeSpan = New TimeSpan(0, Convert.ToInt32(Math.Floor(New [Decimal](arbeitzeitInt))), 0)
                    If (_calEntry.TotalLengthInWorkDays = 0.5) Then
                        UAntrag.Stunden = New TimeSpan(0, CInt(days.TotalMinutes / 2), 0)
                    ElseIf (_calEntry.TotalLengthInWorkDays = 1) Then
                        UAntrag.Stunden = days
                    End If
                Else 'Freigabe fr Nicht-"teilbare" Ereignisse
                    ' Entries with no positive work-day length reach this branch, where hours can
                    ' still come from the time-of-day flag.
                    Dim aUser As AbsenceUser = UM4.GetUser(_calEntry.User.ID, False, True, False, False)
                    If _calEntry.User.OrgUnit Is Nothing Then
                        _calEntry.User.OrgUnit = aUser.OrgUnit
                    End If
                    CalulationUser.ID = aUser.ID
                    CalulationUser.FirstName = aUser.FirstName
                    CalulationUser.SurName = aUser.SurName
                    If Not aUser.OrgUnit Is Nothing Then
                        ouCalulationUser.ID = aUser.OrgUnit.ID
                        ouCalulationUser.Name = aUser.OrgUnit.Name
                        CalulationUser.OrgUnit = ouCalulationUser
                    End If
                    CalulationUser.PersonnelNumber = aUser.PersonalNumber
                    CalulationUser.EntryDate = aUser.EntryDate

                    Dim mitarbeiterquery As New Mitarbeiter(CalulationUser)

                    '20171120 Korrektur in Zusammenhang mit solid: Keine direkte Abhngigkeit der Facade
                    Dim ArbeitszeitenInfos As WorktimeInfo = ZEFacade.GetWorkTimeOnDay(_calEntry.EntryStart, mitarbeiterquery)
                    Dim defArb As Nullable(Of Decimal) = ArbeitszeitenInfos.Worktime
                    Dim arbeitzeit As Decimal = 0
                    If defArb.HasValue Then '1 = treffers up to now
                        arbeitzeit = defArb.Value
                    Else
                        Dim defaultArbeitszeit As Integer = GetWorktimeOfEntry(_calEntry, aUser, UM4)

                        arbeitzeit = defaultArbeitszeit '20131202: set fulltime to US
                    End If

                    Dim arbeitzeitInt As Integer = Convert.ToInt32(arbeitzeit)
                    Dim days As TimeSpan = New TimeSpan(0, Convert.ToInt32(Math.Floor(New [Decimal](arbeitzeitInt))), 0)

                    ' With special handling, the time-of-day ID decides: ALL_DAY takes the full
                    ' value, MORNING and AFTERNOON take half, and any other ID yields a zero
                    ' TimeSpan.
                    If _calEntry.ZESpecialHandling Then
                        Dim wert As TimeSpan = New TimeSpan()
                        If _calEntry.EntryDayTime.ID.Equals("ALL_DAY") Then
                            wert = days
                        ElseIf _calEntry.EntryDayTime.ID.Equals("MORNING") Then
                            wert = New TimeSpan(0, CInt(days.TotalMinutes / 2), 0)
                        ElseIf _calEntry.EntryDayTime.ID.Equals("AFTERNOON") Then
                            wert = New TimeSpan(0, CInt(days.TotalMinutes / 2), 0)
                        End If
                        UAntrag.Stunden = wert
                    Else
                        If (_calEntry.TotalLengthInWorkDays = 0.5) Then
                            UAntrag.Stunden = New TimeSpan(0, CInt(days.TotalMinutes / 2), 0)
                        ElseIf (_calEntry.TotalLengthInWorkDays = 1) Then
                            UAntrag.Stunden = days
                        End If
                    End If

                End If
            End If

            ' Every request produced here is a withdrawal from the account for worked overtime,
            ' attributed to the currently logged-in user.
            UAntrag.EntnahmeArt = UberstundenEintragArt.ENTNAHME
            UAntrag.Kommentar = _calEntry.Comment
            UAntrag.KontoTyp = UeberstundenkontoTyp.FR_GELEISTETE_UEBERSTUNDEN
            UAntrag.MitarbeiterAngemeldetId = UM4.LoggedUser.ID

            'ab Version 2.4 (den Versionen 3.1 und 3.2 entsprechend) arbeitet der Sever wieder mit dem String-Literal, allerdings mit distinkt anderem 
            'Inhalt für MORNING/VORMITTAGS und AFTERNOON/NACHMITTAGS
            If _calEntry.EntryDayTime.ID = "MORNING" Then
                UAntrag.Tageszeit = EventTimeTypes.EVENT_TIME_MORNING
            ElseIf _calEntry.EntryDayTime.ID = "AFTERNOON" Then
                UAntrag.Tageszeit = EventTimeTypes.EVENT_TIME_AFTERNOON
            ElseIf _calEntry.EntryDayTime.ID = "ALL_DAY" Then
                UAntrag.Tageszeit = EventTimeTypes.EVENT_TIME_WHOLE_DAY
            End If

            Dim months As Dictionary(Of DateTime, TimeSpan) = New Dictionary(Of DateTime, TimeSpan)()
            ' CalulationUser is refilled from the entry's user; the same OrganisationalUnit
            ' instance is reused, so with no OrgUnit on the entry the one set earlier stays in
            ' place.
            CalulationUser.ID = _calEntry.User.ID
            CalulationUser.FirstName = _calEntry.User.FirstName
            CalulationUser.SurName = _calEntry.User.SurName
            If Not _calEntry.User.OrgUnit Is Nothing Then
                ouCalulationUser.ID = _calEntry.User.OrgUnit.ID
                ouCalulationUser.Name = _calEntry.User.OrgUnit.Name
                CalulationUser.OrgUnit = ouCalulationUser
            End If

            CalulationUser.PersonnelNumber = _calEntry.User.PersonalNumber
            CalulationUser.EntryDate = _calEntry.User.EntryDate
            Dim stats As UserAccountStats = ZEFacade.GetCurrentUserAccountStats(CalulationUser, months)

        End If
        Return UAntrag
    End Function

    ''' <summary>
    ''' Adds up the worktime minutes for each calendar day from EntryStart to EntryEnd inclusive,
    ''' counting only days flagged as work days. An afternoon start halves the first day and a
    ''' morning end halves the last day. Example with 480 minutes a day over 3 days, starting in the
    ''' afternoon and ending in the morning: 240 + 480 + 240 = 960.
    ''' </summary>
    Private Shared Function GetWorktimeOfEntry(calEntry As CalendarEntry, absUsr As AbsenceUser, UM4 As AbsenceManager) As Integer
        Dim days As Integer = 0
        Dim minutes As Integer = 0
        ' Worktime is looked up through the shared SingletonBusinessFacade with an employee
        ' context keyed by the absence user's ID, not through the facade passed to
        ' GetUeberstundenEntry.
        Dim mitarbeiterKontext As Mitarbeiter = New Mitarbeiter()
        mitarbeiterKontext.ID = absUsr.ID
        mitarbeiterKontext.KtxId = absUsr.ID
        mitarbeiterKontext.KtxTyp = KontextTyp.Mitarbeiter
        Dim defaultarbeitzeit As Decimal = 0
        Dim flag As Boolean = False
        Dim i As DateTime = calEntry.EntryStart
        ' days counts the loop passes, starting at 1 for the first day, so it can be compared
        ' against the entry's first and last day.
        While i <= calEntry.EntryEnd
            days += 1
            Dim ArbeitszeitenInfos As WorktimeInfo = SingletonBusinessFacade.Instance.GetWorkTimeOnDay(i, mitarbeiterKontext)
            Dim defArb As Nullable(Of Decimal) = ArbeitszeitenInfos.Worktime
            ' A facade value counts as a work day only if it is above zero.
            If defArb.HasValue Then '1 = treffers up to now
                defaultarbeitzeit = defArb.Value
                flag = (defaultarbeitzeit > 0)
            Else
                ' With historical worktime active, the definition valid on that exact date
                ' supplies the minutes; otherwise the weekday settings of the absence user decide
                ' both the work-day flag and the minutes.
                If UM4.IstHistorischeArbeitszeitAktiv(absUsr.ID) Then
                    defaultarbeitzeit = SingletonBusinessFacade.Instance.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(absUsr.ID, i).Minuten()
                    flag = (defaultarbeitzeit > 0)
                Else
                    flag = absUsr.IsWorkDay(i.DayOfWeek)
                    defaultarbeitzeit = absUsr.WorkTimeOnDay(i.DayOfWeek)
                End If
            End If

            If flag Then
                Dim toadd As Decimal = defaultarbeitzeit
                ' The first-day check comes first, so on a one-day entry that starts in the
                ' afternoon and also ends in the morning only one halving is applied.
                If calEntry.StartNachmittag AndAlso days = 1 Then
                    ' minutes is an Integer, so the Decimal half is converted back when added and
                    ' any fraction is rounded.
                    minutes += (toadd / 2)
                ElseIf calEntry.EndVormittag AndAlso days = calEntry.TotalLengthInDays Then
                    minutes += (toadd / 2)
                Else
                    minutes += toadd
                End If
            End If
            i = i.AddDays(1)
        End While
        ' A range with no work days, or with EntryEnd before EntryStart, returns 0.
        Return minutes
    End Function

End Class
