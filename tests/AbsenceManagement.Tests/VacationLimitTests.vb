''' <summary>
''' The stored vacation limits: a limit saved for a year the user has no row for yet, and the update
''' step that writes the carried-over leave of the current and later years anew.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class VacationLimitTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
    End Sub

    <Fact>
    Public Sub AFractionalVacationLimitIsStoredUnderGermanCulture()
        Dim mgr = _db.Manager
        Dim member = mgr.GetUser(_db.Team().Member.ID, False, False, True, False, False, 1)
        Dim culture = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim saved As Boolean
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
            saved = mgr.SetRemainingLeaveOfPrevYear(member, 2005, 1.5D, 27.5D, True)
        Finally
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.True(saved)

        Dim limit = mgr.GetVacationLimit(member, 2005)
        Assert.Equal(27.5D, limit.VacationLimitInDays)
        Assert.Equal(1.5D, limit.LeaveOfPrevYear)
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
