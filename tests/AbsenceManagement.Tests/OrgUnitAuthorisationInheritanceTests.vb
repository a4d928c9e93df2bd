Imports EvroLor.UserManagement

''' <summary>
''' The rights a unit inherits from the units above it, on the unit tree as the administration
''' loads it (GetOrganisationalUnitList: every unit holds its parent).
''' </summary>
<Collection(NameOf(AbsenceDatabase))>
Public Class OrgUnitAuthorisationInheritanceTests

    Private ReadOnly _db As AbsenceDatabaseFixture

    Public Sub New(db As AbsenceDatabaseFixture)
        _db = db
        EvroLor.Utils.Data.DAL.Contect.ConnectionString = db.ConnectionString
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

End Class
