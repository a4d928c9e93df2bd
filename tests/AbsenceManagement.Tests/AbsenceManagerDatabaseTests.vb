Imports EvroLor.UserManagement

''' <summary>
''' The AbsenceManager on a fresh database made from the base schema (SQL Server stand-in), started
''' as the programs start it, and the jobs of the web module through its public methods: units,
''' users and leaders, entry types, an absence request from application to approval and
''' cancellation, the entries of a range, the leave account, and the error paths.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class AbsenceManagerDatabaseTests

    Private ReadOnly _db As AbsenceDatabaseFixture
    Private ReadOnly _logMark As Dictionary(Of String, Long)

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
        ' The team is made before the mark: its own errors fail it where it is made.
        db.Team()
        _logMark = LogErrors.Mark()
    End Sub

    ''' <summary>Nothing the test ran logged an error or a column its reader missed.</summary>
    Private Sub AssertNothingLogged()
        AssertNoErrors("The test", LogErrors.Since(_logMark))
    End Sub

    ''' <summary>A text of the manager's own resources (My.Resources of 001).</summary>
    Private Shared Function ManagerText(name As String) As String
        Return New Resources.ResourceManager("EvroLor.AbsenceManagement.Resources", GetType(AbsenceManager).Assembly).GetString(name)
    End Function

    Private Shared Sub AssertNoErrors(what As String, errors As List(Of String))
        Assert.True(errors.Count = 0, what & " logged errors:" & vbLf & String.Join(vbLf, errors))
    End Sub

    <Fact>
    Public Sub StartsOnTheFreshDatabaseWithTheDemoLicenceAndTheAdministrator()
        For Each pair In _db.StartErrors
            AssertNoErrors(pair.Key, pair.Value)
        Next
        Assert.True(_db.LoginResult, _db.LoginMessage)
        Assert.Equal(0UL, _db.AdminIdByLoginName)
        Dim admin = _db.Manager.LoggedUser
        Assert.Equal(0UL, admin.ID)
        Assert.True(admin.Authenticated)
        Assert.Equal("ADMIN", admin.LoginName)

        ' No licence row: the demo licence, and no optional module passes the check.
        Assert.Equal(0, CInt(_db.Scalar("SELECT COUNT(*) FROM License")))
        Assert.Empty(_db.Manager.EnabledModules)

        ' The update steps found nothing to do: the versions stay as the schema set them.
        Assert.Equal(2171, CInt(_db.Scalar("SELECT MAX(Version) FROM DBVersion")))
        Assert.Equal(1, CInt(_db.Scalar("SELECT COUNT(*) FROM DBVersion")))
        Assert.Equal(GetType(AbsenceManager).Assembly.GetName().Version.ToString(),
                     CStr(_db.Scalar("SELECT value FROM GlobalParameter WHERE parameter = 'MGR_VERSION'")))
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub ADatabaseAtVersionOneFindsItsTablesAndIsNotStampedWithTheLatestVersion()
        ' Version 1, as a new or reset database reads: the first-time setup runs on the base schema's
        ' tables (the time-tracking ones among them) and finds them there, then every numbered step.
        ' No script of a schema older than the base schema is known: the steps fail and the version
        ' stays. The recalculation that follows an update is marked done. The setup writes the
        ' stored procedures of its own version over those of the base schema, and no step brings
        ' them back: a database of its own, so that the other tests keep theirs.
        Using older As New AbsenceDatabaseFixture()
            older.Scalar("UPDATE DBVersion SET Version = 1")
            older.Scalar("INSERT INTO GlobalParameter (parameter, value) VALUES ('CALCULATE_METHOD_MIGRATION_OVER', '1')")
            Dim tablesBefore As Integer = CInt(older.Scalar("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES"))
            older.Manager.UpdateDatabase(False)
            Assert.Equal(tablesBefore, CInt(older.Scalar("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES")))
            Assert.Equal(1, CInt(older.Scalar("SELECT COUNT(*) FROM TimeKunde WHERE id = 0")))
            Assert.Equal(1, CInt(older.Scalar("SELECT MAX(Version) FROM DBVersion")))
            Assert.Equal(1, CInt(older.Scalar("SELECT COUNT(*) FROM DBVersion")))
        End Using
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub WeekDaysAreNumberedMondayOneToSundaySevenAsTheCodeReadsThem()
        Assert.Equal("Monday", CStr(_db.Scalar("SELECT WeekDayLabel FROM WeekDayIdentity WHERE weekDayID = 1")))
        Assert.Equal("Sunday", CStr(_db.Scalar("SELECT WeekDayLabel FROM WeekDayIdentity WHERE weekDayID = 7")))

        Dim team = _db.Team()
        Dim member As AbsenceUser = _db.Manager.GetUser(team.Member.ID, False, False, True, False, False, 1)
        Assert.Equal({DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday},
                     member.WorkDays.WeekDays.OrderBy(Function(d) d).ToArray())
        Assert.True(member.IsWorkDay(DayOfWeek.Friday))
        Assert.False(member.IsWorkDay(DayOfWeek.Sunday))

        ' The time-tracking readers take the week day as a byte and the deduction as an int.
        Using connection As New SqlClient.SqlConnection(_db.ConnectionString)
            connection.Open()
            Using command As New SqlClient.SqlCommand("SELECT weekDayID, workTime, prozentual, abzugProzent FROM UserWorkDay WHERE userID = @u", connection)
                command.Parameters.Add("@u", SqlDbType.BigInt).Value = CLng(team.Member.ID)
                Using reader = command.ExecuteReader()
                    Assert.True(reader.Read())
                    Assert.IsType(Of Byte)(reader("weekDayID"))
                    Assert.IsType(Of Integer)(reader("workTime"))
                    Assert.IsType(Of Double)(reader("prozentual"))
                    Assert.IsType(Of Integer)(reader("abzugProzent"))
                End Using
            End Using
        End Using
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub CreatesAUnitAUserWithALeaderAndAnEntryTypeForTheUser()
        Dim mgr = _db.Manager
        Dim team = _db.Team()

        Dim unit = mgr.GetOrganisationalUnitByID(team.Unit.ID)
        Assert.Equal("Test department", unit.Name)
        Assert.Contains(mgr.GetOrganisationalUnitList(mgr.GetOrganisationalUnitByID(0)), Function(u) u.ID = team.Unit.ID)

        Dim member As AbsenceUser = mgr.GetUser(team.Member.ID, False, False, True, False, False, 1)
        Assert.Equal("Muster", member.SurName)
        Assert.Equal(team.Unit.ID, member.OrgUnit.ID)
        Assert.Equal(team.Member.ID, mgr.GetUserIDByLoginName("erika.muster"))
        Assert.Contains(mgr.GetLeadersForUser(member), Function(l) l.ID = team.Leader.ID)

        ' A type of the installation's own, and the user's approval setting for it.
        Dim entryType = mgr.GetCalendarEntryTypeByID(team.HomeOfficeType.ID)
        Assert.Equal("Home office", entryType.AbsName)
        Assert.Equal("APPLICATION", entryType.DefaultStatus.ChangeID)
        Assert.Contains(mgr.GetCalendarEntryTypes(), Function(t) t.ID = team.HomeOfficeType.ID)
        Assert.True(mgr.SetCalendarEntryApprovalSettingOfUser(member, entryType, False, False, True))
        Assert.Contains(mgr.GetCalendarEntryApprovalSettingsOfUser(member), Function(s) s.CalEntryType.ID = entryType.ID AndAlso s.NeedsApproval)
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub AbsenceRequestIsAppliedApprovedByTheLeaderAndCancelled()
        Dim team = _db.Team()
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(10)

        Dim memberMgr = _db.LoggedIn(team.Member)
        Dim entry = _db.NewEntry(memberMgr, team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(2))
        Dim message As String = String.Empty
        ' As the request form does it: the status asked for is checked on the entry not saved yet,
        ' then the entry is created and applied for.
        Assert.True(memberMgr.CheckCalendarEntryAction(entry, "APPLICATION", False, message, False, False), message)
        entry.ID = memberMgr.SetCalendarEntry(entry, "CREATE", False, message, False)
        Assert.True(entry.ID > 0UL, message)
        Assert.Equal(entry.ID, memberMgr.SetCalendarEntry(entry, "APPLICATION", False, message, False))

        Dim applied = memberMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal("APPLICATION", applied.ActualStatus)
        Assert.True(applied.IsPending)
        Assert.Equal(3D, applied.EntryDays.Sum(Function(d) d.DayMultiplier))

        Dim leaderMgr = _db.LoggedIn(team.Leader)
        Dim pending = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.True(leaderMgr.CheckCalendarEntryAction(pending, "APPROVAL", False, message, False, False), message)
        leaderMgr.SetCalendarEntry(pending, "APPROVAL", False, message)
        Dim approved = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal("APPROVAL", approved.ActualStatus)

        Dim cancel As String = leaderMgr.CheckIfCancelOrCancelApplication(approved)
        Assert.Equal("CANCELATION", cancel)
        leaderMgr.SetCalendarEntry(approved, cancel, False, message)
        Dim cancelled = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal("CANCELATION", cancelled.ActualStatus)
        Assert.True(cancelled.IsDeleted)
        Assert.Equal({"CREATE", "APPLICATION", "APPROVAL", "CANCELATION"}, cancelled.ChangeEntries.Select(Function(c) c.ChangeID).ToArray())
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub EntriesOfUsersInARange()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(20)
        Dim first = _db.Approved(team.Member, "SICKNESS", monday, monday)
        Dim second = _db.Approved(team.Leader, "LEAVESUB_ABSENCE", monday.AddDays(1), monday.AddDays(3))
        Dim later = _db.Approved(team.Member, "LEAVESUB_ABSENCE", monday.AddDays(14), monday.AddDays(15))

        Dim users As New List(Of AbsenceUser) From {
            mgr.GetUser(team.Member.ID, False, False, True, False, False, 1),
            mgr.GetUser(team.Leader.ID, False, False, True, False, False, 1)
        }
        Dim entries = mgr.GetCalendarEntriesOfUsers(users, monday, monday.AddDays(6), False, True)
        Assert.Equal({first, second}.OrderBy(Function(i) i), entries.Select(Function(e) e.ID).OrderBy(Function(i) i))
        Dim sick = entries.Single(Function(e) e.ID = first)
        Assert.Equal(team.Member.ID, sick.User.ID)
        Assert.Equal("SICKNESS", sick.Type.CalClass)
        Assert.Equal(monday, sick.EntryStart.Date)

        Assert.Single(mgr.GetCalendarEntriesOfUsers(users, monday.AddDays(7), monday.AddDays(20), False, True), Function(e) e.ID = later)
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub AMorningAwayWithoutOutOfOfficeMailLeavesTheWholeWorkdayPresent()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        Dim offsite As New CalendarEntryType() With {
            .AbsName = "Offsite meeting", .ShortName = "O", .CalClass = "ABSENCE", .IsAbsence = True,
            .OutOfOfficeMail = False, .Visible = True, .DayTypeX = "WORKDAY", .prioritaet = 3, .SortingNumber = 40,
            .ApprovalRequired = True, .ForeColor = -16777216, .BackColor = -5383962,
            .DefaultStatus = New CalendarEntryChange("APPLICATION")}
        offsite.ID = mgr.SetCalendarEntryType(offsite)
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(24)
        Dim entry = _db.NewEntry(mgr, team.Member, "LEAVESUB_ABSENCE", monday, monday)
        entry.Type = mgr.GetCalendarEntryTypeByID(offsite.ID)
        entry.EntryDayTime = New CalendarEntryDayTime("MORNING", "")
        Dim message As String = String.Empty
        entry.ID = mgr.SetCalendarEntry(entry, "CREATE", False, message, False)
        Assert.Equal(entry.ID, mgr.SetCalendarEntry(entry, "APPROVAL", False, message, False))

        ' The morning counts as present, the untouched afternoon of the workday too: 3 is the whole day.
        Assert.Equal(3, mgr.UserOOFPresenteTime(mgr.GetUser(team.Member.ID, False, False, True, False, False, 1), monday))
    End Sub

    <Fact>
    Public Sub TheEntryListsGiveAnEntryWithSeveralChangesOnceWithItsNewestStatus()
        Dim team = _db.Team()
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(45)
        ' Created, applied for and approved, with the leader as deputy.
        Dim entry = _db.NewEntry(_db.Manager, team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(1))
        entry.Deputy = _db.Manager.GetUser(team.Leader.ID, False, False, True, False, False, 1)
        Dim message As String = String.Empty
        entry.ID = _db.Manager.SetCalendarEntry(entry, "CREATE", False, message, False)
        _db.Manager.SetCalendarEntry(entry, "APPLICATION", False, message, False)
        _db.Manager.SetCalendarEntry(entry, "APPROVAL", False, message, False)
        Assert.Equal(3, _db.Manager.GetCalendarEntryByID(entry.ID, False).ChangeEntries.Count)

        Dim leaderMgr = _db.LoggedIn(team.Leader)
        Dim member = leaderMgr.GetUser(team.Member.ID, False, False, True, False, False, 1)
        Dim leader = leaderMgr.GetUser(team.Leader.ID, False, False, True, False, False, 1)
        Dim lists As New Dictionary(Of String, CalendarEntryList) From {
            {"GetCalendarEntriesOfUsers", leaderMgr.GetCalendarEntriesOfUsers({member}, monday, monday.AddDays(6), False, True)},
            {"GetCalendarEntriesOfDeputies", leaderMgr.GetCalendarEntriesOfDeputies({leader}, monday, monday.AddDays(6))},
            {"GetCalendarEntriesByTypeList", leaderMgr.GetCalendarEntriesByTypeList(New CalendarEntryTypeList From {entry.Type}, monday, monday.AddDays(6))}
        }
        For Each pair In lists
            Dim found = pair.Value.Where(Function(e) e.ID = entry.ID).ToList()
            Assert.True(found.Count = 1, pair.Key & " gave the entry " & found.Count & " times")
            Assert.Equal("APPROVAL", found(0).ActualStatus)
        Next
        ' The current view lists pending entries only: the approved one is not among them.
        Assert.DoesNotContain(leaderMgr.GetEntriesForCurrentViewNew({member}, monday, monday.AddDays(6)), Function(e) e.ID = entry.ID)
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub VacationYearStatisticsCountAnApprovedVacation()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(30)
        Dim year As Integer = monday.Year
        ' The year is set up for the user as the request form's limit check does it.
        Dim before = mgr.GetVacationYearStatisticsForUserWithIDAddMissing(team.Member.ID, year, New Date(year, 12, 31))
        Assert.NotNull(before)

        ' Monday to Sunday: five work days.
        Dim entryId = _db.Approved(team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(6))
        Dim after = mgr.GetVacationYearStatisticsForUserWithID(team.Member.ID, year, New Date(year, 12, 31))
        Assert.Equal(year, after.YearNumber)
        Assert.Equal(team.Member.ID, after.User.ID)
        Assert.Contains(after.EntriesAbsences, Function(e) e.ID = entryId AndAlso e.IsCompleted)
        ' Counted over the whole year (LeaveSubtractionsApproved stops at the expiry date of the carried leave).
        Assert.Equal(before.LeaveSubtractionsApprovedEndYear + 5D, after.LeaveSubtractionsApprovedEndYear)
        Assert.Equal(before.LeaveRemaining - 5D, after.LeaveRemaining)
        AssertNothingLogged()
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        Dim team = _db.Team()
        Dim mgr = _db.LoggedIn(team.Member)

        ' Wrong password.
        Dim message As String = String.Empty
        Dim other As New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, _db.ConnectionString)
        Assert.False(other.AuthenticateUser(team.Member.ID, "wrong", message))
        Assert.Equal(ManagerText("MSG_WrongPassword"), message)
        Assert.False(other.LoggedUser.Authenticated)

        ' Unknown user.
        Assert.False(other.AuthenticateUser(987654UL, "any", message))
        Assert.Equal(ManagerText("MSG_UserUnknown"), message)
        Assert.Null(other.GetUserIDByLoginName("nobody"))

        ' An entry over an existing one: the collision check the request form runs reports it.
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(40)
        Dim existing = _db.Approved(team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(4))
        Dim overlapping = _db.NewEntry(mgr, team.Member, "LEAVESUB_ABSENCE", monday.AddDays(3), monday.AddDays(7))
        Dim found = mgr.GetCalendarEntriesOfUser(team.Member.ID, overlapping.EntryStart, overlapping.EntryEnd, True, True, False, True)
        Assert.Contains(found, Function(e) e.ID = existing AndAlso overlapping.collidesWith(e, True))
        Dim apart = _db.NewEntry(mgr, team.Member, "LEAVESUB_ABSENCE", monday.AddDays(7), monday.AddDays(8))
        Assert.DoesNotContain(found, Function(e) apart.collidesWith(e, True))
        AssertNothingLogged()
    End Sub

End Class
