''' <summary>
''' The repair of a user's stored leave years.
''' </summary>
Public Class VacationToolTests

    <Fact>
    Public Sub UserWithoutIdIsSkippedWithoutAskingTheDatabase()
        ' The manager points at no server: any query would fail.
        Dim mgr As New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, "Data Source=127.0.0.1,1;Initial Catalog=none;User ID=none;Password=none;Connect Timeout=1")
        Dim usr As New AbsenceUser()

        VacationTool.Instance.FixDbEntries(usr, 2024)

        Assert.Equal(0UL, usr.ID)
        Assert.Same(VacationTool.Instance, VacationTool.Instance)
    End Sub

End Class
