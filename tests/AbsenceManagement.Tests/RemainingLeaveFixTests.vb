''' <summary>
''' The update step that writes the carried-over leave of the current and later years anew
''' (FixRemainingLeaveOfFutureYears).
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class RemainingLeaveFixTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
    End Sub

    <Fact>
    Public Sub TheCurrentYearCarriesTheLeaveLeftAtTheEndOfThePreviousYear()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        Dim year As Integer = Date.Today.Year
        Dim member = mgr.GetUser(team.Member.ID, False, False, True, False, False, 1)
        ' 20 days in the previous year, none taken there; 30 days in the current year.
        Assert.True(mgr.SetVacationLimit(member, year - 1, 20D, Nothing, 0D, 0D, 0D))
        Assert.True(mgr.SetVacationLimit(member, year, 30D, Nothing, 0D, 0D, 0D))

        mgr.FixRemainingLeaveOfFutureYears(year)

        Assert.Equal(20D, mgr.GetVacationLimit(member, year).LeaveOfPrevYear)
    End Sub

End Class
