' Loads people and organisational units from the database into AbsenceUser and
' AbsenceOrganisationalUnit objects and decides which of them the logged-in user may see. Each
' method builds a query, either through the stored-procedure helpers or as SQL text run on
' _connection. It then reads the rows with SafeReaders, substituting fixed defaults for missing
' columns. Visibility checks use LoggedUser, _authOrgUnits, _representedOrgUnits and
' _representedUser, so these must be set before the unit and user lookups are called. Unit loading
' is recursive: each accepted unit fetches its own children, work days and date lists. When
' PERMISSION_INHERITANCE is "1", GetOrgUnitUsersByType also climbs the parent chain.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Drawing
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Constants
Imports EvroLor.Utils.Data.DTO
Imports EvroLor.Utils.Language
Imports Microsoft.SqlServer.Management.Smo

Partial Public Class AbsenceManager
#Region "Personell functions"
    ''' <summary>
    ''' Returns a List of User which can be found in siteDB
    ''' </summary>
    ''' <returns>A List of User or an empty list in case of an error</returns>
    ''' <remarks></remarks>
    Public Function GetUserList(orgUnit As OrganisationalUnit, searchTerm As String, Optional appVisible As Integer = 1) As List(Of AbsenceUser)
        ' Builds one AbsenceUser per row of the name search. It adds that user only if the
        ' visibility rules at the end of the loop accept them, so the result can be shorter than
        ' the row count.
        Dim usrlist As New List(Of AbsenceUser)
        Dim user As AbsenceUser
        Dim dr As System.Data.DataTableReader
        Dim orgUnitID As Integer
        Dim orgUnitName As String
        Dim unitUserLevelID As Integer
        Dim minAge As Integer = 0
        Dim paging As String = "NORMAL"
        ' The minimum age is fixed at 0 and the paging mode at "NORMAL", so callers can vary only
        ' the unit, search term and appVisible.
        dr = EvroLor.Utils.Data.BL.StoredProceduresManager.GetUserListByName(_language, orgUnit.ID, minAge, searchTerm, paging, appVisible).CreateDataReader

        While dr.Read
            ' A missing unit ID or unit level becomes 0 through GetValueOrDefault.
            orgUnitID = SafeReaders.GetValueAsInteger(dr, "organisationalUnitID").GetValueOrDefault
            orgUnitName = SafeReaders.GetValueAsString(dr, "organisationalUnitName")
            unitUserLevelID = SafeReaders.GetValueAsInteger(dr, "unitUserLevelID").GetValueOrDefault
            user = New AbsenceUser(SafeReaders.GetValueAsUlongOrError(dr, "userID"), SafeReaders.GetValueAsString(dr, "surname"), SafeReaders.GetValueAsString(dr, "firstname"), SafeReaders.GetValueAsString(dr, "middlename"), SafeReaders.GetValueAsString(dr, "loginName"), SafeReaders.GetValueAsString(dr, "email"), False, New AuthorisationList, New AbsenceOrganisationalUnit(orgUnitID, orgUnitName), unitUserLevelID)
            user.Position = SafeReaders.GetValueAsString(dr, "position")

            ' Any value other than "male" or "female", including a missing one, leaves Gender as
            ' the constructor set it.
            Select Case SafeReaders.GetValueAsString(dr, "genderValue")
                Case "male"
                    user.Gender = Gender.Male
                Case "female"
                    user.Gender = Gender.Female
            End Select

            user.PersonalNumber = SafeReaders.GetValueAsString(dr, "personalNumber")
            ' Missing dates fall back to fixed bounds: entry and birth become 1900-01-01 and
            ' retirement becomes 2200-01-01. A person without a retirement date therefore compares
            ' as still employed.
            user.Birthday = SafeReaders.GetValueAsDateTime(dr, "birthday").GetValueOrDefault(New DateTime(1900, 1, 1))
            user.EntryDate = SafeReaders.GetValueAsDateTime(dr, "entryDate").GetValueOrDefault(New DateTime(1900, 1, 1))
            user.RetirementDate = SafeReaders.GetValueAsDateTime(dr, "retirementDate").GetValueOrDefault(New DateTime(2200, 1, 1))
            ' Colours are stored as ARGB integers; a missing value gives black text on a light
            ' blue background for the user's unit.
            Dim foreColor As Integer = SafeReaders.GetValueAsInteger(dr, "foreColor").GetValueOrDefault(Color.Black.ToArgb)
            Dim backColor As Integer = SafeReaders.GetValueAsInteger(dr, "backColor").GetValueOrDefault(Color.LightBlue.ToArgb)
            user.OrgUnit.ForeColor = Color.FromArgb(foreColor)
            user.OrgUnit.BackColor = Color.FromArgb(backColor)
            ' Makes one attribute lookup per row, so a large result means many extra calls.
            user.Attributes.AddRange(GetUserAttributes(user, True, False))
            user.Priority = SafeReaders.GetValueAsInteger(dr, "priority").GetValueOrDefault
            user.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(dr, "userDefinedApproval", False)
            ' DefaultDeputy is created on every row, with ID 0 when the column is empty. Deputies
            ' 2 to 5 are read only while each earlier one is present: if defaultDeputy3ID is null,
            ' deputies 4 and 5 stay unset even if their columns hold values. Only IDs are filled,
            ' not names.
            user.DefaultDeputy = New AbsenceUser
            user.DefaultDeputy.ID = SafeReaders.GetValueAsUlong(dr, "defaultDeputyID").GetValueOrDefault
            If user.DefaultDeputy.ID > 0 Then
                Dim defaultDepytAliasID As ULong? = SafeReaders.GetValueAsUlong(dr, "defaultDeputy2ID")
                If defaultDepytAliasID IsNot Nothing Then
                    user.DefaultDeputy2 = New AbsenceUser
                    user.DefaultDeputy2.ID = defaultDepytAliasID.Value
                    Dim defaultDepytAlias2ID As ULong? = SafeReaders.GetValueAsUlong(dr, "defaultDeputy3ID")
                    If defaultDepytAlias2ID IsNot Nothing Then
                        user.DefaultDeputy3 = New AbsenceUser
                        user.DefaultDeputy3.ID = defaultDepytAlias2ID.Value
                        Dim defaultDepytAlias3ID As ULong? = SafeReaders.GetValueAsUlong(dr, "defaultDeputy4ID")
                        If defaultDepytAlias3ID IsNot Nothing Then
                            user.DefaultDeputy4 = New AbsenceUser
                            user.DefaultDeputy4.ID = defaultDepytAlias3ID.Value
                            Dim defaultDepytAlias4ID As ULong? = SafeReaders.GetValueAsUlong(dr, "defaultDeputy5ID")
                            If defaultDepytAlias4ID IsNot Nothing Then
                                user.DefaultDeputy5 = New AbsenceUser
                                user.DefaultDeputy5.ID = defaultDepytAlias4ID.Value
                            End If
                        End If
                    End If
                End If
            End If
            user.SubstitutionRequired = SafeReaders.GetValueAsBoolean(dr, "SubstitutionRequired").GetValueOrDefault
            user.Memo = SafeReaders.GetValueAsString(dr, "memo")
            user.IsActive = SafeReaders.GetValueAsBoolean(dr, "hasLogin").GetValueOrDefault

            ' With an authenticated logged user whose ID is above 0, a row is kept in four cases.
            ' It is kept if it is the user's own profile, or if the user has show-all rights. It
            ' is kept for members of the user's own unit when the user is leader or assistant or
            ' holds one of two authorisations. It is kept for members of another unit found in
            ' _authOrgUnits. All other rows are dropped.
            If LoggedUser.ID > 0 AndAlso LoggedUser.Authenticated Then
                'Eigenes Profil anzeigen
                If user.ID = LoggedUser.ID Then
                    usrlist.Add(user)
                ElseIf LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") Then
                    'Funktionsrecht alle anzeigen
                    usrlist.Add(user)
                ElseIf LoggedUser.OrgUnit.ID = user.OrgUnit.ID AndAlso (LoggedUser.OrgUnitLevel = UserManagement.User.LVL_LEADER OrElse LoggedUser.OrgUnitLevel = UserManagement.User.LVL_ASSISTANT OrElse LoggedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") OrElse LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED")) Then
                    'Anzeigen in eigener OE
                    usrlist.Add(user)
                ElseIf LoggedUser.OrgUnit.ID <> user.OrgUnit.ID AndAlso _authOrgUnits.IDExistsInTrees(user.OrgUnit.ID) Then
                    'Anzeigen in berechtigter OE
                    usrlist.Add(user)
                End If
            Else
                'Kein angemeldeter Benutzer, erst mal anzeigen.
                usrlist.Add(user)
            End If

        End While

        dr.Close()
        Return usrlist
    End Function

    ''' <summary>
    ''' Unlike GetUserList, this applies no visibility filter. Every returned row becomes a user
    ''' with its authorisations and attributes loaded.
    ''' </summary>
    Public Function GetUserListByUnitAndLevel(orgUnit As OrganisationalUnit, orgUnitLevel As Integer, Optional userType As UnitUserType = UnitUserType.Normal) As List(Of AbsenceUser)
        Dim usrlist As New List(Of AbsenceUser)
        Dim user As AbsenceUser

        Dim paging As String = "NORMAL"
        ' The user type picks the paging mode. Control gives "CONTROL", Alias1 gives "ALIAS" and
        ' Priority gives "ONLY_PRIORITY". Normal or any other value keeps "NORMAL".
        Select Case userType
            Case UnitUserType.Control
                paging = "CONTROL"
            Case UnitUserType.Alias1
                paging = "ALIAS"
            Case UnitUserType.Priority
                paging = "ONLY_PRIORITY"
        End Select

        ' appVisible is fixed at 1 here.
        Dim dr As System.Data.DataTableReader = EvroLor.Utils.Data.BL.StoredProceduresManager.GetUserList(_language, orgUnit.ID, orgUnitLevel, paging, 1).CreateDataReader

        While dr.Read
            Dim orgUnitID As Integer = SafeReaders.GetValueAsInteger(dr, "organisationalUnitID").GetValueOrDefault
            Dim orgUnitName As String = SafeReaders.GetValueAsString(dr, "organisationalUnitName")
            Dim unitUserLevelID As Integer = SafeReaders.GetValueAsInteger(dr, "unitUserLevelID").GetValueOrDefault
            user = New AbsenceUser(SafeReaders.GetValueAsUlongOrError(dr, "userID"), SafeReaders.GetValueAsString(dr, "surname"), SafeReaders.GetValueAsString(dr, "firstname"), SafeReaders.GetValueAsString(dr, "middlename"), SafeReaders.GetValueAsString(dr, "loginName"), SafeReaders.GetValueAsString(dr, "email"), False, New AuthorisationList, New OrganisationalUnit(orgUnitID, orgUnitName), unitUserLevelID)
            user.Position = SafeReaders.GetValueAsString(dr, "position")

            Select Case SafeReaders.GetValueAsString(dr, "genderValue")
                Case "male"
                    user.Gender = Gender.Male
                Case "female"
                    user.Gender = Gender.Female
            End Select

            user.PersonalNumber = SafeReaders.GetValueAsString(dr, "personalNumber")
            user.Birthday = SafeReaders.GetValueAsDateTime(dr, "birthday").GetValueOrDefault(New DateTime(1900, 1, 1))
            user.EntryDate = SafeReaders.GetValueAsDateTime(dr, "entryDate").GetValueOrDefault(New DateTime(1900, 1, 1))
            user.RetirementDate = SafeReaders.GetValueAsDateTime(dr, "retirementDate").GetValueOrDefault(New DateTime(2200, 1, 1))
            ' Authorisations are loaded before the unit is overwritten for non-Normal types. They
            ' therefore belong to the queried unit and level, while the unit shown on the user
            ' becomes the origin unit.
            user.OrgUnit.Authorisations = GetOrgUnitAuthorisation(user.OrgUnit, user.OrgUnitLevel, True, False)
            user.Authorisations = GetUserAuthorisation(user)
            If userType <> UnitUserType.Normal Then
                ' For control, alias and priority lists, the row's origUnitID and origUnitName
                ' replace the unit the query was run for.
                user.OrgUnit.ID = SafeReaders.GetValueAsIntegerOrNull(dr, "origUnitID")
                user.OrgUnit.Name = SafeReaders.GetValueAsString(dr, "origUnitName")
            End If
            user.Priority = SafeReaders.GetValueAsInteger(dr, "priority").GetValueOrDefault
            ' Only "ALIAS" and "CONTROL" are recognised. Every other text, including a priority
            ' row, yields Normal, so UserType is never set to Priority here.
            Select Case SafeReaders.GetValueAsString(dr, "unitUserTypeID")
                Case "ALIAS"
                    user.UserType = UnitUserType.Alias1
                Case "CONTROL"
                    user.UserType = UnitUserType.Control
                Case Else
                    user.UserType = UnitUserType.Normal
            End Select
            user.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(dr, "userDefinedApproval", False)
            ' Attributes is replaced rather than appended to. It is then extended by a second
            ' lookup with the first flag cleared, which makes two attribute calls per row.
            user.Attributes = GetUserAttributes(user, True, False)
            user.Attributes.AddRange(GetUserAttributes(user, False, False))
            user.SubstitutionRequired = SafeReaders.GetValueAsBoolean(dr, "SubstitutionRequired").GetValueOrDefault
            user.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(dr, "obligatorySubstitutes").GetValueOrDefault
            user.IsActive = SafeReaders.GetValueAsBoolean(dr, "hasLogin").GetValueOrDefault

            usrlist.Add(user)
        End While

        dr.Close()
        Return usrlist
    End Function

    ''' <summary>
    ''' Gibt eine Liste, aller Benutzer in der aktuelen Organisationseinheit zurück, die die angegebene Anforderung erfüllen.
    ''' </summary>
    ''' <returns>Liste aktueller Benutzer oder leere Liste im Fehlerfall</returns>
    ''' <remarks></remarks>
    Public Function GetOrgUnitUsersByType(orgUnit As OrganisationalUnit, orgUnitLevel As Integer) As List(Of AbsenceUser)
        ' Returns the visible users holding the given level in the unit, in ascending priority. If
        ' inheritance is switched on, users of the same level in every ancestor unit are appended.
        Dim ueListe As New List(Of AbsenceUser)
        Dim query As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.None
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                query = "Select * FROM OrganisationalUnit_has_User WHERE organisationalUnitID = '{0}' AND unitUserLevelID = '{1}' AND userID IN (SELECT userID FROM [User] WHERE visible = '1') ORDER BY [priority] ASC"
                query = String.Format(query, orgUnit.ID, orgUnitLevel)
            Case Else
                Throw New NotImplementedException
        End Select

        ' The query filters on visible = '1' in the User table, so hidden users never reach
        ' GetUser.
        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader

        While dr.Read
            ' Each row costs a full GetUser call; only the priority is taken from the membership
            ' row.
            Dim newUser As AbsenceUser = GetUser(SafeReaders.GetValueAsUlongOrError(dr, "userID"), False, False, True, False, False, 1)
            newUser.Priority = SafeReaders.GetValueAsInteger(dr, "priority").GetValueOrDefault
            ueListe.Add(newUser)
        End While

        dr.Close()

        ' Recursion stops because GetParentOrganisationalUnitID returns -1 for unit 0. Example:
        ' unit 5 has parent 2, whose parent is 0. The result lists unit 5's users, then unit 2's
        ' list, which already contains unit 0's users, with duplicates skipped.
        If GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then
            Dim parentOrgUnit As New OrganisationalUnit
            ' A unit with no database row gets parent 0, so the climb then continues at the root.
            parentOrgUnit.ID = GetParentOrganisationalUnitID(orgUnit.ID)

            If parentOrgUnit.ID >= 0 Then
                For Each parentAdmin As AbsenceUser In GetOrgUnitUsersByType(parentOrgUnit, orgUnitLevel)
                    ' Duplicates are detected by ID, so a person in both child and parent keeps
                    ' the child's entry and priority.
                    If Not ueListe.Exists(Function(t As User) t.ID = parentAdmin.ID) Then
                        ueListe.Add(parentAdmin)
                    End If
                Next
            End If
        End If

        Return ueListe
    End Function

    Public Function GetUserList(Optional appVisible As Integer = 1, Optional ueberspringtDenFehler As Integer = 0) As List(Of AbsenceUser)
        Dim orgUnit As New OrganisationalUnit
        orgUnit.ID = -1
        ' Passes unit ID -1, the same value GetAllAccessibleUsersLight uses for its unit argument.
        Return GetUserList(orgUnit, appVisible, ueberspringtDenFehler, False)
    End Function

    Public Function GetAllAccessibleUsersLight() As List(Of AbsenceUser)
        ' Users with UM_USR_SHOW_DEACTIVATED get appVisible 2; everyone else gets 1.
        Return GetUserListLight(New OrganisationalUnit(-1, "placeholder"), If(LoggedUser.HasAuthorisation("UM_USR_SHOW_DEACTIVATED"), 2, 1), False, "NORMAL")
    End Function
#End Region


#Region "OUs"

    ''' <summary>
    ''' Loads unit 0 and copies the logged user's level from the matching entry in their own unit
    ''' list. It then reloads that unit's authorisations for LoggedUser.OrgUnitLevel. If the user's
    ''' list has no unit 0, the unit is returned as first loaded.
    ''' </summary>
    Private Function GetMeinOrganisationalUnit() As AbsenceOrganisationalUnit
        Dim meineOU As AbsenceOrganisationalUnit = GetOrganisationalUnitByID(0)
        Dim orgUnitList As OrganisationalUnitList = GetOrganisationalUnitListOfUser(LoggedUser)
        For Each o As AbsenceOrganisationalUnit In orgUnitList
            If o.ID = 0 Then
                meineOU.OrgUnitLevelOfLoggedUser = o.OrgUnitLevelOfLoggedUser
                meineOU.Authorisations = GetOrgUnitAuthorisation(meineOU, LoggedUser.OrgUnitLevel, True, False)
                Exit For
            End If
        Next

        Return meineOU
    End Function

    ''' <summary>
    ''' Returns the fully loaded unit with its subtree, work days and date lists. If the ID is not
    ''' found or access is refused, it returns an empty new AbsenceOrganisationalUnit.
    ''' </summary>
    Public Function GetOrganisationalUnitByID(orgUnitID As Integer) As AbsenceOrganisationalUnit
        Dim org As New AbsenceOrganisationalUnit
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.None
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                ' Rows are matched against orgUnitID in the loop below rather than in the query,
                ' so every row is scanned until a match.
                query = String.Format(My.Resources.MSSQL_GetOrganisationalUnitList, -2)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While dr.Read
            Dim orgUnitIDCurrent As Integer? = SafeReaders.GetValueAsInteger(dr, "organisationalUnitID")
            If orgUnitIDCurrent IsNot Nothing Then
                If orgUnitIDCurrent = orgUnitID Then
                    Dim accessAllowed As Boolean = False
                    ' The tree checks run only for a logged user with ID above 0. The
                    ' represented-unit tree counts the same as the user's own authorised units.
                    If Me.LoggedUser.ID > 0 Then
                        accessAllowed = accessAllowed OrElse (_authOrgUnits.IDExistsInTrees(orgUnitID))
                        accessAllowed = accessAllowed OrElse _representedOrgUnits.IDExistsInTrees(orgUnitID)
                    End If
                    ' Access is also granted when no user is logged in (ID 0) or the unit is the
                    ' root 0. It is granted when either the logged or the represented user may
                    ' show all units. It is granted when the unit is the direct parent of the
                    ' logged user's unit and root-folder viewing is allowed.
                    If accessAllowed OrElse Me.LoggedUser.ID = 0 OrElse orgUnitID = 0 OrElse LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") OrElse (_representedUser IsNot Nothing AndAlso _representedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON")) OrElse (LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") AndAlso GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID) = orgUnitID) Then
                        Dim orgUnit As New AbsenceOrganisationalUnit
                        orgUnit.ID = orgUnitID
                        orgUnit.Name = SafeReaders.GetValueAsString(dr, "organisationalUnitName")
                        orgUnit.ExchangeCalendar = SafeReaders.GetValueAsString(dr, "exchangeCalendar")
                        Dim foreColor As Integer = SafeReaders.GetValueAsInteger(dr, "foreColor").GetValueOrDefault(Color.Black.ToArgb)
                        Dim backColor As Integer = SafeReaders.GetValueAsInteger(dr, "backColor").GetValueOrDefault(Color.LightBlue.ToArgb)
                        orgUnit.ForeColor = Color.FromArgb(foreColor)
                        orgUnit.BackColor = Color.FromArgb(backColor)
                        ' Presence and absence limits default to 0.
                        orgUnit.MinPresentPersons = SafeReaders.GetValueAsIntegerOrDefault(dr, "minPresentUsers", 0)
                        orgUnit.MaxAbsentPersons = SafeReaders.GetValueAsIntegerOrDefault(dr, "maxAbsentUsers", 0)
                        ' Missing overtime bounds default to the full Integer range, so they never
                        ' restrict.
                        orgUnit.MinAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(dr, "minAllowedOvertimeMinutes", Integer.MinValue)
                        orgUnit.MaxAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(dr, "maxAllowedOvertimeMinutes", Integer.MaxValue)

                        ' Child units are loaded recursively before the loop exits, so the cost
                        ' grows with the size of the subtree.
                        orgUnit.OrganisationalUnits = GetOrganisationalUnitList(orgUnit)
                        orgUnit.WorkDays = GetOrgUnitWorkDays(orgUnit)
                        orgUnit.Datelists = GetUserDefinedDateListsOfOrganisationalUnit(orgUnit)
                        org = orgUnit
                        ' Stops at the first match; the reader is still closed below.
                        Exit While
                    End If
                End If
            End If
        End While

        dr.Close()

        Return org
    End Function

    Public Function GetParentOrganisationalUnitID(orgUnitID As Integer) As Integer
        ' The root has no parent; -1 ends upward walks such as the one in GetOrgUnitUsersByType.
        If orgUnitID = 0 Then Return -1

        Dim result As Integer = 0
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.None
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                query = String.Format("SELECT parentOrganisationalUnitID FROM OrganisationalUnit WHERE organisationalUnitID = '{0}'", orgUnitID)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        ' If no row matches, result stays 0, which points at the root. With several rows the last
        ' one wins.
        While dr.Read
            result = SafeReaders.GetValueAsInteger(dr, "parentOrganisationalUnitID").GetValueOrDefault
        End While

        dr.Close()

        Return result
    End Function

    Public Function GetParentOrganisationalUnitLight(orgUnitID As Integer) As OrganisationalUnit
        ' The root returns ID -1 with an empty name without querying. A unit with no row gives the
        ' same ID -1 through the initial value.
        If orgUnitID = 0 Then Return New OrganisationalUnit(-1, String.Empty)

        Dim ouID As Integer = -1
        Dim ouName As String = String.Empty
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.None
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                query = String.Format(My.Resources.MSSQL_GetParentOrganisationalUnitLight, orgUnitID)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        While dr.Read
            ouID = SafeReaders.GetValueAsInteger(dr, "ID").GetValueOrDefault(-1)
            ouName = SafeReaders.GetValueAsString(dr, "Name")
        End While

        dr.Close()
        Return New OrganisationalUnit(ouID, ouName)
    End Function

    ''' <summary>
    ''' Returns the accepted child units of orgUnit. Each child has its own subtree, Parent link,
    ''' work days and date lists filled.
    ''' </summary>
    Public Function GetOrganisationalUnitList(orgUnit As OrganisationalUnit) As OrganisationalUnitList
        Dim ouList As New OrganisationalUnitList
        Dim query As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.None
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                query = String.Format(My.Resources.MSSQL_GetOrganisationalUnitList, orgUnit.ID)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim dr As DataTableReader = _connection.ThreadSafeQueryCommand(query, True).CreateDataReader
        'get the intended organisation units into a list
        While dr.Read
            ' Unlike the other readers, a missing unit ID here goes through the OrError variant
            ' instead of a nullable default.
            Dim organisationalUnitID As Integer = SafeReaders.GetValueAsIntegerOrError(dr, "organisationalUnitID")
            Dim accessAllowed As Boolean = False
            If Me.LoggedUser.ID > 0 Then
                accessAllowed = accessAllowed OrElse (_authOrgUnits.IDExistsInTrees(organisationalUnitID))
                accessAllowed = accessAllowed OrElse _representedOrgUnits.IDExistsInTrees(organisationalUnitID)
            End If
            ' This is wider than the single-unit check. UM_CAN_VIEW_SUB_GROUPS or root-folder
            ' viewing accepts any child. With inheritance on, a child is accepted when its parent
            ' is the logged user's unit or the requested unit. Both inheritance terms read the
            ' global parameter and query the parent per row.
            If accessAllowed OrElse Me.LoggedUser.ID = 0 OrElse LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") OrElse organisationalUnitID = 0 OrElse (_representedUser IsNot Nothing AndAlso _representedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON")) OrElse (LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") OrElse LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") OrElse (GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" AndAlso GetParentOrganisationalUnitID(organisationalUnitID) = LoggedUser.OrgUnit.ID) OrElse (GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" AndAlso GetParentOrganisationalUnitID(organisationalUnitID) = orgUnit.ID)) Then
                Dim organisationalUnit As New AbsenceOrganisationalUnit
                organisationalUnit.ID = organisationalUnitID
                organisationalUnit.Name = SafeReaders.GetValueAsString(dr, "organisationalUnitName")
                organisationalUnit.ExchangeCalendar = SafeReaders.GetValueAsString(dr, "exchangeCalendar")
                Dim foreColor As Integer = SafeReaders.GetValueAsInteger(dr, "foreColor").GetValueOrDefault(Color.Black.ToArgb)
                Dim backColor As Integer = SafeReaders.GetValueAsInteger(dr, "backColor").GetValueOrDefault(Color.LightBlue.ToArgb)
                organisationalUnit.ForeColor = Color.FromArgb(foreColor)
                organisationalUnit.BackColor = Color.FromArgb(backColor)
                organisationalUnit.MinPresentPersons = SafeReaders.GetValueAsIntegerOrDefault(dr, "minPresentUsers", 0)
                organisationalUnit.MaxAbsentPersons = SafeReaders.GetValueAsIntegerOrDefault(dr, "maxAbsentUsers", 0)
                organisationalUnit.MinAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(dr, "minAllowedOvertimeMinutes", Integer.MinValue)
                organisationalUnit.MaxAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(dr, "maxAllowedOvertimeMinutes", Integer.MaxValue)

                ' Recursion runs only for accepted children, so a rejected unit hides its whole
                ' subtree. Example: if unit 7 is refused under parent 3, unit 7's children are
                ' never queried from here.
                organisationalUnit.OrganisationalUnits = GetOrganisationalUnitList(organisationalUnit)
                ' Parent points at the object passed in, so the built tree can be walked upward in
                ' memory without further queries.
                organisationalUnit.Parent = orgUnit
                organisationalUnit.WorkDays = GetOrgUnitWorkDays(organisationalUnit)
                organisationalUnit.Datelists = GetUserDefinedDateListsOfOrganisationalUnit(organisationalUnit)
                ouList.Add(organisationalUnit)
            End If
        End While

        dr.Close()


        Return ouList
    End Function

#End Region
End Class
