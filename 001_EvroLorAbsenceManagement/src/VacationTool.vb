Imports EvroLor.UserManagement
Imports EvroLor.Utils

''' <summary>
''' Singleton whose shared AbsenceManager reference is taken when the instance is created at type
''' initialisation.
''' </summary>
Public Class VacationTool
    Private Shared _manager As AbsenceManager

#Region "Singleton"

    Private Shared _vacationTool As New VacationTool()

    Private Sub New()
        _manager = AbsenceManager.Instance
    End Sub

    Public Shared ReadOnly Property Instance As VacationTool
        Get
            Return _vacationTool
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Repairs a user's stored yearly leave limits. It clears Imported on the latest year, inserts
    ''' missing years from 2015 on, and refreshes the overtime carry-over for years from the current
    ''' one on. Users with ID 0 are skipped.
    ''' </summary>
    Public Sub FixDbEntries(usr As AbsenceUser, currentYear As Integer)

        If usr.ID = 0 Then Return

        Dim yearlist As List(Of Integer) = _manager.GetUsersYearsList(usr, False)

        ' yearlist(0) is taken as the latest year. With no years this is 0, which matches no
        ' listed year.
        Dim latestYear As Integer = If(yearlist.Count > 0, yearlist.Item(0), 0)
        Dim vYear, previousYear As Integer
        Dim vData As VacationLimitItem
        Dim fullUsr As AbsenceUser
        Dim isDirty, isYDirty As Boolean
        Dim usersCalendarList As CalendarDateList
        isDirty = False
        usersCalendarList = GetUsersCalendarEntries(usr.ID)

        ' List.Remove drops only the first occurrence of 2200.
        If yearlist.Contains(2200) Then yearlist.Remove(2200)

        For Each item As Integer In yearlist
            'item = Jahr - Kalenderjahr
            vYear = item

            Dim startDate = New DateTime(vYear, 1, 1)
            Dim endDate = New DateTime(vYear, 12, 31, 23, 59, 59)

            isYDirty = False

            ' Loads the user's figures for all of vYear, up to 23:59:59 on 31 December.
            fullUsr = _manager.GetUserWithFullCalculationDetailsEx(usr.ID, startDate, endDate, False)

            'get vacation data for item
            vData = _manager.GetVacationLimit(fullUsr, vYear)

            If vYear = latestYear Then
                'latest year
                If vData.Imported Then
                    vData.Imported = False
                    isDirty = True
                    _manager.SetVacationLimit(fullUsr, vYear, vData, False)
                End If
            Else

                If vYear >= 2015 Then
                    'fill missing years
                    For i As Integer = previousYear + 1 To vYear - 1 ' item=Jahr, Kalenderjahr || missingyear=Jahr, Kalenderjahr
                        'year between latest year and startyear not in database
                        'insert missing year
                        isDirty = True

                        Dim missingData As New VacationLimitItem
                        missingData.VacationYear = i
                        Dim missingUsr As AbsenceUser = _manager.GetUserWithFullCalculationDetailsEx(usr.ID, New DateTime(i, 1, 1), New DateTime(i, 12, 31), False)

                        If FixMissingYear(missingUsr, i, missingData, usersCalendarList) Then
                            _manager.SetVacationLimit(missingUsr, i, missingData, False)
                        End If

                    Next
                End If

                If vData.Imported Then
                    isDirty = True
                End If

                ' isDirty is never reset inside the loop, so once set it stays set for every later
                ' year.
                If isDirty Then
                    If vYear >= Date.Now.Year Then
                        isYDirty = FixOverTime(fullUsr, vYear, vData) OrElse isYDirty
                    End If
                End If

                If isYDirty Then
                    'year does not seem to be complete / correct or not up to date -> recalculate
                    _manager.SetVacationLimit(fullUsr, vYear, vData, False)
                End If
            End If

            previousYear = vYear
        Next

        'always keep current year up to date, just in case
        If Not _manager.YearHasData(usr, currentYear) Then
            vData = New VacationLimitItem
            vData.VacationYear = currentYear

            fullUsr = _manager.GetUserWithFullCalculationDetailsEx(usr.ID, New DateTime(currentYear, 1, 1), New DateTime(currentYear, 12, 31), False)

            If FixMissingYear(fullUsr, currentYear, vData, usersCalendarList) Then
                _manager.SetVacationLimit(fullUsr, currentYear, vData, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recalculates carry-over and overtime into vData, then sets the expiry to 2200-01-01 unless
    ''' the loaded user has a different LeaveExpiration. It returns True whatever RecalculateYear
    ''' reports, so callers always save.
    ''' </summary>
    Private Function FixMissingYear(usr As AbsenceUser, year As Integer, ByRef vData As VacationLimitItem, calendarList As CalendarDateList) As Boolean
        RecalculateYear(usr, year, vData, calendarList)
        vData.OverTimeLeaveOfPrevYear = Me.CalculateOverTimeSumOfPrevYear(usr, year)
        vData.VacationExpiryDate = New DateTime(2200, 1, 1)

        ' When LeaveExpiration is Nothing, the lifted <> yields Nothing, and If treats that as
        ' False, so 2200-01-01 stays.
        If usr.ActualCalendarEntries.LeaveExpiration <> vData.VacationExpiryDate Then
            vData.VacationExpiryDate = usr.ActualCalendarEntries.LeaveExpiration
        End If

        Return True
    End Function

    ''' <summary>
    ''' Derives the carry-over into year from the figures of year - 1. Returns True only when
    ''' LeaveOfPrevYear changed. Returns False without touching vData when year lies outside the
    ''' entry and retirement years.
    ''' </summary>
    Private Function RecalculateYear(usr As AbsenceUser, year As Integer, ByRef vData As VacationLimitItem, calendarList As CalendarDateList) As Boolean
        Dim imprtd As Boolean = False
        Dim startDate = New DateTime(year - 1, 1, 1)
        Dim endDate = New DateTime(year - 1, 12, 31)
        Dim fullUsr As AbsenceUser


        If year < usr.EntryDate.Year OrElse year > usr.RetirementDate.Year Then Return False

        fullUsr = _manager.GetUserWithFullCalculationDetailsEx(usr.ID, startDate, endDate, True, True, True)
        ' The region holidays are replaced by the user's own holiday dates before any remaining
        ' leave is computed from them.
        fullUsr.ActualRegionHolidays.Clear()
        fullUsr.ActualRegionHolidays.AddRange(calendarList)

        Dim leaveExpiration As Nullable(Of Date) = fullUsr.ActualCalendarEntries.LeaveExpiration
        Dim tmp As Decimal = 0

        ' A limit of 0 is taken as not set up. It falls back to DefaultAnnualLeave, or to
        ' SpareLeaveInDays when that is 0 too.
        If vData.VacationLimitInDays = 0 Then
            'hotfix for failed annualLeave setup
            vData.VacationLimitInDays = If(fullUsr.DefaultAnnualLeave = 0, fullUsr.ActualCalendarEntries.SpareLeaveInDays, fullUsr.DefaultAnnualLeave) 'Add SpareLeave
        End If

        ' special case - limit entries at end of year, but expiry at e.g. 31.01
        If Not leaveExpiration.HasValue OrElse Date.Now <= leaveExpiration Then

            'To fix non calculated applications ~ 31.12.2019
            tmp = Decimal.Add(fullUsr.ActualCalendarEntries.GetRemainingLeaveInDays(_manager.GetGlobalParameter("CALCULATE_APPLICATIONS", True) = "1"), fullUsr.ActualCalendarEntries.LeaveOfPrevYearInDays)
            ' Expiry not reached or not set: remaining 10, carried 5 and paid 2 give 13.
            tmp = Decimal.Subtract(tmp, fullUsr.ActualCalendarEntries.LeavePaidInDays)
        Else
            'To fix non calculated applications ~ 31.12.2019
            tmp = Decimal.Add(fullUsr.ActualCalendarEntries.GetRemainingLeaveInDays(_manager.GetGlobalParameter("CALCULATE_APPLICATIONS", True) = "1"), Decimal.Subtract(fullUsr.ActualCalendarEntries.LeaveOfPrevYearInDays, fullUsr.ActualCalendarEntries.ExpiredLeaveInDays))
            ' Expiry passed, so expired days drop out: remaining 10, carried 5 of which 3 expired,
            ' and paid 2 give 10.
            tmp = Decimal.Subtract(tmp, fullUsr.ActualCalendarEntries.LeavePaidInDays)
            Dim expiredLeave As Decimal = fullUsr.ActualCalendarEntries.ExpiredLeaveInDays
        End If

        If vData.LeaveOfPrevYear <> tmp Then
            vData.LeaveOfPrevYear = tmp
            imprtd = True
        End If

        Return imprtd
    End Function

    ''' <summary>
    ''' Fills OverTimeLeaveOfPrevYear only while it is 0 and the recalculated sum is not. A stored
    ''' non-zero value is never replaced here. True means vData changed and needs saving.
    ''' </summary>
    Public Function FixOverTime(usr As AbsenceUser, year As Integer, ByRef vData As VacationLimitItem) As Boolean
        Dim overTimeLeaveOfPrevYear As Decimal

        overTimeLeaveOfPrevYear = Me.CalculateOverTimeSumOfPrevYear(usr, year)

        If vData.OverTimeLeaveOfPrevYear = 0 AndAlso overTimeLeaveOfPrevYear <> 0 Then
            'reset over time leave if not matching all previous years
            vData.OverTimeLeaveOfPrevYear = overTimeLeaveOfPrevYear
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Overtime carried into year is the stored carry-over into year - 1 plus the overtime booked
    ''' during year - 1. For example, 12 h carried into 2022 plus 5 h booked in 2022 give 17 h for
    ''' 2023.
    ''' </summary>
    Public Function CalculateOverTimeSumOfPrevYear(usr As AbsenceUser, year As Integer) As Decimal
        Dim previousYear = year - 1
        Dim overTimeEntries As New CalendarEntryList
        Dim startDate = New DateTime(previousYear, 1, 1)
        Dim endDate = New DateTime(previousYear, 12, 31)

        Dim overTimeLeaveOfPrevYear As Decimal = _manager.GetOverTimeLeaveOfPrevYearInHours(usr, previousYear)
        overTimeEntries = _manager.GetOvertimeEntriesOfUser(usr, startDate, endDate, False, False, True)

        Return Decimal.Add(overTimeLeaveOfPrevYear, overTimeEntries.TotalOvertimeInHours)
    End Function

    ''' <summary>
    ''' Calculates Overtime by getting all data for the prev years starting from the oldest found until the given [year].
    ''' </summary>
    ''' <param name="usr">Absence User with all Imports etc.</param>
    ''' <param name="year">Calendar year. The year up to which the overtime should be calculated.</param>
    ''' <param name="repairDbEntries">False for just calculating the overtime on-the-fly. True when actually fixing entries which might have changed due to ignored entries or other stuff.</param>
    Public Function CalculateOverTimeLeaveOfPrevYears(usr As AbsenceUser, year As Integer, Optional repairDbEntries As Boolean = False, Optional startYear As Integer = 1900) As Decimal
        Dim yearlist As List(Of Integer) = _manager.GetUsersYearsList(usr, False)

        Dim currentYear As Integer
        Dim startDate, endDate As DateTime
        Dim entries As New CalendarEntryList
        Dim overTimeLeaveOfPrevYear As Decimal
        Dim previousOvertime As Decimal

        ' Returns 0 when the user has no years, or has exactly one year that is not year.
        If (yearlist.Count = 0) Or (yearlist.Count = 1 AndAlso Not yearlist(0) = year) Then Return 0

        If startYear > 1900 Then
            'remove every year below <startYear>
            yearlist.RemoveAll(Function(x As Integer) x < startYear)
        End If

        If yearlist.Count = 0 Then Return 0

        'first in list is the earliest year in db.
        overTimeLeaveOfPrevYear = _manager.GetOverTimeLeaveOfPrevYearInHours(usr, yearlist(0))

        ' previousOvertime is the running sum before the current year's entries are added, which
        ' is the value that year should have stored.
        previousOvertime = overTimeLeaveOfPrevYear

        For Each y In yearlist
            currentYear = y

            ' Stops at the first year not before year, so the sum covers only the years visited up
            ' to there.
            If currentYear >= year Then Exit For

            startDate = New Date(currentYear, 1, 1)
            endDate = New Date(currentYear, 12, 31, 23, 59, 59)
            entries = _manager.GetOvertimeEntriesOfUser(usr, startDate, endDate, False, False, True)

            'hotfix current year value is wrong or some data is missing!
            'inserting the current years overtime sum of all past years into
            'the next years database value.
            overTimeLeaveOfPrevYear = Decimal.Add(overTimeLeaveOfPrevYear, entries.TotalOvertimeInHours)

            ' With repairDbEntries, a year whose stored carry-over differs from the running sum is
            ' overwritten with it. Without it, nothing is written.
            If repairDbEntries AndAlso Not _manager.GetOverTimeLeaveOfPrevYearInHours(usr, currentYear) = previousOvertime Then
                'year does seem to have the wrong overtime value which was calculated
                'differently in the past or something else.
                'Update db values with our recalculated sums and just being on the
                'safe side.
                _manager.SetRemainingOverTimeLeaveOfPrevYear(usr, currentYear, previousOvertime)
            End If

            previousOvertime = overTimeLeaveOfPrevYear
        Next

        'return recalculated sum
        Return overTimeLeaveOfPrevYear
    End Function

    ''' <summary>
    ''' Collects the dates of every holiday date list that includes the user. If the user appears
    ''' twice in one list, that list's dates are added twice. The result is empty when the user is
    ''' in no list.
    ''' </summary>
    Public Function GetUsersCalendarEntries(userID As ULong) As CalendarDateList
        Dim holidays As DateListCollection = _manager.GetHolidays(0, False, True)
        Dim datelist As New CalendarDateList

        For Each dl As Datelist In holidays.GetAllDateListsRecursive
            For Each usr As User In dl.UserList
                If userID = usr.ID Then
                    datelist.AddRange(dl.GetAllDates)
                End If
            Next

        Next

        Return datelist
    End Function

End Class
