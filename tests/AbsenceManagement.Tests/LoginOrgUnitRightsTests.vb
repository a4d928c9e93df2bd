Imports EvroLor.UserManagement

''' <summary>
''' The rights a user gets from the unit at a password login: those of the level the user holds in
''' the unit.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class LoginOrgUnitRightsTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
    End Sub

    <Fact>
    Public Sub ALeaderLoggingInGetsTheRightsOfTheLeaderLevel()
        Dim team = _db.Team()
        Dim mgr As New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, _db.ConnectionString)
        Dim message As String = String.Empty
        Assert.True(mgr.AuthenticateUser(team.Leader.ID, AbsenceDatabaseFixture.UserPassword, message), message)

        Assert.Equal(User.LVL_LEADER, mgr.LoggedUser.OrgUnitLevel)
        ' The base schema gives this right to the leader level of the top unit only.
        Assert.True(mgr.LoggedUser.HasAuthorisation("UM_TA_CAN_ALLOWED_ALL"))
    End Sub

End Class
