' The shared flags of VacationYearStatistics are switched by some tests: no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the calendar entries the tests work on, without a database.
''' </summary>
Friend Module TestData

    Public Function EntryType(calClass As String, chargeValue As Decimal, Optional isAbsence As Boolean = True) As CalendarEntryType
        Return New CalendarEntryType() With {.ID = 1, .CalClass = calClass, .ChargeValue = chargeValue, .IsAbsence = isAbsence}
    End Function

    ''' <summary>
    ''' An entry of the given type and status whose days, from firstDay on, carry the given
    ''' multipliers one after another.
    ''' </summary>
    Public Function Entry(type As CalendarEntryType, status As String, firstDay As Date, ParamArray multipliers() As Decimal) As CalendarEntry
        Dim ce As New CalendarEntry(firstDay, firstDay.AddDays(multipliers.Length - 1), 1UL, type, New AbsenceUser(7UL, "Muster", "Erika"))
        ce.EntryDayTime = New CalendarEntryDayTime("ALL_DAY", "")
        ce.ChangeEntries.Add(New CalendarEntryChange(status))
        For i As Integer = 0 To multipliers.Length - 1
            ce.EntryDays.Add(New CalendarEntryDay(firstDay.AddDays(i), multipliers(i)))
        Next
        Return ce
    End Function

    ''' <summary>A leave entry (LEAVESUB_ABSENCE, one day charged per day) of the given status.</summary>
    Public Function Leave(status As String, firstDay As Date, ParamArray multipliers() As Decimal) As CalendarEntry
        Return Entry(EntryType("LEAVESUB_ABSENCE", -1D), status, firstDay, multipliers)
    End Function

End Module
