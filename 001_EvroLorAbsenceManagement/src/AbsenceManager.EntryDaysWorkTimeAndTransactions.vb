' Holds the absence manager's routines for ISO card ids, per-day calendar-entry calculation and
' storage, working-time lookups, deputy groups, and transaction passthrough. EntryDaysCalculate
' builds day rows with CreateEntryDateRangeForUser and then sets each day's multiplier from shift
' info, historical definitions, the weekly schedule and IstFeiertag. SetCalendarEntryDays deletes
' an entry's stored day rows and writes the new ones as a single batched SQL Server command.
' GetEntryDaysWithCalculation reads stored rows for locked years and recalculates for the rest.
' All SQL goes through the shared _connection, and every branch for an engine other than SQL
' Server throws NotImplementedException.
Imports System.Data.SqlClient
Imports System.Globalization
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports Evrolor.Common
Imports Evrolor.Common.Core
Imports Evrolor.Zeiterfassung.Data

Partial Public Class AbsenceManager

#Region " Member "

#End Region

#Region "ISO Card"

    ''' <summary>
    ''' Stores a card id on the user row and returns True, or returns False after logging if the
    ''' update fails. The duplicate check and the engine check both throw before anything is
    ''' written, so the caller sees those errors rather than a False result.
    ''' </summary>
    Public Function SaveISOCardId(ByVal userId As Long, ByVal isoCardId As Long) As Boolean

        ' A card id that IsoCardIdExist already reports for this user and id aborts the save with
        ' an exception, so nothing reaches the database.
        If IsoCardIdExist(userId, isoCardId) Then
            Throw New System.Exception("This card/chip already exists.")
        End If

        Dim commandText As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.SQLServer
                ' A card id of 0 means "no card": the column is set to NULL instead of the value
                ' 0.
                If isoCardId <> 0 Then
                    commandText = String.Format("UPDATE [User] SET [isoCardId] = '{0}' WHERE userID = {1}", isoCardId, userId)
                Else
                    commandText = String.Format("UPDATE [User] SET [isoCardId] = NULL WHERE userID = {0}", userId)
                End If
            Case Else
                Throw New NotImplementedException()
        End Select

        ' Only the execution is guarded. A failure here is logged and turned into False, while the
        ' exceptions raised above still reach the caller.
        Try
            _connection.ThreadSafeQueryCommand(commandText, True)

        Catch ex As Exception
            AppLogManager.Error(ex, String.Format("SaveUser().SaveISOCardId(); Windows message:{0}", ex.Message))
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "SetCalendarEntryDays"

    ''' <summary>
    ''' Builds one CalendarEntryDay per date from checkStart to checkEnd, both ends included and
    ''' times dropped. A date whose weekday is in the user's WorkDays gets the smallest matching
    ''' holiday subtraction value, or else 1 or 0 from that weekday's WorkTime. Any other date, and
    ''' every date when WorkDays is Nothing, gets 1. For example, a Friday-to-Monday range with
    ''' Monday to Friday as work days and no holidays gives 1, 1, 1, 1.
    ''' </summary>
    Public Shared Function CreateEntryDateRangeForUser(ByVal usr As AbsenceUser, ByVal checkStart As Date, ByVal checkEnd As Date) As List(Of CalendarEntryDay)
        Dim entryDays As New List(Of CalendarEntryDay)
        Dim currentDate As Date = checkStart.Date

        ' Dates are compared without their time, so an end at 18:00 on a day still includes that
        ' day.
        While currentDate.Date <= checkEnd.Date
            If usr.WorkDays IsNot Nothing AndAlso usr.WorkDays.WeekDays.Contains(currentDate.DayOfWeek) Then
                Dim isHoliday As Boolean = False
                For Each holiday As CalendarDate In usr.ActualRegionHolidays
                    If holiday IsNot Nothing AndAlso holiday.GetHolidayValue(currentDate.Year) = currentDate Then
                        isHoliday = True
                        Exit For
                    End If
                Next

                If isHoliday Then
                    ' When several holidays fall on the same date, the smallest
                    ' VacationSubtractionValue wins. For example, values of 1 and 0.5 give a
                    ' multiplier of 0.5.
                    Dim holidayDay As New CalendarEntryDay(currentDate, usr.ActualRegionHolidays.Where(Function(calDate) calDate.GetHolidayValue(currentDate.Year) = currentDate).Select(Function(calDate) calDate.VacationSubtractionValue).DefaultIfEmpty(1D).Min())
                    entryDays.Add(holidayDay)
                Else
                    Dim dayValue As Decimal = 0D
                    Dim workDayList As List(Of WorkDay) = usr.WorkDays.ToList()
                    Dim workDayEntry As CalendarEntryDay
                    ' Every WorkDay whose weekday matches is visited, so the last match decides.
                    ' WorkTime above 0 gives 1, exactly 0 gives 0, and a negative WorkTime keeps
                    ' the earlier value.
                    For Each wd As WorkDay In workDayList
                        If wd.AsDayOfWeekUnlessALL = currentDate.DayOfWeek Then
                            If wd.WorkTime > 0 Then
                                dayValue = 1D
                            ElseIf wd.WorkTime = 0 Then
                                dayValue = 0D
                            End If
                        End If
                    Next
                    workDayEntry = New CalendarEntryDay(currentDate, dayValue)
                    entryDays.Add(workDayEntry)
                End If
            Else
                ' Dates outside the work week still get 1 here. For ALL_DAY entries,
                ' EntryDaysCalculate later overwrites these values with 0.
                entryDays.Add(New CalendarEntryDay(currentDate, 1D))
            End If
            currentDate = currentDate.AddDays(1)
        End While

        ' An empty list occurs only when checkEnd falls before checkStart. A single 0 row at
        ' checkStart's date is then added, so First and Last in EntryDaysCalculate still find a
        ' day.
        If entryDays.Count = 0 Then
            entryDays.Add(New CalendarEntryDay(currentDate, 0D))
        End If

        Return entryDays
    End Function

    ''' <summary>
    ''' Replaces the stored day rows of an entry with new ones. Each row records the status, the
    ''' day, the old and new multipliers, the logged user and timestamps. Nothing happens for an
    ''' entry with ID 0, or when DeleteCalendarEntryDayList returns False.
    ''' </summary>
    Public Sub SetCalendarEntryDays(ByVal calEntry As CalendarEntry, ByVal entryDays As List(Of CalendarEntryDay), ByVal oldEntryDays As List(Of CalendarEntryDay), Optional ByVal CalendarEntryChange As String = Nothing, Optional ByVal skipTrans As Boolean = True)
        Dim commandText As String = String.Empty
        Dim entryStatus As String
        Dim loggedUserId As ULong
        Dim entryTimeStamp As Date
        Dim index As Integer

        ' A non-Nothing CalendarEntryChange overrides the entry's ActualStatus as the status
        ' written to every row.
        If calEntry.ID <> 0 Then
            If IsNothing(CalendarEntryChange) Then
                entryStatus = calEntry.ActualStatus
            Else
                entryStatus = CalendarEntryChange
            End If

            ' Existing day rows are deleted before the new ones are built. If anything after
            ' this point fails, the error is logged and passed on to the caller.
            If DeleteCalendarEntryDayList(calEntry.ID) Then
                Try
                    loggedUserId = LoggedUser.ID
                    entryTimeStamp = calEntry.EntryTimeStamp
                    ' An entry without a timestamp (Date.MinValue) is stamped with the current
                    ' time, so the rows never carry the minimum date.
                    If entryTimeStamp = Date.MinValue Then
                        entryTimeStamp = Date.Now
                    End If

                    index = 0
                    For Each entryDay As CalendarEntryDay In entryDays
                        ' Old and new days are paired by position, so oldEntryDays must hold
                        ' at least as many items in the same day order. A shorter list throws
                        ' here, and the catch below logs and rethrows it.
                        Dim oldEntryDay As CalendarEntryDay = oldEntryDays(index)
                        Select Case _connection.Engine
                            Case DbEngine.Oracle
                                Throw New NotImplementedException()
                            Case DbEngine.SQLServer
                                ' Dates use the sortable "s" format and multipliers use "F" with
                                ' the invariant culture, so the SQL text does not depend on the
                                ' server culture. A half day, for example, is written as 0.50.
                                commandText &= String.Format(My.Resources.MSSQL_SetCalculation, calEntry.User.ID, calEntry.ID, calEntry.Type.ID, entryStatus, entryDay.DayDate.ToString("s"), oldEntryDay.DayMultiplier.ToString("F", CultureInfo.InvariantCulture), entryDay.DayMultiplier.ToString("F", CultureInfo.InvariantCulture), loggedUserId, entryTimeStamp.ToString("s"), LoggedUser.ID, Date.Now.ToString("s"))
                                commandText &= " "
                            Case Else
                                Throw New NotImplementedException()
                        End Select
                        index += 1
                    Next

                    ' One statement per day is appended, separated by spaces, and all are sent in
                    ' a single call with skipTrans passed through. An empty entryDays list sends
                    ' nothing, even though the old rows have already been deleted.
                    If Not String.IsNullOrEmpty(commandText) Then
                        _connection.ThreadSafeQueryCommand(commandText, skipTrans)
                    End If
                Catch ex As Exception
                    AppLogManager.Error(ex)
                    Throw
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recalculates the entry's days with EntryDaysCalculate, stores them on calEntry.EntryDays,
    ''' and writes them with the stored list as the old values.
    ''' </summary>
    Public Sub SetCalendarEntryDays(ByVal calEntry As CalendarEntry, Optional ByVal CalendarEntryChange As String = Nothing, Optional ByVal skipTrans As Boolean = True)
        Dim oldEntryDays As List(Of CalendarEntryDay) = calEntry.EntryDays
        calEntry.EntryDays = EntryDaysCalculate(calEntry)

        ' If the day count changed, the old list cannot be paired by position. The call with
        ' Nothing binds to this same overload with no status change, so it recalculates again and
        ' writes rows whose old and new values are the same list.
        If oldEntryDays.Count <> calEntry.EntryDays.Count Then
            SetCalendarEntryDays(calEntry, Nothing, skipTrans)
        End If

        ' After a count change, the freshly calculated days also stand in for the old values. For
        ' example, 3 stored days against 4 new days writes 4 rows whose old and new multipliers
        ' are equal.
        If oldEntryDays.Count <> calEntry.EntryDays.Count Then
            oldEntryDays = calEntry.EntryDays
        End If

        SetCalendarEntryDays(calEntry, calEntry.EntryDays, oldEntryDays, CalendarEntryChange, skipTrans)
    End Sub

    ''' <summary>
    ''' The setting must be exactly "1". Any other value, an empty one included, counts as inactive.
    ''' </summary>
    Public Function IstHistorischeArbeitszeitAktiv(ByVal userId As ULong) As Boolean
        Return GetUserSettings(userId, "UM_ERW_ZEITDEF_AKTIV") = "1"
    End Function

    Public Function IstMaxArbeitsZeitAktiv(ByVal userId As ULong) As Boolean
        Return GetUserSettings(userId, "SUITE_MAX_ARBEITS_ZEIS_AKTIV") = "1"
    End Function

    Public Function GetAZDefinitionenNachDatum(ByVal userId As ULong, ByVal datum As Date) As List(Of ArbeitszeitDefinition)
        Return ArbeitszeitUtil.ErmittleArbeitszeitDefinitionenFuerMitarbeiterAbDatum(userId, datum, Connection.ConnectionString)
    End Function

    ''' <summary>
    ''' Returns the planned working time for one day, taken in order of precedence. A value from
    ''' ArbeitszeitUtil.GetWorktime comes first, then the historical definition valid that day when
    ''' it is active, and last the weekly schedule for the weekday.
    ''' </summary>
    Public Function WorkTime(ByVal userId As ULong, ByVal dateTime As Date) As Decimal
        Dim result As Decimal
        Dim absenceUsr As AbsenceUser = GetUser(userId, False, False, True, False, False, 1)
        Dim employee As New Mitarbeiter(absenceUsr)
        Dim info As WorktimeInfo = ArbeitszeitUtil.GetWorktime(dateTime, employee, IsSchichtenModulAktiv(), Connection.ConnectionString)

        If info.Worktime.HasValue Then
            result = info.Worktime.Value
        ElseIf employee.IstHistorischeArbeitszeitAktiv Then
            result = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(employee.ID, dateTime, Connection.ConnectionString).Minuten()
        Else
            result = CDec(absenceUsr.WorkTimeOnDay(dateTime.DayOfWeek))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Uses the same three sources and the same order as WorkTime. A day counts as a working day
    ''' when the chosen time is above 0.
    ''' </summary>
    Public Function IsWorkDay(ByVal userId As ULong, ByVal dateTime As Date) As Boolean
        Dim result As Boolean
        Dim absenceUsr As AbsenceUser = GetUser(userId, False, False, True, False, False, 1)
        Dim employee As New Mitarbeiter(absenceUsr)
        Dim info As WorktimeInfo = ArbeitszeitUtil.GetWorktime(dateTime, employee, IsSchichtenModulAktiv(), Connection.ConnectionString)

        If info.Worktime.HasValue Then
            result = info.Worktime.Value > 0
        ElseIf employee.IstHistorischeArbeitszeitAktiv Then
            result = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(employee.ID, dateTime, Connection.ConnectionString).Minuten() > 0
        Else
            result = absenceUsr.IsWorkDay(dateTime.DayOfWeek)
        End If

        Return result
    End Function

    ''' <summary>
    ''' The planned working time of the user in minutes for every day from startDate to endDate
    ''' (by date, both included). The day's working time comes from the same sources as WorkTime
    ''' (shift, historical definition, week schedule); holidays and approved calendar entries
    ''' covering the start of the day then scale it as ArbeitszeitUtil.MultiplikationsfaktorFeiertage
    ''' does (a shift decides by its VorrangFeiertage whether holidays count).
    ''' </summary>
    Public Function ZE_GetPlannedWorkTimeInDayRangeForUser(userID As ULong, startDate As Date, endDate As Date) As Dictionary(Of Date, Decimal)
        Dim result As New Dictionary(Of Date, Decimal)
        Dim absenceUsr As AbsenceUser = GetUser(userID, False, False, True, False, False, 1)
        Dim employee As New Mitarbeiter(absenceUsr)
        Dim holidays As List(Of CalendarDate) = GetHolidayListOfUser(absenceUsr)
        ' The end bound is one second before midnight after endDate, so entries on the last day
        ' are included. Only completed entries are used.
        Dim approvedEntries As List(Of CalendarEntry) = GetCalendarEntriesOfUsers(New List(Of AbsenceUser) From {absenceUsr}, startDate.Date, endDate.Date.AddDays(1).AddSeconds(-1), True, True, True, False, False).Where(Function(ce) ce.IsCompleted).ToList()

        Dim day As Date = startDate.Date
        While day <= endDate.Date
            Dim dayStart As Date = day
            Dim minutes As Decimal
            Dim info As WorktimeInfo = ArbeitszeitUtil.GetWorktime(day, employee, IsSchichtenModulAktiv(), Connection.ConnectionString)
            If info.Worktime.HasValue Then
                minutes = info.Worktime.Value
            ElseIf employee.IstHistorischeArbeitszeitAktiv Then
                minutes = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(employee.ID, day, Connection.ConnectionString).Minuten()
            Else
                minutes = absenceUsr.WorkTimeOnDay(day.DayOfWeek)
            End If

            ' An entry applies to a day only if its range covers the day's midnight. For example,
            ' an entry starting at 08:00 on that day is not counted for that day.
            Dim entriesOfDay As List(Of CalendarEntry) = approvedEntries.FindAll(Function(ce) ce.EntryStart <= dayStart AndAlso ce.EntryEnd >= dayStart)
            ' With no shift, holidays always count. With shifts, only the first shift's
            ' VorrangFeiertage decides. The result keys are midnight dates, and the dictionary is
            ' empty when endDate falls before startDate.
            Dim holidaysCount As Boolean = info.Schichten.Count = 0 OrElse info.Schichten(0).VorrangFeiertage
            result(day) = CDec(ArbeitszeitUtil.MultiplikationsfaktorFeiertage(holidaysCount, holidays, minutes, day,
                                                                              entriesOfDay.Where(Function(ce) Not ce.Type.IsAbsence),
                                                                              entriesOfDay.Where(Function(ce) ce.Type.IsAbsence)).TotalMinutes)
            day = day.AddDays(1)
        End While

        Return result
    End Function

    ''' <summary>
    ''' Entries starting in a year before FirstUnLockedYear return their stored rows unchanged.
    ''' Entries in later years are recalculated, so rules that change later do not alter locked
    ''' years.
    ''' </summary>
    Public Function GetEntryDaysWithCalculation(ByVal calentry As CalendarEntry) As List(Of CalendarEntryDay)
        Dim result As List(Of CalendarEntryDay)
        If FirstUnLockedYear > calentry.EntryStart.Year Then
            result = GetEntryDaysOfCalendarEntry(calentry)
        Else
            result = EntryDaysCalculate(calentry)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads the stored day rows of an entry from the database. Each row needs a date and a
    ''' new-multiplier value, because .Value is taken on both.
    ''' </summary>
    Public Function GetEntryDaysOfCalendarEntry(ByVal calentry As CalendarEntry) As List(Of CalendarEntryDay)
        Dim entryDays As New List(Of CalendarEntryDay)
        Dim entryDay As CalendarEntryDay
        Dim commandText As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.SQLServer
                commandText = String.Format(My.Resources.MSSQL_GetCalculation, calentry.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' The old multiplier column is not read. The list holds only the date and the new
        ' multiplier of each stored row.
        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(commandText, True).CreateDataReader()

        While reader.Read
            entryDay = New CalendarEntryDay()
            entryDay.DayDate = SafeReaders.GetValueAsDateTime(reader, "dayDate").Value
            entryDay.DayMultiplier = SafeReaders.GetValueAsDecimal(reader, "dayMultiplierNeu").Value
            entryDays.Add(entryDay)
        End While
        reader.Close()

        Return entryDays
    End Function

    ''' <summary>
    ''' Computes the day multipliers for an entry. Full days get 1 on a normal working day, 0 on a
    ''' day off, and the holiday subtraction value on a counted holiday. The first afternoon day and
    ''' the last morning day get 0.5 under the same rules. Day rows that are neither ALL_DAY nor
    ''' half days keep the values from CreateEntryDateRangeForUser.
    ''' </summary>
    Public Function EntryDaysCalculate(ByVal calEntry As CalendarEntry) As List(Of CalendarEntryDay)
        Dim absenceUsr As AbsenceUser = GetUser(calEntry.User.ID, False, False, True, False, False, 1)
        Dim employee As New Mitarbeiter(absenceUsr)
        ' The holiday list is reloaded into the freshly read user before the range is built,
        ' because CreateEntryDateRangeForUser and IstFeiertag both read ActualRegionHolidays.
        absenceUsr.ActualRegionHolidays.Clear()
        absenceUsr.ActualRegionHolidays.AddRange(GetHolidayListOfUser(absenceUsr))

        Dim entryDays As List(Of CalendarEntryDay) = CreateEntryDateRangeForUser(absenceUsr, calEntry.EntryStart, calEntry.EntryEnd)
        Dim isWorkingDay As Boolean

        ' The full-day pass runs only for ALL_DAY entries. The half-day passes below can still
        ' override the first or last day afterwards.
        If calEntry.EntryDayTime.ID = "ALL_DAY" Then
            For Each entryDay As CalendarEntryDay In entryDays
                isWorkingDay = False
                Dim info As WorktimeInfo = ArbeitszeitUtil.GetWorktime(entryDay.DayDate, employee, IsSchichtenModulAktiv(), Connection.ConnectionString)
                If info.Worktime.HasValue Then
                    isWorkingDay = info.Worktime.Value > 0
                ElseIf employee.IstHistorischeArbeitszeitAktiv Then
                    isWorkingDay = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(employee.ID, entryDay.DayDate, Connection.ConnectionString).Minuten() > 0
                Else
                    ' In the weekly-schedule fallback, the loaded WorkDays are copied onto
                    ' calEntry.User. The half-day checks below read calEntry.User, so for ALL_DAY
                    ' entries they see this copied schedule.
                    calEntry.User.WorkDays = absenceUsr.WorkDays
                    isWorkingDay = calEntry.User.IsWorkDay(entryDay.DayDate.DayOfWeek)
                End If

                Dim vacationValue As Decimal = 0D
                Dim isHoliday As Boolean = IstFeiertag(absenceUsr, entryDay.DayDate, vacationValue)

                ' A working day that is neither a holiday nor marked SchichtBetrieb counts 1.
                ' Otherwise a day off counts 0, a holiday counts its subtraction value, and a
                ' non-holiday shift day counts 0.
                If Not entryDay.SchichtBetrieb AndAlso Not isHoliday AndAlso isWorkingDay Then
                    entryDay.DayMultiplier = 1D
                Else
                    If Not isWorkingDay Then
                        entryDay.DayMultiplier = 0D
                    ElseIf isHoliday Then
                        entryDay.DayMultiplier = vacationValue
                    Else
                        entryDay.DayMultiplier = 0D
                    End If
                End If
            Next
        End If

        ' For an entry starting in the afternoon, only the first day is reset, to 0.5 on a normal
        ' working day. For example, an all-day entry over three working days with StartNachmittag
        ' gives 0.5, 1, 1.
        If calEntry.StartNachmittag OrElse calEntry.EntryDayTime.ID = "AFTERNOON" Then
            Dim firstDay As CalendarEntryDay = entryDays.First()
            Dim firstInfo As WorktimeInfo = ArbeitszeitUtil.GetWorktime(firstDay.DayDate, employee, IsSchichtenModulAktiv(), Connection.ConnectionString)
            If firstInfo.Worktime.HasValue Then
                isWorkingDay = firstInfo.Worktime.Value > 0
            ElseIf employee.IstHistorischeArbeitszeitAktiv Then
                isWorkingDay = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(employee.ID, firstDay.DayDate, Connection.ConnectionString).Minuten() > 0
            Else
                isWorkingDay = calEntry.User.IsWorkDay(firstDay.DayDate.DayOfWeek)
            End If

            Dim firstVacationValue As Decimal = 0D
            Dim firstIsHoliday As Boolean = IstFeiertag(absenceUsr, firstDay.DayDate, firstVacationValue)

            If Not firstDay.SchichtBetrieb AndAlso Not firstIsHoliday AndAlso isWorkingDay Then
                firstDay.DayMultiplier = 0.5D
            Else
                If Not isWorkingDay Then
                    firstDay.DayMultiplier = 0D
                ElseIf firstIsHoliday Then
                    firstDay.DayMultiplier = firstVacationValue
                Else
                    firstDay.DayMultiplier = 0D
                End If
            End If
        End If

        ' Same as the afternoon case, but for the last day. In a one-day entry that both starts in
        ' the afternoon and ends in the morning, the same day gets 0.5 both times.
        If calEntry.EndVormittag OrElse calEntry.EntryDayTime.ID = "MORNING" Then
            Dim lastDay As CalendarEntryDay = entryDays.Last()
            Dim lastInfo As WorktimeInfo = ArbeitszeitUtil.GetWorktime(lastDay.DayDate, employee, IsSchichtenModulAktiv(), Connection.ConnectionString)
            If lastInfo.Worktime.HasValue Then
                isWorkingDay = lastInfo.Worktime.Value > 0
            ElseIf employee.IstHistorischeArbeitszeitAktiv Then
                isWorkingDay = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionMitGueltigkeitAmTag(employee.ID, lastDay.DayDate, Connection.ConnectionString).Minuten() > 0
            Else
                isWorkingDay = calEntry.User.IsWorkDay(lastDay.DayDate.DayOfWeek)
            End If

            Dim lastVacationValue As Decimal = 0D
            Dim lastIsHoliday As Boolean = IstFeiertag(absenceUsr, lastDay.DayDate, lastVacationValue)

            If Not lastDay.SchichtBetrieb AndAlso Not lastIsHoliday AndAlso isWorkingDay Then
                lastDay.DayMultiplier = 0.5D
            Else
                If Not isWorkingDay Then
                    lastDay.DayMultiplier = 0D
                ElseIf lastIsHoliday Then
                    lastDay.DayMultiplier = lastVacationValue
                Else
                    lastDay.DayMultiplier = 0D
                End If
            End If
        End If

        Return entryDays
    End Function

    ''' <summary>
    ''' Delegates to HistorischeArbeitszeitManager. The refreshed cache is what IsWorkDay(user,
    ''' dayDate) reads for dates inside the shadow table range.
    ''' </summary>
    Public Sub RefreshHistorischeArbeitszeitCache(ByVal mitarbeiterID As ULong, ByVal startDate As Date, ByVal endDate As Date)
        HistorischeArbeitszeitManager.RefreshHistorischeArbeitszeitCache(mitarbeiterID, startDate, endDate)
    End Sub

    ''' <summary>
    ''' True only when the shadow table is both activated and switched on. This is the same
    ''' condition that IsWorkDay(user, dayDate) checks first.
    ''' </summary>
    Public Function IsShadowTabelleWorks() As Boolean
        Dim result As Boolean
        If HistorischeArbeitszeitManager.IsShadowTabelleAktiviert(False) AndAlso HistorischeArbeitszeitManager.ShadowTabelleIsON(False) Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Takes the answer from the cached shadow row only when the shadow table is active and on, the
    ''' cache is loaded, and dayDate falls in the range from the start date (included) to the end
    ''' date (excluded). Every other case, the shift-module branch included, uses the user's weekly
    ''' schedule.
    ''' </summary>
    Public Function IsWorkDay(ByVal user As AbsenceUser, ByVal dayDate As Date) As Boolean
        Dim result As Boolean = True

        If HistorischeArbeitszeitManager.IsShadowTabelleAktiviert(False) AndAlso HistorischeArbeitszeitManager.ShadowTabelleIsON(False) Then
            If HistorischeArbeitszeitManager.HistorischeArbeitszeitCache IsNot Nothing Then
                If HistorischeArbeitszeitManager.ShadowTabelleStartDate(False).HasValue AndAlso
                   dayDate >= HistorischeArbeitszeitManager.ShadowTabelleStartDate(False).Value AndAlso
                   HistorischeArbeitszeitManager.ShadowTabelleEndDate(False).HasValue AndAlso
                   dayDate < HistorischeArbeitszeitManager.ShadowTabelleEndDate(False).Value Then
                    ' The date is compared to DayDate with exact equality, so a dayDate that
                    ' carries a time of day finds no row and falls back to the weekly schedule.
                    If HistorischeArbeitszeitManager.HistorischeArbeitszeitCache.Exists(Function(shadow As WorkDayShadow) shadow.DayDate = dayDate) Then
                        result = HistorischeArbeitszeitManager.HistorischeArbeitszeitCache.Find(Function(shadow As WorkDayShadow) shadow.DayDate = dayDate).IsWorkDay
                    Else
                        result = user.IsWorkDay(dayDate.DayOfWeek)
                    End If
                Else
                    result = user.IsWorkDay(dayDate.DayOfWeek)
                End If
            Else
                result = user.IsWorkDay(dayDate.DayOfWeek)
            End If
        ElseIf HistorischeArbeitszeitManager.IsSchichtenModulAktiv(False) Then
            result = user.IsWorkDay(dayDate.DayOfWeek)
        Else
            result = user.IsWorkDay(dayDate.DayOfWeek)
        End If

        Return result
    End Function

    ''' <summary>
    ''' The first holiday that falls on dayDate decides the result. A "Ja"/"Yes" label, with or
    ''' without "(1/2)", marks a holiday and passes back its VacationSubtractionValue. "Nein"/"No"
    ''' returns False but still passes back the value, and any other label returns True while
    ''' leaving the ByRef value as the caller set it.
    ''' </summary>
    Private Function IstFeiertag(ByVal usr As AbsenceUser, ByVal dayDate As Date, ByRef vacationSubstrValue As Decimal) As Boolean
        Dim result As Boolean = False

        If usr IsNot Nothing AndAlso usr.ActualRegionHolidays IsNot Nothing Then
            For Each holiday As CalendarDate In usr.ActualRegionHolidays
                If holiday.GetHolidayValue(dayDate.Year) = dayDate Then
                    result = True
                    ' German and English labels are both checked, so either spelling gives the
                    ' same result.
                    If holiday.IsVacationLabel = "Ja" OrElse holiday.IsVacationLabel = "Ja (1/2)" Then
                        vacationSubstrValue = holiday.VacationSubtractionValue
                    ElseIf holiday.IsVacationLabel = "Yes" OrElse holiday.IsVacationLabel = "Yes (1/2)" Then
                        vacationSubstrValue = holiday.VacationSubtractionValue
                    ElseIf holiday.IsVacationLabel = "Nein" OrElse holiday.IsVacationLabel = "No" Then
                        ' A matching "Nein" holiday is treated like an ordinary day, so in
                        ' EntryDaysCalculate a working day with such a holiday still gets 1.
                        result = False
                        vacationSubstrValue = holiday.VacationSubtractionValue
                    End If
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Marks an entry for recalculation with the logged user's id.
    ''' </summary>
    Public Sub SetCalendarEntryRecalculationStatus(ByVal calEntry As CalendarEntry)
        Dim commandText As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.SQLServer
                commandText = String.Format(My.Resources.MSSQL_SetRecalculationStatus, LoggedUser.ID, calEntry.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        ' Errors are logged and not rethrown, so the caller cannot tell whether the status was
        ' set. SetCalendarEntryDays, by contrast, rethrows.
        Try
            If Not String.IsNullOrEmpty(commandText) Then
                _connection.ThreadSafeQueryCommand(commandText, True)
            End If
        Catch ex As Exception
            AppLogManager.Error(ex)
        End Try
    End Sub

#End Region

#Region "Vertretung"

    ''' <summary>
    ''' Returns the context ids of a group's active, undeleted context links of type 2 that are
    ''' valid on refDatum.
    ''' </summary>
    Private Function GetUserDerGruppe(ByVal GruppeId As Long, ByVal refDatum As DateTime) As List(Of Long)

        Dim freuschenGruppe As List(Of Long) = New List(Of Long)
        Dim commandText As String = String.Empty
        Dim Cpt As New Cryptor

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.SQLServer
                Dim stringToExecute As String = "SELECT kontextId, gueltigVon, gueltigBis FROM [Gruppe_Kontext] WHERE kontextTypId = {0} AND gruppeId = {1} AND aktiv = 1 AND geloescht = 0 "

                commandText = String.Format(stringToExecute, 2, GruppeId)
            Case Else
                'Has to be ported for DB2
                Throw New NotImplementedException()
        End Select


        Dim reader As DataTableReader
        reader = _connection.ThreadSafeQueryCommand(commandText, True).CreateDataReader()

        While reader.Read

            Dim machKontextId As Long = CLng(SafeReaders.GetValueAsStringOrNull(reader, "kontextId"))
            Dim machVon As Date = CDate(SafeReaders.GetValueAsString(reader, "gueltigVon"))
            Dim machBis As String = SafeReaders.GetValueAsStringOrNull(reader, "gueltigBis")

            Dim machBisNullable As Nullable(Of Date) = Nothing
            ' A gueltigBis value that cannot be parsed is logged and left empty, so that row
            ' counts as open-ended and is included if it has already started.
            If Not String.IsNullOrWhiteSpace(machBis) Then
                'Falls machBis als 'Dinstag, 22. Juni. 2021' key in resourcen Liegt wird dieser ohne Exception übersprungen
                Try : machBisNullable = CDate(machBis) : Catch ex As Exception : AppLogManager.Important("GetUserDerGruppe; normal ignore ???") : End Try
            End If

            ' Both bounds include refDatum. For example, a link valid until the same moment as
            ' refDatum is still included.
            If machVon <= refDatum Then
                If Not machBisNullable.HasValue Then ' unbekrenzt 
                    freuschenGruppe.Add(machKontextId)
                ElseIf machBisNullable.HasValue AndAlso machBisNullable.Value >= refDatum Then
                    freuschenGruppe.Add(machKontextId)
                End If
            End If
        End While
        reader.Close()

        Return freuschenGruppe
    End Function

    ''' <summary>
    ''' Ermittelt welche Stellvertreter Gruppe der User als Stellvertreter vertritt
    ''' </summary>
    Public Function GetStellvertreterGruppe(ByVal usr As UserManagement.User) As Int64
        ' Returns 0 when the user row is missing, the column is empty, or the value is not a
        ' number.
        Dim userId As ULong = usr.ID
        Dim Gruppe As Int64 = 0
        Dim commandText As String = String.Empty
        Dim Cpt As New Cryptor

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException()
            Case DbEngine.SQLServer
                Dim stringToExecute As String = "SELECT StellvertreterGruppe FROM [User] WHERE userID = '{0}'"

                commandText = String.Format(stringToExecute, userId)
            Case Else
                'Has to be ported for DB2
                Throw New NotImplementedException()
        End Select


        Dim reader As DataTableReader
        reader = _connection.ThreadSafeQueryCommand(commandText, True).CreateDataReader()

        ' If several rows came back, the last parsable value would win. A value that fails to
        ' parse is logged and leaves the previous result in place.
        While reader.Read
            Dim tmpGruppe As String = SafeReaders.GetValueAsStringOrNull(reader, "StellvertreterGruppe")
            If Not String.IsNullOrWhiteSpace(tmpGruppe) Then
                Try
                    Gruppe = CLng(tmpGruppe)
                Catch ex As Exception
                    AppLogManager.Error(ex)
                End Try
            End If
        End While

        reader.Close()

        Return Gruppe
    End Function

#End Region

    ''' <summary>
    ''' Nimmt den Kalendereintrag mit Neurechnung auf jeden Fall
    ''' </summary>
    Public Sub RecalculateCalendarEntry(ByVal calEntry As CalendarEntry, Optional isUserRecalculation As Boolean = False)

        ' Forces a full save with the status "RECALCULATION" and passes isUserRecalculation
        ' through.
        SetCalendarEntry(calEntry, "RECALCULATION", False, "", False, "",
                         Nothing, isUserRecalculation, False, Nothing, True)

    End Sub


#Region "Transaction"

    ''' <summary>
    ''' BeginTransaction and CloseTransaction delegate directly to the shared connection and return
    ''' its success flag.
    ''' </summary>
    Public Function BeginTransaction() As Boolean
        Return _connection.BeginTransaction()
    End Function

    Public Function CloseTransaction() As Boolean
        Return _connection.CloseTransaction()
    End Function

    ''' <summary>
    ''' Runs a caller-supplied command through the same connection call, with the same True flag
    ''' that the other writes in this class use.
    ''' </summary>
    Public Function ExecuteTransactionCommand(ByVal command As String) As DataTable
        Return _connection.ThreadSafeQueryCommand(command, True)
    End Function

#End Region

End Class
