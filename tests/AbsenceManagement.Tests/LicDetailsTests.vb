Imports System.Globalization

''' <summary>
''' Reading the organisation and the licensed modules from a licence text. The texts are made up
''' here; only the parser is exercised.
''' </summary>
Public Class LicDetailsTests

    Private Shared Sub AssertDemoModule(m As LicModule)
        Assert.Equal("=UrlaubsManager4=", m.Product)
        Assert.Equal("Demolizenz", m.LicenseType)
        Assert.False(m.Standalone)
        Assert.Equal(25, m.ActiveUsers)
        Assert.Equal(250, m.PassiveUsers)
        Assert.False(m.UM4ValidityAlways)
        Assert.Equal(#2/28/2015#, m.UM4ValidityLimit)
    End Sub

    <Fact>
    Public Sub WithoutATextTheDemoDefaultsApply()
        For Each details In {New LicDetails(), New LicDetails(Nothing), New LicDetails(String.Empty)}
            Assert.Equal("DEMO", details.OrgName)
            AssertDemoModule(details.LicList.Single())
        Next
    End Sub

    <Fact>
    Public Sub MainModuleTakesItsTaggedValuesInOrder()
        ' Limits long passed and no permanent validity: a text the licence check would refuse.
        Dim limit As New Date(2019, 6, 30)
        Dim webLimit As New Date(2018, 3, 31)
        Dim text = String.Join(vbCrLf, {
            "=UrlaubsManager4=",
            "#OrgName#", "Beispiel GmbH",
            "#LicenseType#", "Economy Edition",
            "#Standalone#", "True",
            "#ActiveUsers#", "40",
            "#PasiveUsers#", "999",
            "#UM4ValidityAlways#", "False",
            "#UM4ValidityLimit#", limit.ToString("d", CultureInfo.CurrentCulture),
            "=Personnel=", "False",
            "=WebModule=", "True",
            "#WebModuleValidityAlways#", "False",
            "#WebModuleValidityLimit#", webLimit.ToString("d", CultureInfo.CurrentCulture),
            "=Ende="})

        Dim details As New LicDetails(text)

        Assert.Equal("Beispiel GmbH", details.OrgName)
        Dim main = details.LicList.GetLicense("=UrlaubsManager4=")
        Assert.Equal("Economy Edition", main.LicenseType)
        Assert.True(main.Standalone)
        Assert.Equal(40, main.ActiveUsers)
        ' The passive users follow from the edition, the old #PasiveUsers# value is skipped.
        Assert.Equal(4000, main.PassiveUsers)
        Assert.False(main.UM4ValidityAlways)
        Assert.Equal(limit, main.UM4ValidityLimit)

        ' An add-on marked False is left out; one marked True is added as an add-on.
        Assert.Equal(2, details.LicList.Count)
        Dim web = details.LicList(1)
        Dim texts As New Resources.ResourceManager("EvroLor.AbsenceManagement.Resources", GetType(LicDetails).Assembly)
        Assert.Equal(texts.GetString("MOD_WebAccess"), web.Product)
        Assert.Equal(texts.GetString("MOD_AddOn"), web.LicenseType)
        Assert.False(web.UM4ValidityAlways)
        Assert.Equal(webLimit, web.UM4ValidityLimit)
    End Sub

    <Fact>
    Public Sub ReadingStopsAtTheFirstEmptyLineAndAtTheVersionFiveMarker()
        Dim afterBlank As New LicDetails("=UrlaubsManager4=" & vbCrLf & "#OrgName#" & vbCrLf & "Vorne" & vbCrLf & "=Ende=" & vbCrLf & vbCrLf & "=UrlaubsManager4=" & vbCrLf & "#OrgName#" & vbCrLf & "Hinten" & vbCrLf & "=Ende=")
        Assert.Equal("Vorne", afterBlank.OrgName)
        Assert.Single(afterBlank.LicList)

        Dim v5 As New LicDetails("=UrlaubsManager5=" & vbCrLf & "=UrlaubsManager4=" & vbCrLf & "#OrgName#" & vbCrLf & "Nie" & vbCrLf & "=Ende=")
        Assert.Equal("DEMO", v5.OrgName)
        AssertDemoModule(v5.LicList.Single())
    End Sub

End Class
