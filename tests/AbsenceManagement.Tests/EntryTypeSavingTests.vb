''' <summary>
''' SetCalendarEntryType as the administration saves an entry type: the values it stores, and the
''' entries already read that show the type.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class EntryTypeSavingTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
        db.Team()
    End Sub

    Private Shared Function NewType(name As String) As CalendarEntryType
        Return New CalendarEntryType() With {
            .AbsName = name, .ShortName = "T", .CalClass = "PRESENCE", .IsAbsence = False,
            .Visible = True, .DayTypeX = "WORKDAY", .prioritaet = 3, .SortingNumber = 30,
            .ApprovalRequired = False, .istVerfuegbar = True, .ForeColor = -16777216, .BackColor = -5383962,
            .DefaultStatus = New CalendarEntryChange("APPLICATION")}
    End Function

    <Fact>
    Public Sub AHalfDayValueIsStoredAsHalfADayUnderGermanCulture()
        Dim culture = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim entryType = NewType("Half day training")
        entryType.DayValue = 0.5D
        entryType.HourValue = 3.75D
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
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
        entry.Type = mgr.GetCalendarEntryTypeByID(entryType.ID)
        Dim message As String = String.Empty
        entry.ID = mgr.SetCalendarEntry(entry, "CREATE", False, message, False)
        Assert.True(entry.ID > 0UL, message)

        Dim users As New List(Of AbsenceUser) From {mgr.GetUser(team.Member.ID, False, False, True, False, False, 1)}
        Assert.Equal("Workshop", mgr.GetCalendarEntriesOfUsers(users, monday, monday, False, True).Single(Function(e) e.ID = entry.ID).Type.AbsName)

        entryType.AbsName = "Team workshop"
        Assert.Equal(entryType.ID, mgr.SetCalendarEntryType(entryType))
        Assert.Equal("Team workshop", mgr.GetCalendarEntriesOfUsers(users, monday, monday, False, True).Single(Function(e) e.ID = entry.ID).Type.AbsName)
    End Sub

End Class
