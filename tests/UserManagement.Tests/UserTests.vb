''' <summary>
''' These tests check User's rights lookup, employment dates, name formatting and level text on
''' users built in memory. UserWith joins a list of the user's own rights and a list of his unit's
''' rights, so the rights tests can vary each list on its own. The remaining tests use the shorter
''' constructors.
''' </summary>
Public Class UserTests

    Private Shared Function UserWith(ownRights As AuthorisationList, unitRights As AuthorisationList) As User
        Dim unit As New OrganisationalUnit(5, "Vertrieb")
        unit.Authorisations = unitRights
        ' The ID is 7, so the rule that lets a user with ID zero pass every check plays no part
        ' here.
        Return New User(7, "Muster", "Erika", "", "emuster", "", True, ownRights, unit, 0)
    End Function

    <Fact>
    Public Sub RightIsGrantedByOwnListOrByUnitListOnly()
        Dim own As New AuthorisationList From {New Authorisation(Authorisation.UM_ENTRY_CHANGE_ALL, "alle ändern", True)}
        ' The unit right is built without the allowed flag and still grants the right.
        Dim unit As New AuthorisationList From {New Authorisation(Authorisation.UM_TA_CAN_CREATE_SICKNESS, "Krankheit")}
        Dim usr As User = UserWith(own, unit)

        Assert.True(usr.HasAuthorisation(Authorisation.UM_ENTRY_CHANGE_ALL))
        Assert.True(usr.HasAuthorisation(Authorisation.UM_TA_CAN_CREATE_SICKNESS))
        ' This right is held in neither list, so it is refused.
        Assert.False(usr.HasAuthorisation(Authorisation.UM_TA_CAN_ALLOWED_ALL))
    End Sub

    <Fact>
    Public Sub RightHeldAsNotAllowedDoesNotGrant()
        Dim own As New AuthorisationList From {New Authorisation(Authorisation.UM_TA_CAN_ALLOWED_ALL, "alles", False)}
        Dim usr As User = UserWith(own, New AuthorisationList)

        Assert.False(usr.HasAuthorisation(Authorisation.UM_TA_CAN_ALLOWED_ALL))
        ' The user keeps the list object it was given, so a right added to the list afterwards
        ' counts. An allowed entry with the same ID grants the right despite the earlier refused
        ' one.
        own.Add(New Authorisation(Authorisation.UM_TA_CAN_ALLOWED_ALL, "alles", True))
        Assert.True(usr.HasAuthorisation(Authorisation.UM_TA_CAN_ALLOWED_ALL))
    End Sub

    <Fact>
    Public Sub AuthenticatedUserWithIdZeroPassesEveryCheck()
        ' The fifth argument tells the two apart. With True, the ID-zero user passes a right that
        ' no list holds; with False, it does not.
        Dim admin As New User(0, "Admin", "", "admin", True)
        Dim guest As New User(0, "Gast", "", "gast", False)

        Assert.True(admin.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON"))
        Assert.False(guest.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON"))
    End Sub

    <Fact>
    Public Sub EmploymentIncludesEntryAndRetirementDay()
        Dim usr As New User(7, "Muster", "Erika")
        usr.EntryDate = New Date(2020, 3, 1)
        usr.RetirementDate = New Date(2024, 6, 30)

        ' Both bounds are inclusive: 29 Feb 2020 is refused, 1 Mar 2020 and 30 Jun 2024 are
        ' accepted, and 1 Jul 2024 is refused.
        Assert.False(usr.CheckEmployment(New Date(2020, 2, 29)))
        Assert.True(usr.CheckEmployment(New Date(2020, 3, 1)))
        Assert.True(usr.CheckEmployment(New Date(2024, 6, 30)))
        Assert.False(usr.CheckEmployment(New Date(2024, 7, 1)))
    End Sub

    <Fact>
    Public Sub RetirementAtOrBefore1900MeansNoEnd()
        Dim usr As New User(7, "Muster", "Erika")
        usr.EntryDate = New Date(2020, 3, 1)
        ' Date.MinValue counts as no end date, so a day in 2150 still falls within employment.
        usr.RetirementDate = Date.MinValue

        Assert.True(usr.CheckEmployment(New Date(2150, 1, 1)))
    End Sub

    <Fact>
    Public Sub FormattedNameOrdersPartsAndDropsBlankOnes()
        Assert.Equal("Muster, Erika", New User(1, "Muster", "Erika").GetFormattedName(True))
        Assert.Equal("Erika Muster", New User(1, "Muster", "Erika").GetFormattedName(False))
        ' A first name of only a space is dropped together with the comma, and an empty last name
        ' is dropped the same way.
        Assert.Equal("Muster", New User(1, "Muster", " ").GetFormattedName(True))
        Assert.Equal("Erika", New User(1, "", "Erika").GetFormattedName(True))
    End Sub

    <Fact>
    Public Sub LevelWordIsLeaderOrAssistantElseStandard()
        Dim usr As New User(1, "Muster", "Erika")

        usr.OrgUnitLevel = User.LVL_LEADER
        Assert.Equal("Leiter", usr.OrgUnitLevelString)
        usr.OrgUnitLevel = User.LVL_ASSISTANT
        Assert.Equal("Assistent", usr.OrgUnitLevelString)
        ' Any level other than leader or assistant, here the virtual level, gives "Standard".
        usr.OrgUnitLevel = User.LVL_VIRTUAL
        Assert.Equal("Standard", usr.OrgUnitLevelString)
    End Sub

End Class
