Imports EvroLor.UserManagement

''' <summary>
''' GetUser on a session whose unit trees are loaded, as the administration loads them: every user
''' keeps the unit rights of his own level in his unit, whoever of that unit is loaded after him.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class UnitAuthorisationsOfLoadedUsersTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
        db.Team()
    End Sub

    <Fact>
    Public Sub TheLeaderKeepsTheRightsOfHisLevelWhenAMemberOfHisUnitIsLoadedAfterHim()
        Dim team = _db.Team()
        ' A right the unit gives its leaders, as the rights page of the administration sets it.
        Assert.True(_db.Manager.SetOrgUnitAuthorisation(team.Unit, New Authorisation("UM_REPORTS", "Reports"), User.LVL_LEADER, True))

        ' A session of its own of the administrator, with the unit trees loaded.
        Dim mgr As New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, _db.ConnectionString)
        Dim message As String = String.Empty
        Assert.True(mgr.AuthenticateUser(0UL, AbsenceDatabaseFixture.AdminPassword, message), message)
        Assert.True(mgr.GetOrganisationalUnitList().IDExistsInTrees(team.Unit.ID))

        Dim leader As AbsenceUser = mgr.GetUser(team.Leader.ID, False, False, False, False, True, 1)
        Dim member As AbsenceUser = mgr.GetUser(team.Member.ID, False, False, False, False, True, 1)

        Assert.True(leader.HasAuthorisation("UM_REPORTS"))
        Assert.False(member.HasAuthorisation("UM_REPORTS"))
    End Sub

End Class
