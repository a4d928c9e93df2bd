''' <summary>
''' The own entries of a logged-in user, which GetCalendarEntriesOfUsers takes from the session's
''' cache of that user's entries.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class CalendarEntriesOfLoggedUserTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
        db.Team()
    End Sub

    <Fact>
    Public Sub TheFirstRequestOfANewSessionGivesTheEntriesOfItsWholeRange()
        Dim team = _db.Team()
        ' More than thirteen months ahead.
        Dim monday As Date = Date.Today.AddMonths(16)
        While monday.DayOfWeek <> DayOfWeek.Monday
            monday = monday.AddDays(1)
        End While
        Dim entryId = _db.Approved(team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(1))

        ' A session of its own, so that this is its first request.
        Dim session As New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, _db.ConnectionString)
        Dim message As String = String.Empty
        Assert.True(session.AuthenticateUser(team.Member.ID, AbsenceDatabaseFixture.UserPassword, message), message)
        Dim member = session.GetUser(team.Member.ID, False, False, True, False, False, 1)
        Dim entries = session.GetCalendarEntriesOfUsers({member}, Date.Today, monday.AddDays(6))

        Assert.Contains(entries, Function(e) e.ID = entryId)
    End Sub

End Class
