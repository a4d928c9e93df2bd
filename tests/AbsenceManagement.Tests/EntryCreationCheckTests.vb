''' <summary>
''' The checks a new entry goes through before it is saved: the user's employment dates, as the
''' web module's request runs them (TestEntryCreateRights), and the skill coverage of its days, as
''' the entry check of the shift module runs it.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class EntryCreationCheckTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        ' The data layer reads a shared static connection string, so each test class points it at
        ' the fixture's database when it is built.
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
    End Sub

    <Fact>
    Public Sub EntryEndingAfterTheLeavingDateIsAnErrorWhenTheParameterSaysError()
        Dim mgr = _db.Manager
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(33)
        ' The unit is built with ID -1 and takes the ID that SetOrganisationalUnit returns.
        Dim unit As New AbsenceOrganisationalUnit(-1, "Leaving department") With {.Parent = mgr.GetOrganisationalUnitByID(0)}
        unit.ID = mgr.SetOrganisationalUnit(unit)
        ' The leaving date is the Monday, so the Monday-to-Wednesday entry below runs two days
        ' past it.
        Dim leaver As New AbsenceUser(0UL, "Weg", "Walter") With {
            .LoginName = "walter.weg", .Email = "walter.weg@example.org", .OrgUnit = unit,
            .EntryDate = New Date(2000, 1, 1), .RetirementDate = monday, .Birthday = New Date(1970, 2, 3)}
        leaver.ID = mgr.SetUser(leaver, AbsenceDatabaseFixture.UserPassword)
        Assert.True(mgr.SetUserOrganisationalUnit(leaver, unit))

        Dim entry = _db.NewEntry(mgr, leaver, "LEAVESUB_ABSENCE", monday, monday.AddDays(2))
        ' The parameter is global in the shared database, so its old value is kept and put back in
        ' Finally; otherwise later tests would run with ERROR.
        Dim before As String = mgr.GetGlobalParameter("OUTSIDE_OF_EMPLOYMENT_DATES_ACTION", False)
        Assert.True(mgr.SetGlobalParameter("OUTSIDE_OF_EMPLOYMENT_DATES_ACTION", "ERROR"))
        Try
            Dim level = mgr.TestEntryCreateRights(entry, entry.User, New List(Of AbsenceUser) From {entry.User})
            ' HasFlag is used because the level is a set of flags that may carry warnings beside
            ' the error, and the level's text is shown on failure.
            Assert.True(level.HasFlag(EntryCreationWarningLevel.Error), level.ToString())
        Finally
            mgr.SetGlobalParameter("OUTSIDE_OF_EMPLOYMENT_DATES_ACTION", before)
        End Try
    End Sub

    <Fact>
    Public Sub OneDayAbsenceOfTheOnlyHolderLeavesTheSkillShort()
        Dim mgr = _db.Manager
        Dim team = _db.Team()
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(34)
        Dim skill As New Skill() With {.Name = "Forklift", .Active = True, .Availability = 1, .Percent = 1}
        ' The skill takes the ID that SetSkill returns, and a positive value shows it was stored.
        skill.ID = mgr.SetSkill(skill)
        Assert.True(skill.ID > 0)
        Assert.True(mgr.SetUserSkill(team.Member, skill))
        Try
            ' A one-day entry is stored from midnight to midnight of its day.
            Dim entry = _db.NewEntry(mgr, team.Member, "LEAVESUB_ABSENCE", monday, monday)
            Dim spans = mgr.CreateDateRangeUserAssociations(New List(Of EvroLor.UserManagement.User) From {entry.User}, entry)
            Dim shortSkills As New List(Of Skill)

            ' False reports a shortage, and the skills found short are added to the list passed
            ' in.
            Assert.False(mgr.TestSkillAttendanceOnDatesRG(entry.EntryStart, entry.EntryEnd, spans.Associations, shortSkills))
            Assert.Contains(shortSkills, Function(s) s.ID = skill.ID)
        Finally
            ' The holder's percent is set to 0 and the skill is saved inactive, so later tests on
            ' the shared database do not find this skill short.
            skill.Percent = 0
            mgr.SetUserSkill(team.Member, skill)
            skill.Active = False
            mgr.SetSkill(skill)
        End Try
    End Sub

End Class
