''' <summary>
''' The yearly leave limit record and what its constructors fill in.
''' </summary>
Public Class VacationLimitItemTests

    <Fact>
    Public Sub NewItemHasAnEmptyNoteAndIsNotManual()
        Dim item As New VacationLimitItem()
        Assert.Equal(String.Empty, item.VacationNote)
        Assert.Null(item.ExtraLeaveComment)
        Assert.False(item.ManuallySet)
        Assert.Equal(0UL, item.SetByUserID)
    End Sub

    <Fact>
    Public Sub ConstructorsTakeEveryValueAndTheNoteOnlyFromTheLongOne()
        Dim expiry As Date? = #3/31/2024#
        Dim item As New VacationLimitItem(2024, 30D, expiry, 4.5D, 12D, 2D, 1D, "Jubilaeum", True, 42UL)
        Assert.Equal(2024, item.VacationYear)
        Assert.Equal(30D, item.VacationLimitInDays)
        Assert.Equal(expiry, item.VacationExpiryDate)
        Assert.Equal(4.5D, item.LeaveOfPrevYear)
        Assert.Equal(12D, item.OverTimeLeaveOfPrevYear)
        Assert.Equal(2D, item.LeavePaid)
        Assert.Equal(1D, item.ExtraLeave)
        Assert.Equal("Jubilaeum", item.ExtraLeaveComment)
        Assert.True(item.Imported)
        Assert.Equal(42UL, item.SetByUserID)
        Assert.Equal(String.Empty, item.VacationNote)
        Assert.False(item.ManuallySet)

        Dim withNote As New VacationLimitItem(2024, 30D, Nothing, 0D, 0D, 0D, 0D, Nothing, False, "Notiz", 7UL)
        Assert.Equal("Notiz", withNote.VacationNote)
        Assert.Equal(7UL, withNote.SetByUserID)
        Assert.False(withNote.VacationExpiryDate.HasValue)
    End Sub

End Class
