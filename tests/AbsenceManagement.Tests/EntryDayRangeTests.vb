''' <summary>
''' The days of an entry with the share of a day each one counts, as CreateEntryDateRangeForUser
''' lays them out from the user's week schedule and holidays.
''' </summary>
Public Class EntryDayRangeTests

    ''' <summary>A user working Monday to Friday, 8 hours a day.</summary>
    Private Shared Function OfficeWorker() As AbsenceUser
        Dim usr As New AbsenceUser(7UL, "Muster", "Erika")
        usr.WorkDays = New WorkDayList()
        For Each weekDay As WorkWeekDay In {WorkWeekDay.Montag, WorkWeekDay.Dienstag, WorkWeekDay.Mittwoch, WorkWeekDay.Donnerstag, WorkWeekDay.Freitag}
            usr.WorkDays.Add(New WorkDay(weekDay, 480))
        Next
        Return usr
    End Function

    Private Shared Function Holiday(day As Date, subtraction As Decimal) As CalendarDate
        Return New CalendarDate() With {.DateValue = day, .VacationSubtractionValue = subtraction}
    End Function

    Private Shared Function Multipliers(days As List(Of CalendarEntryDay)) As Decimal()
        Return days.Select(Function(d) d.DayMultiplier).ToArray()
    End Function

    <Fact>
    Public Sub EveryDayOfTheRangeIsListedOnceInOrder()
        ' Thursday 7 January to Tuesday 12 January 2021, times of day do not matter.
        Dim days = AbsenceManager.CreateEntryDateRangeForUser(OfficeWorker(), #1/7/2021 9:30:00 AM#, #1/12/2021 8:00:00 AM#)
        Assert.Equal({#1/7/2021#, #1/8/2021#, #1/9/2021#, #1/10/2021#, #1/11/2021#, #1/12/2021#}, days.Select(Function(d) d.DayDate).ToArray())
    End Sub

    <Fact>
    Public Sub WorkDaysCountOneAndDaysOutsideTheScheduleAreLeftToTheEntryCalculation()
        ' Friday, Saturday, Sunday, Monday: weekend days count 1 here, EntryDaysCalculate decides
        ' on them for whole-day entries.
        Dim days = AbsenceManager.CreateEntryDateRangeForUser(OfficeWorker(), #1/8/2021#, #1/11/2021#)
        Assert.Equal({1D, 1D, 1D, 1D}, Multipliers(days))

        ' A second Monday row without work time wins over the first one.
        Dim usr = OfficeWorker()
        usr.WorkDays.Add(New WorkDay(WorkWeekDay.Montag, 0))
        Assert.Equal({0D}, Multipliers(AbsenceManager.CreateEntryDateRangeForUser(usr, #1/11/2021#, #1/11/2021#)))

        ' Without a schedule every day counts.
        Dim noSchedule As New AbsenceUser(8UL, "Muster", "Max") With {.WorkDays = Nothing}
        Assert.Equal({1D, 1D}, Multipliers(AbsenceManager.CreateEntryDateRangeForUser(noSchedule, #1/11/2021#, #1/12/2021#)))
    End Sub

    <Fact>
    Public Sub HolidaysOnWorkDaysCountTheirSmallestSubtractionValue()
        Dim usr = OfficeWorker()
        ' New Year (a Friday) is a full holiday, Wednesday 6 January a half one, and a second
        ' rule on the same Wednesday charges a whole day: the smaller value counts.
        usr.ActualRegionHolidays.Add(Holiday(#1/1/2021#, 0D))
        usr.ActualRegionHolidays.Add(Holiday(#1/6/2021#, 0.5D))
        usr.ActualRegionHolidays.Add(Holiday(#1/6/2021#, 1D))
        ' A holiday on a Saturday changes nothing: the day is outside the schedule.
        usr.ActualRegionHolidays.Add(Holiday(#1/2/2021#, 0D))

        Dim days = AbsenceManager.CreateEntryDateRangeForUser(usr, #1/1/2021#, #1/6/2021#)
        Assert.Equal({0D, 1D, 1D, 1D, 1D, 0.5D}, Multipliers(days))
    End Sub

    <Fact>
    Public Sub RangeEndingBeforeItStartsGivesOneDayWorthNothing()
        Dim days = AbsenceManager.CreateEntryDateRangeForUser(OfficeWorker(), #1/12/2021#, #1/11/2021#)
        Assert.Single(days)
        Assert.Equal(#1/12/2021#, days(0).DayDate)
        Assert.Equal(0D, days(0).DayMultiplier)
    End Sub

End Class
