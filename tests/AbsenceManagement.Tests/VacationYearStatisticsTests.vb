''' <summary>
''' The leave account of one year: entitlement, approved and requested leave, expiry of carried
''' leave and what remains.
''' </summary>
Public Class VacationYearStatisticsTests

    ''' <summary>
    ''' The year 2020 with carried leave expiring on 31 March, 30 days annual leave and 5 days
    ''' carried: 3 days approved in February, 10 days approved in May, 1 day requested in June.
    ''' </summary>
    Private Shared Function Year2020() As VacationYearStatistics
        Dim stats As New VacationYearStatistics With {
            .YearNumber = 2020,
            .YearStartDate = #1/1/2020#,
            .YearEndDate = #12/31/2020#,
            .AnnualLeave = 30D,
            .CarriedLeave = 5D}
        stats.ExpiryDate = #3/31/2020#
        stats.UserEntries.Add(Leave("APPROVAL", #2/3/2020#, 1D, 1D, 1D))
        stats.UserEntries.Add(Leave("APPROVAL", #5/4/2020#, 1D, 1D, 1D, 1D, 1D, 1D, 1D, 1D, 1D, 1D))
        stats.UserEntries.Add(Leave("APPLICATION", #6/8/2020#, 1D))
        Return stats
    End Function

    <Fact>
    Public Sub ExpiryDateIsMovedIntoTheStatisticsYear()
        Dim stats As New VacationYearStatistics With {.YearNumber = 2021}
        stats.ExpiryDate = #3/31/2019#
        Assert.Equal(#3/31/2021#, stats.ExpiryDate.Value)

        stats.ExpiryDate = Nothing
        Assert.False(stats.ExpiryDate.HasValue)
    End Sub

    <Fact>
    Public Sub EntitlementAddsAllSourcesAndSubtractsLeavePaidBeforeExpiry()
        Dim stats = Year2020()
        stats.Zusatzurlaub = 2D
        stats.SpecialLeave = 1D
        stats.LeavePaidBeforeExpiry = 1D
        ' A leave modifier (LEAVEMOD_PRESENCE) adds its charged days when approved.
        stats.UserEntries.Add(Entry(EntryType("LEAVEMOD_PRESENCE", 1D, False), "APPROVAL", #7/1/2020#, 1D, 1D))
        stats.UserEntries.Add(Entry(EntryType("LEAVEMOD_PRESENCE", 1D, False), "APPLICATION", #7/6/2020#, 1D))

        Assert.Equal(2D, stats.LeaveModifiersTotal)
        Assert.Equal(30D + 2D + 1D + 2D + 5D - 1D, stats.LeaveEntitlement)

        stats._LeaveEntitlement = 12D
        Assert.Equal(12D, stats.LeaveEntitlement)
    End Sub

    <Fact>
    Public Sub ApprovedAndRequestedLeaveCountOnlyLeaveEntriesOfTheirStatus()
        Dim stats = Year2020()
        ' Neither a disapproved leave entry nor an approved entry of another class is leave taken.
        stats.UserEntries.Add(Leave("DISAPPROVAL", #8/3/2020#, 1D, 1D))
        stats.UserEntries.Add(Entry(EntryType("SICKNESS", -1D), "APPROVAL", #9/1/2020#, 1D))
        ' Only the days up to the day before expiry count before expiry: 30 March here.
        stats.UserEntries.Add(Leave("APPROVAL", #3/30/2020#, 1D, 1D, 1D))

        Assert.Equal(3D + 1D, stats.LeaveSubtractionsApproved)
        Assert.Equal(3D + 10D + 3D, stats.LeaveSubtractionsApprovedEndYear)
        ' The request lies in June, after expiry: it counts for the whole year only.
        Assert.Equal(0D, stats.LeaveSubtractionsRequested)
        Assert.Equal(1D, stats.LeaveSubtractionsRequestedEndYear)
        Assert.Equal("0 / 1", stats.BeantragtText(True))
        Assert.Equal("4 / 16", stats.GenemigtText(True))
        Assert.Equal("16", stats.GenemigtText(False))
    End Sub

    <Fact>
    Public Sub CarriedLeaveNotUsedBeforeExpiryExpires()
        Dim stats = Year2020()
        stats.LeavePaidBeforeExpiry = 1D
        ' 5 carried - 1 paid - 3 taken before expiry.
        Assert.Equal(1D, stats.ExpiredLeave)

        stats.UserEntries.Add(Leave("APPROVAL", #3/2/2020#, 1D, 1D, 1D))
        ' More taken than carried: nothing expires, never less than nothing.
        Assert.Equal(0D, stats.ExpiredLeave)

        stats.ExpiryDate = Nothing
        Assert.Equal(0D, stats.ExpiredLeave)
    End Sub

    <Fact>
    Public Sub LeaveTakenAcrossExpiryCountsUpToExpiryUnlessCalculatedWhole()
        Dim stats = Year2020()
        stats.UserEntries.Add(Leave("APPROVAL", #3/30/2020#, 1D, 1D, 1D))
        Assert.Equal(3D + 1D, stats.LeaveSubtractionsBeforeExpiry)

        Try
            VacationYearStatistics.CalculatePartially = False
            Assert.Equal(3D + 3D, stats.LeaveSubtractionsBeforeExpiry)
        Finally
            VacationYearStatistics.CalculatePartially = True
        End Try
    End Sub

    <Fact>
    Public Sub RequestedLeaveCountsBeforeExpiryOnlyWhenRequestedAreCalculated()
        Dim stats = Year2020()
        stats.UserEntries.Add(Leave("APPLICATION", #3/9/2020#, 1D, 1D))
        Assert.Equal(3D, stats.LeaveSubtractionsBeforeExpiry)

        Try
            VacationYearStatistics.CalculateRequested = True
            Assert.Equal(5D, stats.LeaveSubtractionsBeforeExpiry)
        Finally
            VacationYearStatistics.CalculateRequested = False
        End Try
    End Sub

    <Fact>
    Public Sub RemainingLeaveDeductsExpiredLeaveOnceExpiryHasPassed()
        Dim stats = Year2020()
        ' 35 entitled - 2 expired - 13 approved; the request is not deducted.
        Assert.Equal(20D, stats.LeaveRemaining)

        stats.CalculateRequestedEx = True
        Assert.Equal(19D, stats.LeaveRemaining)

        ' A year whose expiry lies ahead keeps its carried leave.
        Dim nextYear As Integer = Date.Now.Year + 1
        Dim ahead As New VacationYearStatistics With {
            .YearNumber = nextYear,
            .YearStartDate = New Date(nextYear, 1, 1),
            .YearEndDate = New Date(nextYear, 12, 31),
            .AnnualLeave = 30D,
            .CarriedLeave = 5D}
        ahead.ExpiryDate = New Date(nextYear, 3, 31)
        ahead.UserEntries.Add(Leave("APPROVAL", New Date(nextYear, 2, 2), 1D, 1D, 1D))
        Assert.Equal(2D, ahead.ExpiredLeave)
        Assert.Equal(32D, ahead.LeaveRemaining)
    End Sub

    <Fact>
    Public Sub RemainingOnDueDateCountsApprovedLeaveUpToTheCalculationDate()
        Dim stats = Year2020()
        stats.CalculationDate = #4/30/2020#
        ' 35 entitled - 2 expired - 3 approved up to 30 April.
        Assert.Equal(30D, stats.LeaveRemainingOnDueDate)
        Assert.Equal(3D, stats.LeaveSubstractionsApprovedUptoDueDate)
        Assert.Equal(10D, stats.LeaveSubstractionsApprovedAfterDueDate)
    End Sub

End Class
