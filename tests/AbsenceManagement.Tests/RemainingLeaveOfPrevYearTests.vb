''' <summary>
''' SetRemainingLeaveOfPrevYear with a vacation limit for a year the user has no row for yet.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class RemainingLeaveOfPrevYearTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
        db.Team()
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

End Class
