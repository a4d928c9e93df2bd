''' <summary>
''' The skill coverage of the days of a new absence, as the entry check of the shift module runs
''' it: the entry's days with its user taken as absent (CreateDateRangeUserAssociations), then
''' TestSkillAttendanceOnDatesRG.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class SkillCoverageTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
    End Sub

    <Fact>
    Public Sub OneDayAbsenceOfTheOnlyHolderLeavesTheSkillShort()
        Dim mgr = _db.Manager
        Dim team = _db.Team()
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(34)
        Dim skill As New Skill() With {.Name = "Forklift", .Active = True, .Availability = 1, .Percent = 1}
        skill.ID = mgr.SetSkill(skill)
        Assert.True(skill.ID > 0)
        Assert.True(mgr.SetUserSkill(team.Member, skill))
        Try
            ' A one-day entry is stored from midnight to midnight of its day.
            Dim entry = _db.NewEntry(mgr, team.Member, "LEAVESUB_ABSENCE", monday, monday)
            Dim spans = mgr.CreateDateRangeUserAssociations(New List(Of EvroLor.UserManagement.User) From {entry.User}, entry)
            Dim shortSkills As New List(Of Skill)

            Assert.False(mgr.TestSkillAttendanceOnDatesRG(entry.EntryStart, entry.EntryEnd, spans.Associations, shortSkills))
            Assert.Contains(shortSkills, Function(s) s.ID = skill.ID)
        Finally
            skill.Percent = 0
            mgr.SetUserSkill(team.Member, skill)
            skill.Active = False
            mgr.SetSkill(skill)
        End Try
    End Sub

End Class
