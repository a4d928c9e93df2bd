''' <summary>
''' The values of an entry type's own fields, saved with the entry as the request form saves them
''' and read back as the mails read them.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class CustomFieldValueTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
        db.Team()
    End Sub

    <Fact>
    Public Sub AFieldValueWithAnApostropheIsStoredAsTyped()
        Dim team = _db.Team()
        Dim mgr = _db.Manager
        Dim entryType = mgr.GetCalendarEntryTypeByID(team.HomeOfficeType.ID)
        Assert.True(mgr.SetCustomField(New CustomField() With {
            .CalendarEntryTypeID = entryType.ID, .Name = "Ort", .Description = "Where the work is done",
            .UDFClass = "TEXT", .ListOfValues = "", .Position = 1}))
        Dim field = mgr.GetUserDefinedFields(entryType).First(Function(f) f.Name = "Ort")

        ' As the request form does it: the entry is created, then applied for with the field values.
        Dim monday As Date = AbsenceDatabaseFixture.MondayOfWeek(30)
        Dim entry = _db.NewEntry(mgr, team.Member, "PRESENCE", monday, monday)
        entry.Type = entryType
        Dim message As String = String.Empty
        entry.ID = mgr.SetCalendarEntry(entry, "CREATE", False, message, False)
        Assert.True(entry.ID > 0UL, message)
        Dim values As New Dictionary(Of CustomField, String) From {{New CustomField() With {.ID = field.ID}, "Filiale O'Connell Street"}}
        Assert.Equal(entry.ID, mgr.SetCalendarEntry(entry, "APPLICATION", False, message, False, "", values))

        Assert.Equal("Filiale O'Connell Street", mgr.GetUserDefinedFieldValue(entry, field))
    End Sub

End Class
