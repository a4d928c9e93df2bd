''' <summary>
''' These tests check lookup, flattening and path building on a hand-built list of two trees.
''' TwoTrees gives Firma a parent with ID -1 that is not in the list, and puts a Nothing child under
''' Werk. The searches and walks must therefore cope with a parent outside the list and with an
''' empty child slot.
''' </summary>
Public Class OrganisationalUnitListTests

    ' Two trees: Firma(0) > Vertrieb(1) > Innendienst(3), and Werk(2) > Lager(4).
    Private Shared Function TwoTrees() As OrganisationalUnitList
        Dim root As New OrganisationalUnit(-1, "root")
        Dim firma As New OrganisationalUnit(0, "Firma") With {.Parent = root}
        Dim vertrieb As New OrganisationalUnit(1, "Vertrieb") With {.Parent = firma}
        Dim innendienst As New OrganisationalUnit(3, "Innendienst") With {.Parent = vertrieb}
        Dim werk As New OrganisationalUnit(2, "Werk")
        Dim lager As New OrganisationalUnit(4, "Lager") With {.Parent = werk}
        firma.OrganisationalUnits.Add(vertrieb)
        vertrieb.OrganisationalUnits.Add(innendienst)
        werk.OrganisationalUnits.Add(lager)
        ' This Nothing child has to be skipped: the flattened list still holds exactly the five
        ' units.
        werk.OrganisationalUnits.Add(Nothing)
        Return New OrganisationalUnitList From {firma, werk}
    End Function

    <Fact>
    Public Sub SearchFindsUnitsAtAnyDepthOfAnyTree()
        Dim trees As OrganisationalUnitList = TwoTrees()

        Assert.Equal("Innendienst", trees.GetOrganisationalUnitByIDInTrees(3).Name)
        Assert.Equal("Lager", trees.GetOrganisationalUnitByIDInTrees(4).Name)
        Assert.True(trees.IDExistsInTrees(0))
        Assert.Null(trees.GetOrganisationalUnitByIDInTrees(99))
        ' -1 is only Firma's Parent and not a member of either tree, so it is not found.
        Assert.False(trees.IDExistsInTrees(-1))
    End Sub

    <Fact>
    Public Sub FlattenTreeListsEveryUnitBeforeItsChildren()
        Dim ids As List(Of Integer) = TwoTrees().FlattenTree().ConvertAll(Function(ou) ou.ID)

        ' Each unit comes before its children, and the first tree is finished before the second
        ' begins: 0, 1, 3, then 2, 4.
        Assert.Equal(New List(Of Integer) From {0, 1, 3, 2, 4}, ids)
    End Sub

    <Fact>
    Public Sub FullPathRunsFromTopUnitAndLeavesOutVirtualRoot()
        Dim trees As OrganisationalUnitList = TwoTrees()

        ' The path stops at Firma even though its Parent points to the unit with ID -1. Werk has
        ' no parent, so its path starts with itself.
        Assert.Equal("Firma / Vertrieb / Innendienst", trees.GetOrganisationalUnitByIDInTrees(3).GetFullOrgUnitPath())
        Assert.Equal("Werk / Lager", trees.GetOrganisationalUnitByIDInTrees(4).GetFullOrgUnitPath())
    End Sub

End Class
