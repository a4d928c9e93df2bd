Imports EvroLor.UserManagement

''' <summary>
''' The rights a user gets from his unit: those of his level in it, those the unit inherits from
''' the units above it, and at a password login.
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class OrgUnitRightsTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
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

    <Fact>
    Public Sub ASubUnitInheritsTheRightsOfItsParentAndOfTheRoot()
        Dim mgr = _db.Manager
        Dim root = mgr.GetOrganisationalUnitByID(0)
        Dim parent As New AbsenceOrganisationalUnit(-1, "Inheritance parent") With {.Parent = root}
        parent.ID = mgr.SetOrganisationalUnit(parent)
        Dim child As New AbsenceOrganisationalUnit(-1, "Inheritance child") With {.Parent = parent}
        child.ID = mgr.SetOrganisationalUnit(child)
        ' A right of the parent unit that the root does not give at this level.
        Assert.True(mgr.SetOrgUnitAuthorisation(parent, New Authorisation("UM_REPORTS", ""), User.LVL_STANDARD, True))

        Dim treeParent = mgr.GetOrganisationalUnitList(root).Single(Function(u) u.ID = parent.ID)
        Dim treeChild = treeParent.OrganisationalUnits.Single(Function(u) u.ID = child.ID)
        Dim auths = mgr.GetOrgUnitAuthorisation(treeChild, User.LVL_STANDARD, True, False)

        Assert.Contains(auths, Function(a) a.ID = "UM_REPORTS")
        Assert.Contains(auths, Function(a) a.ID = "UM_TA_CAN_CREATE_APPLICATIONS")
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
