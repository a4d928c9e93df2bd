''' <summary>
''' Entries reaching past the range a calculation loaded are cut to that range.
''' </summary>
Public Class CutEntryForCalculationTests

    <Fact>
    Public Sub EntryInsideItsRangeIsReturnedAsItIs()
        Dim ce = Leave("APPROVAL", #12/28/2020#, 1D, 1D, 1D)
        Assert.Same(ce, AbsenceManager.CutEntryForCalculation(ce))

        ce.CutStart = #12/28/2020#
        ce.CutEnd = #12/30/2020#
        Assert.Same(ce, AbsenceManager.CutEntryForCalculation(ce))
    End Sub

    <Fact>
    Public Sub EntryReachingPastItsRangeBecomesACopyOfTheCutPart()
        Dim ce = Leave("APPROVAL", #12/28/2020#, 1D, 1D, 1D, 0D, 1D, 1D)
        ce.ID = 99UL
        ce.Comment = "Jahreswechsel"
        ce.SerialID = 5UL
        ce.CutStart = #1/1/2021#
        ce.CutEnd = #12/31/2021#

        Dim cut = AbsenceManager.CutEntryForCalculation(ce)

        Assert.NotSame(ce, cut)
        Assert.Equal(#1/1/2021#, cut.EntryStart)
        Assert.Equal(#12/31/2021#, cut.EntryEnd)
        Assert.True(cut.ManualIfNoDays)
        Assert.False(ce.ManualIfNoDays)
        Assert.Equal(99UL, cut.ID)
        Assert.Same(ce.Type, cut.Type)
        Assert.Equal("Jahreswechsel", cut.Comment)
        Assert.Equal(5UL, cut.SerialID)
        ' The status and the calculated days stay those of the whole entry.
        Assert.True(cut.IsCompleted)
        Assert.Same(ce.EntryDays, cut.EntryDays)
        ' So the charge of a year is still taken from the days of that year only.
        Assert.Equal(-2D, cut.GetChargeValueInTimeRange(#1/1/2021#, #12/31/2021#, Date.MinValue))
        ' The original is untouched.
        Assert.Equal(#12/28/2020#, ce.EntryStart)
    End Sub

End Class
