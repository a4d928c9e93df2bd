''' <summary>
''' Entries and entry types as they are saved: an entry type as the administration saves it, the
''' values of its own fields saved with an entry as the request form saves them, and a deputy's
''' answer to a cancellation request.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class EntrySavingTests

    ''' <summary>
    ''' Supplied by xUnit to every test class of the AbsenceDatabase collection, so these tests
    ''' share one database with the other classes of that collection.
    ''' </summary>
    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        ' xUnit builds a new instance for each test, so this static connection string is set again
        ' before every test and points calls through that data layer at the fixture's database.
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
    End Sub

    ''' <summary>
    ''' Builds an unsaved, visible presence type with DefaultStatus APPLICATION. Only the name
    ''' varies, so a test can save a type with no further setup.
    ''' </summary>
    Private Shared Function NewType(name As String) As CalendarEntryType
        Return New CalendarEntryType() With {
            .AbsName = name, .ShortName = "T", .CalClass = "PRESENCE", .IsAbsence = False,
            .Visible = True, .DayTypeX = "WORKDAY", .prioritaet = 3, .SortingNumber = 30,
            .ApprovalRequired = False, .istVerfuegbar = True, .ForeColor = -16777216, .BackColor = -5383962,
            .DefaultStatus = New CalendarEntryChange("APPLICATION")}
    End Function

    <Fact>
    Public Sub AHalfDayValueIsStoredAsHalfADayUnderGermanCulture()
        ' The culture is kept here so the Finally block can put it back even if saving throws.
        ' Otherwise later tests on this thread would run under de-DE.
        Dim culture = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim entryType = NewType("Half day training")
        ' Under de-DE, 0.5 is written as "0,5". The read back checks that half a day and 3.75
        ' hours come back unchanged after a save made under that culture.
        entryType.DayValue = 0.5D
        entryType.HourValue = 3.75D
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
            ' Only the save runs under de-DE; the read back below runs under the restored culture.
            ' The call returns the new ID, which is above zero when the insert succeeded.
            entryType.ID = _db.Manager.SetCalendarEntryType(entryType)
        Finally
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.True(entryType.ID > 0)

        Dim stored = _db.Manager.GetCalendarEntryTypeByID(entryType.ID)
        Assert.Equal(0.5D, stored.DayValue)
        Assert.Equal(3.75D, stored.HourValue)
    End Sub

    <Fact>
    Public Sub AnEntryReadBeforeItsTypeIsRenamedShowsTheNewName()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        Dim entryType = NewType("Workshop")
        entryType.ID = mgr.SetCalendarEntryType(entryType)
        Assert.True(entryType.ID > 0)

        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(37)
        Dim entry = _db.NewEntry(mgr, team.Member, "PRESENCE", monday, monday)
        ' The entry gets the type as read back from the database rather than the local object, so
        ' it refers to the stored row.
        entry.Type = mgr.GetCalendarEntryTypeByID(entryType.ID)
        Dim message As String = String.Empty
        ' message is handed to the save and then used as the failure text of the assert.
        entry.ID = mgr.SetCalendarEntry(entry, "CREATE", False, message, False)
        Assert.True(entry.ID > 0UL, message)

        Dim users As New List(Of AbsenceUser) From {mgr.GetUser(team.Member.ID, False, False, True, False, False, 1)}
        ' The first read shows the name the type had when the entry was saved.
        Assert.Equal("Workshop", mgr.GetCalendarEntriesOfUsers(users, monday, monday, False, True).Single(Function(e) e.ID = entry.ID).Type.AbsName)

        entryType.AbsName = "Team workshop"
        ' Saving the same type object again returns its existing ID, so the rename updates the row
        ' instead of adding a type.
        Assert.Equal(entryType.ID, mgr.SetCalendarEntryType(entryType))
        ' The entry is not saved again, yet it now shows the new name, so entries are read with
        ' the type's current name rather than a stored copy of it.
        Assert.Equal("Team workshop", mgr.GetCalendarEntriesOfUsers(users, monday, monday, False, True).Single(Function(e) e.ID = entry.ID).Type.AbsName)
    End Sub

    <Fact>
    Public Sub AFieldValueWithAnApostropheIsStoredAsTyped()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        ' The team's home office type is reloaded so that the field added below belongs to the
        ' stored type.
        Dim entryType = mgr.GetCalendarEntryTypeByID(team.HomeOfficeType.ID)
        Assert.True(mgr.SetCustomField(New CustomField() With {
            .CalendarEntryTypeID = entryType.ID, .Name = "Ort", .Description = "Where the work is done",
            .UDFClass = "TEXT", .ListOfValues = "", .Position = 1}))
        ' The field is read back to get its stored ID, which the value dictionary needs.
        Dim field = mgr.GetUserDefinedFields(entryType).First(Function(f) f.Name = "Ort")

        ' As the request form does it: the entry is created, then applied for with the field values.
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(30)
        Dim entry = _db.NewEntry(mgr, team.Member, "PRESENCE", monday, monday)
        entry.Type = entryType
        Dim message As String = String.Empty
        entry.ID = mgr.SetCalendarEntry(entry, "CREATE", False, message, False)
        Assert.True(entry.ID > 0UL, message)
        ' The key is a new CustomField carrying only the ID, so the save has to match fields by
        ' ID, not by object. The apostrophe is the character that delimits SQL string literals.
        Dim values As New Dictionary(Of CustomField, String) From {{New CustomField() With {.ID = field.ID}, "Filiale O'Connell Street"}}
        ' This second save, with status APPLICATION and the values, is the step that stores them;
        ' it returns the same entry ID.
        Assert.Equal(entry.ID, mgr.SetCalendarEntry(entry, "APPLICATION", False, message, False, "", values))

        ' The value must come back exactly as typed, with the apostrophe.
        Assert.Equal("Filiale O'Connell Street", mgr.GetUserDefinedFieldValue(entry, field))
    End Sub

    <Fact>
    Public Sub TheDeputysDisapprovalOfACancellationRequestIsStored()
        Dim team = _db.Team()
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(48)
        ' Applied for with the leader as deputy and approved by the administrator.
        Dim entry = _db.NewEntry(_db.Manager, team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(1))
        ' The team leader, loaded by ID, becomes the deputy of the member's entry.
        entry.Deputy = _db.Manager.GetUser(team.Leader.ID, False, False, True, False, False, 1)
        Dim message As String = String.Empty
        ' CREATE, APPLICATION and APPROVAL are run in this order to bring the entry to approved
        ' before the deputy acts. Their results are not checked.
        entry.ID = _db.Manager.SetCalendarEntry(entry, "CREATE", False, message, False)
        _db.Manager.SetCalendarEntry(entry, "APPLICATION", False, message, False)
        _db.Manager.SetCalendarEntry(entry, "APPROVAL", False, message, False)

        ' The deputy asks for the cancellation, then disapproves it.
        Dim leaderMgr = _db.LoggedIn(team.Leader)
        ' The leader's own session rereads the entry, so the cancellation request is made as the
        ' deputy.
        Dim approved = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal(entry.ID, leaderMgr.SetCalendarEntry(approved, "CANCELAPPLICATION", False, message))
        Dim requested = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        ' After CANCELAPPLICATION, the deputy status read back is Cancelationrequest.
        Assert.Equal(DeputyStatus.Cancelationrequest, requested.deputyStatus1)
        Assert.Equal(entry.ID, leaderMgr.SetCalendarEntry(requested, "DEPUTYDISAPPROVAL", False, message))

        ' The entry is read again so that both checks see what was stored, not the object that was
        ' passed in.
        Dim answered = leaderMgr.GetCalendarEntryByID(entry.ID, False)
        Assert.Equal("DEPUTYDISAPPROVAL", answered.ActualStatus)
        Assert.Equal(DeputyStatus.Disapproved, answered.deputyStatus1)
    End Sub

    <Fact>
    Public Sub DayRowsThatCannotBeWrittenAfterTheOldOnesWereDeletedAreReportedToTheCaller()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(12)
        ' Approved returns the ID of an approved leave entry from Monday to Wednesday, read here
        ' with the True flag.
        Dim entry = mgr.GetCalendarEntryByID(_db.Approved(team.Member, "LEAVESUB_ABSENCE", monday, monday.AddDays(2)), True)
        ' A day row of an earlier calculation, which the new rows replace.
        _db.Scalar("INSERT INTO Calculation (calendarEntryID, userID, calendarEntryTypeID, dayDate) VALUES (@entry, @user, @type, @day)",
                   New SqlClient.SqlParameter("@entry", CLng(entry.ID)), New SqlClient.SqlParameter("@user", CLng(team.Member.ID)),
                   New SqlClient.SqlParameter("@type", entry.Type.ID), New SqlClient.SqlParameter("@day", monday))
        ' Old and new days are paired by position, so an old list one day short cannot be written.
        Dim days = mgr.EntryDaysCalculate(entry)
        ' Three new days against two old ones: pairing by position leaves the third day without a
        ' partner. The save must throw rather than return normally, and ThrowsAny accepts any
        ' exception type.
        Assert.ThrowsAny(Of Exception)(Sub() mgr.SetCalendarEntryDays(entry, days, days.Take(days.Count - 1).ToList()))
    End Sub

End Class
