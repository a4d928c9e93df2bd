''' <summary>
''' A deputy's answer to the cancellation request of an entry the deputy stands in for.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class DeputyDisapprovalTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
    End Sub

    <Fact>
    Public Sub TheDeputysDisapprovalOfACancellationRequestIsStored()
        Dim team = _db.Team()
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(48)
        ' Applied for with the leader as deputy and approved by the administrator.
        Dim entry = _db.NewEntry(_db.Manager, team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(1))
        entry.Deputy = _db.Manager.GetUser(team.Leader.ID, False, False, True, False, False, 1)
        Dim message As String = String.Empty
        entry.ID = _db.Manager.SetCalendarEntry(entry, "CREATE", False, message, False)
        _db.Manager.SetCalendarEntry(entry, "APPLICATION", False, message, False)
        _db.Manager.SetCalendarEntry(entry, "APPROVAL", False, message, False)

        ' The deputy asks for the cancellation, then disapproves it.
        Dim leaderMgr = _db.LoggedIn(team.Leader)
        Dim approved = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal(entry.ID, leaderMgr.SetCalendarEntry(approved, "CANCELAPPLICATION", False, message))
        Dim requested = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal(DeputyStatus.Cancelationrequest, requested.deputyStatus1)
        Assert.Equal(entry.ID, leaderMgr.SetCalendarEntry(requested, "DEPUTYDISAPPROVAL", False, message))

        Dim answered = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal("DEPUTYDISAPPROVAL", answered.ActualStatus)
        Assert.Equal(DeputyStatus.Disapproved, answered.deputyStatus1)
    End Sub

End Class
