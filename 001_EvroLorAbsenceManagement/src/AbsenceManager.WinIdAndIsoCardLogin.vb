' Builds the list of possible deputies for the logged-in user, logs a user in by Windows SID or
' ISO card id, and works out a user's level within the organisational-unit hierarchy. Windows
' login encrypts the SID, reads the matching user row and fills an AbsenceUser with its
' authorisations and attributes. It then stores that user in LoggedUser and derives OrgUnitLevel
' and the unit's authorisations from it. The deputy list reads the same LoggedUser fields
' (OrgUnit, OrgUnitLevel, DefaultDeputy, authorisations), so it relies on a completed login. Card
' login maps the card id to a user id and hands over to AuthenticateUser.
Imports System.Data.SqlClient
Imports EvroLor.Utils.Data
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils

Partial Public Class AbsenceManager

#Region "Fields"
#End Region

#Region "Passives"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Aktualisiert die Stellvertreterliste
    ''' </summary>
    ''' <param name="ul">Liste</param>
    Public Function AktualisiereMoeglicheStellvertreterListe_ALT(ByRef ul As List(Of AbsenceUser), Optional ergaenzeMitarbeiterAusFremdenAbteilungen As Boolean = False) As List(Of AbsenceUser)
        'Dieser Fall sollte eigentlich nicht auftreten, es wird aber Vorsichtshalber
        'getestet
        If LoggedUser.DefaultDeputy Is Nothing Then
            ' The default deputy is reloaded from the stored user record when missing, because the
            ' filter below compares DefaultDeputy.ID and the fallback at the end copies its
            ' fields.
            LoggedUser.DefaultDeputy = GetUser(LoggedUser.ID, False, False, True, False, False, 1).DefaultDeputy
        End If
        ' The parent unit is loaded lazily, because the sibling-unit branches below read both
        ' Parent.ID and Parent.OrganisationalUnits.
        If LoggedUser.OrgUnit.Parent Is Nothing Then
            Dim parentId As Integer = GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID)
            Dim parentOu As Utils.AbsenceOrganisationalUnit = GetOrganisationalUnitByID(parentId)
            LoggedUser.OrgUnit.Parent = parentOu
        End If

        'Prüfe mögliche Berechtigungen des angemeldeten Benutzers. Aus der Kombination erzeugt man die
        'mögliche Stellvertreterliste.
        Dim UM_ORG_SHOW_ALL_ORG_ON As Boolean = LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON")
        ' Leaders and assistants see their own unit even without the explicit right; OrgUnitLevel
        ' is the value set by GetOrgUnitLevel during login.
        Dim UM_OWN_ORGUNIT_VISIBLE As Boolean = (LoggedUser.OrgUnitLevel = UserManagement.User.LVL_LEADER OrElse LoggedUser.OrgUnitLevel = UserManagement.User.LVL_ASSISTANT OrElse LoggedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE"))
        Dim UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED As Boolean = LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED")
        Dim UM_CAN_VIEW_SUB_GROUPS As Boolean = LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS")

        ' Phase one only gathers candidates into ul, and phase two below decides who stays. With
        ' the show-all right, a single GetUserListLight call on a unit built with id -1 replaces
        ' the per-unit lookups.
        If UM_ORG_SHOW_ALL_ORG_ON Then
            'In diesem Fall kann die gesamte Stellvertreterliste ausgefilter werden, wenn die OrgUnit Parent des aktuellen Benutzers bekannt ist
            'Nun wird dieser ausgefiltert und als Stellvertreter geprüft
            Dim listAllUser As List(Of AbsenceUser) = GetUserListLight(New UserManagement.OrganisationalUnit(-1, String.Empty), 1, False, "NORMAL")
            For Each n As AbsenceUser In listAllUser
                ' Duplicates are detected by ID rather than by reference, so entries the caller
                ' already put into ul are kept and not added twice.
                If Not ul.Exists(Function(x) x.ID = n.ID) Then
                    ul.Add(n)
                End If
            Next
        Else
            If UM_OWN_ORGUNIT_VISIBLE Then
                'In diesem Fall werden die Mitglieder der eigenen Abteilung aufgenommen
                Dim listOfUsers As List(Of AbsenceUser) = GetUserListLight(LoggedUser.OrgUnit, 1, False, "NORMAL")
                For Each n As AbsenceUser In listOfUsers
                    If Not ul.Exists(Function(x) x.ID = n.ID) Then
                        ul.Add(n)
                    End If
                Next
            End If

            ' Only the direct child units of the user's own unit are read here; grandchildren are
            ' not visited.
            If UM_CAN_VIEW_SUB_GROUPS = True Then
                'Erzeuge eine Liste von Stellver für alle OrgUnits die unterhalb des Benutzers angebunden sind
                For Each u As Utils.AbsenceOrganisationalUnit In LoggedUser.OrgUnit.OrganisationalUnits
                    Dim listOfSubOrgUnitUsers As List(Of AbsenceUser) = GetUserListLight(u, 1, False, "NORMAL")
                    For Each n As AbsenceUser In listOfSubOrgUnitUsers
                        If Not ul.Exists(Function(x) x.ID = n.ID) Then
                            ul.Add(n)
                        End If
                    Next
                Next
            End If

            ' Gathers the members of the parent unit itself and then the members of every sibling
            ' unit under that parent.
            If UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED Then
                'In diesem Fall sind auch alle User auf der gleichen Ebene Stellvertreter
                'INPRG 2508
                Dim listOfOpenOrgUnitUsers As List(Of AbsenceUser) = GetUserListLight(LoggedUser.OrgUnit.Parent, 1, False, "NORMAL")
                For Each n As AbsenceUser In listOfOpenOrgUnitUsers
                    If Not ul.Exists(Function(x) x.ID = n.ID) Then
                        ul.Add(n)
                    End If
                Next

                'Erzeuge für jede OrgUnit die auf der selben Ebene angesiedelt ist, eine Subgroup von eligeblen StdV
                For Each ou As UserManagement.OrganisationalUnit In LoggedUser.OrgUnit.Parent.OrganisationalUnits
                    ' The own unit is skipped here because its members come only through the
                    ' own-unit right.
                    If ou.ID <> LoggedUser.OrgUnit.ID Then
                        Dim listOfSubOrgUnitUsers As List(Of AbsenceUser) = GetUserListLight(ou, 1, False, "NORMAL")
                        For Each n As AbsenceUser In listOfSubOrgUnitUsers
                            If Not ul.Exists(Function(x) x.ID = n.ID) Then
                                ul.Add(n)
                            End If
                        Next
                    End If
                Next
            End If
        End If

        'Nun bleiben bei positiven Filter noch folgende Auswahlberechtigungen:
        'a) Prüfe, ob aktuell anwesen: DefaultDeputy
        'b) Prüfe die gültigen Organisationseinheiten UM_ORG_SHOW_ALL_ORG_ON oder UM_OWN_ORGUNIT_VISIBLE oder UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED
        'c) Prüfe, ob der Eigentümer in die gültige Abteilung fällt
        Dim hasDefaultDeputy As Boolean = False
        ' Phase two fills a fresh list, so candidates in ul that fail every rule, including those
        ' supplied by the caller, do not reach the result.
        Dim tmpEligibleAbsenceUserList As New List(Of AbsenceUser)

        For Each mg As AbsenceUser In ul
            ' A candidate who is the default deputy is accepted regardless of the unit rights.
            Dim isDefaultDeputy As Boolean = (Not LoggedUser.DefaultDeputy Is Nothing AndAlso LoggedUser.DefaultDeputy.ID = mg.ID)

            'Der aktuelle Benutzer soll hier nicht aufgelistet werden
            If mg.ID = LoggedUser.ID Then
                Continue For
            End If

            If isDefaultDeputy Then
                If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                    ' Records that the default deputy arrived through the candidates, which stops
                    ' the fallback copy at the end from being added.
                    hasDefaultDeputy = True
                    tmpEligibleAbsenceUserList.Add(mg)
                End If
            Else
                'In diesem Fall kann man sich noch Stellvertreter von Personen anzeigen lassen,
                'die nicht aus defaultOU, noch aus users organisationsuntereinheiten stammen.
                If UM_ORG_SHOW_ALL_ORG_ON Then
                    If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                        tmpEligibleAbsenceUserList.Add(mg)
                    End If
                    Continue For
                End If

                ' The right combinations are tested from most to least specific, and only the
                ' first match applies. For example, a user with the own-unit and sub-group rights
                ' but no root-viewing right falls through to the fourth branch.
                If UM_OWN_ORGUNIT_VISIBLE AndAlso UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED AndAlso UM_CAN_VIEW_SUB_GROUPS Then
                    Dim pass1 As Boolean = False
                    Dim pass2 As Boolean = False

                    ' pass1 marks membership of a direct child unit, and pass2 marks membership of
                    ' any unit listed under the parent.
                    For Each ou As UserManagement.OrganisationalUnit In LoggedUser.OrgUnit.OrganisationalUnits
                        If mg.OrgUnit.ID = ou.ID Then
                            pass1 = True
                            Exit For
                        End If
                    Next

                    For Each ou As UserManagement.OrganisationalUnit In LoggedUser.OrgUnit.Parent.OrganisationalUnits
                        If mg.OrgUnit.ID = ou.ID Then
                            pass2 = True
                            Exit For
                        End If
                    Next

                    ' Members sitting directly in the parent unit are not matched in this branch,
                    ' whereas the next branch accepts them through Parent.ID.
                    If mg.OrgUnit.ID = LoggedUser.OrgUnit.ID Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If

                    ElseIf pass2 Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If

                    ElseIf pass1 Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If

                ElseIf UM_OWN_ORGUNIT_VISIBLE AndAlso UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED Then
                    Dim pass2 As Boolean = False

                    For Each ou As UserManagement.OrganisationalUnit In LoggedUser.OrgUnit.Parent.OrganisationalUnits
                        If mg.OrgUnit.ID = ou.ID Then
                            pass2 = True
                            Exit For
                        End If
                    Next

                    ' Accepts the own unit, the parent unit itself, or any unit listed under the
                    ' parent.
                    If mg.OrgUnit.ID = LoggedUser.OrgUnit.ID OrElse mg.OrgUnit.ID = LoggedUser.OrgUnit.Parent.ID OrElse pass2 Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If

                ElseIf UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED AndAlso UM_CAN_VIEW_SUB_GROUPS Then
                    Dim pass1 As Boolean = False

                    For Each ou As UserManagement.OrganisationalUnit In LoggedUser.OrgUnit.OrganisationalUnits
                        If mg.OrgUnit.ID = ou.ID Then
                            pass1 = True
                            Exit For
                        End If
                    Next

                    ' This combination has no own-unit right, so only the parent unit itself and
                    ' the direct child units are accepted; siblings are not tested here.
                    If mg.OrgUnit.ID = LoggedUser.OrgUnit.Parent.ID Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If
                    If pass1 Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If

                ElseIf UM_OWN_ORGUNIT_VISIBLE AndAlso UM_CAN_VIEW_SUB_GROUPS Then
                    ' Accepts the own unit plus its direct child units. For example, a candidate
                    ' in a grandchild unit matches neither test and is dropped.
                    Dim pass1 As Boolean = False

                    For Each ou As UserManagement.OrganisationalUnit In LoggedUser.OrgUnit.OrganisationalUnits
                        If mg.OrgUnit.ID = ou.ID Then
                            pass1 = True
                            Exit For
                        End If
                    Next

                    If mg.OrgUnit.ID = LoggedUser.OrgUnit.ID Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If
                    If pass1 Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If

                ElseIf UM_CAN_VIEW_SUB_GROUPS Then
                    Dim pass1 As Boolean = False

                    For Each ou As UserManagement.OrganisationalUnit In LoggedUser.OrgUnit.OrganisationalUnits
                        If mg.OrgUnit.ID = ou.ID Then
                            pass1 = True
                            Exit For
                        End If
                    Next

                    If pass1 Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If

                ElseIf UM_OWN_ORGUNIT_VISIBLE Then
                    If mg.OrgUnit.ID = LoggedUser.OrgUnit.ID Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If
                ElseIf UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED Then
                    If mg.OrgUnit.ID = LoggedUser.OrgUnit.Parent.ID Then
                        If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = mg.ID) Then
                            tmpEligibleAbsenceUserList.Add(mg)
                        End If
                    End If
                End If
            End If
        Next

        'Ermittle die Stellvertketung aufgrund von Gruppen, ggfs. werden Mitarbeiter aus anderen
        'Organisationseinheiten hinzugefügt
        Dim stellvertreterGruppeU As New List(Of AbsenceUser)
        ' Members of the user's deputy group are added without passing the unit filter, so they
        ' can come from any unit; a group id of zero or less means no group.
        Dim groupId As Long = GetStellvertreterGruppe(LoggedUser)
        If groupId > 0 Then
            ' Group membership is evaluated at the current moment, so members whose validity has
            ' ended or not yet begun are expected to be left out by GetUserDerGruppe.
            Dim gueltigkeitsDatum As DateTime = DateTime.Now
            Dim listOfUsers As New List(Of Long)
            listOfUsers = GetUserDerGruppe(groupId, gueltigkeitsDatum)

            For Each u As Long In listOfUsers
                ' Each group member is loaded as a full user with the same flags used for the
                ' default deputy above.
                Dim nU As AbsenceUser = GetUser(CULng(u), False, False, True, False, False, 1)
                stellvertreterGruppeU.Add(nU)
            Next

            'Gemäß INPRG 3913 müssen die Stellvertretersbedingung hoch gesetzt werden, da die Suchergebnisse um andere Benutzer aus anderen OEs erweitert werden.
            For Each n As AbsenceUser In stellvertreterGruppeU
                ' The user is excluded here as well, matching the self-exclusion in the filter
                ' loop.
                If Not tmpEligibleAbsenceUserList.Contains(n) AndAlso n.ID <> LoggedUser.ID Then
                    tmpEligibleAbsenceUserList.Add(n)
                End If
            Next
        End If

        ' If the default deputy was not among the candidates, a copy carrying its ID, names and
        ' unit is appended, so the configured deputy is always offered. An ID of 0 counts as no
        ' deputy.
        If hasDefaultDeputy = False Then
            If Not LoggedUser.DefaultDeputy Is Nothing AndAlso LoggedUser.DefaultDeputy.ID <> 0 Then
                Dim stndDeputy As New AbsenceUser
                stndDeputy.ID = LoggedUser.DefaultDeputy.ID
                stndDeputy.SurName = LoggedUser.DefaultDeputy.SurName
                stndDeputy.FirstName = LoggedUser.DefaultDeputy.FirstName
                stndDeputy.OrgUnit = LoggedUser.DefaultDeputy.OrgUnit

                'Falls nicht gesetzt, trage den definierten Stellvertreter in die Liste ein.
                If Not tmpEligibleAbsenceUserList.Exists(Function(x) x.ID = stndDeputy.ID) Then
                    tmpEligibleAbsenceUserList.Add(stndDeputy)
                End If
            End If
        End If

        'Finale Zuweisung der Liste
        ul = tmpEligibleAbsenceUserList

        Return ul
    End Function

    ''' <summary>
    ''' Die Hauptklasse bietet eine Public-Funktion um einen angemldeten Benutzer wie folgt zu erkennen.
    ''' </summary>
    ''' <param name="u">Windows-Benutzer</param>
    ''' <returns>Boolen</returns>
    Public Function AuthenticateUserOverWinID(u As System.Security.Principal.WindowsIdentity, ByRef message As String, Optional isZEWeb As Boolean = False) As Boolean
        ' Passes on the SID taken from the identity's User property.
        Return AuthenticateUserOverWinID(u.User, message, isZEWeb)
    End Function

    ''' <summary>
    ''' Die Hauptklasse bietet eine Public-Funktion um einen angemldeten Benutzer wie folgt zu erkennen.
    ''' </summary>
    ''' <param name="uSid">Windows-Sid des Benutzers</param>
    ''' <returns>Boolen</returns>
    Public Function AuthenticateUserOverWinID(uSid As System.Security.Principal.SecurityIdentifier, ByRef message As String, Optional isZEWeb As Boolean = False) As Boolean
        ' Stays False on any exception; the message is chosen after the Try block from this flag
        ' alone.
        Dim userExists As Boolean = False
        Try
            Dim tmpAbsUser As New AbsenceUser
            Dim sqlStr As String = String.Empty
            'benutzer Authentifizieren, dazu Objekt AbsenceUser füllen

            'Verschlüsselt die Windows-ID
            Dim cryptor As New Cryptor
            Dim windowsID As String = String.Empty
            ' The lookup compares against the encrypted SID, so a row matches only if Encrypt
            ' yields the same text that was stored for that SID.
            windowsID = cryptor.Encrypt(uSid.ToString)
            'get User
            Select Case _connection.Engine
                Case DataManagement.DbEngine.Oracle
                    Throw New NotImplementedException
                Case DataManagement.DbEngine.MSSQL
                    sqlStr = My.Resources.MSSQL_GetUserByWindowsID
                    ' Placeholder 0 receives the language and placeholder 1 the encrypted SID.
                    sqlStr = String.Format(sqlStr, _language, windowsID)
                Case Else
                    Throw New NotImplementedException
            End Select

            Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(sqlStr, True).CreateDataReader
            ' With no rows, userExists stays False. With several rows, each one overwrites
            ' tmpAbsUser and LoggedUser, so the last row wins.
            While rdr.Read
                tmpAbsUser.ID = SafeReaders.GetValueAsUlongOrError(rdr, "userID")
                tmpAbsUser.SurName = SafeReaders.GetValueAsString(rdr, "surname")
                tmpAbsUser.FirstName = SafeReaders.GetValueAsString(rdr, "firstname")
                tmpAbsUser.MiddleName = SafeReaders.GetValueAsString(rdr, "middlename")
                tmpAbsUser.Email = SafeReaders.GetValueAsString(rdr, "email")
                tmpAbsUser.Position = SafeReaders.GetValueAsString(rdr, "position")
                tmpAbsUser.LoginName = SafeReaders.GetValueAsString(rdr, "loginName")

                ' Any other gender value leaves Gender at its default.
                Select Case SafeReaders.GetValueAsString(rdr, "genderValue")
                    Case "male"
                        tmpAbsUser.Gender = UserManagement.Gender.Male
                    Case "female"
                        tmpAbsUser.Gender = UserManagement.Gender.Female
                End Select
                tmpAbsUser.PersonalNumber = SafeReaders.GetValueAsString(rdr, "personalNumber")
                ' Missing dates fall back to 1900-01-01, and a missing retirement date falls back
                ' to 2200-01-01, so a user without one never counts as retired.
                tmpAbsUser.Birthday = SafeReaders.GetValueAsDateTime(rdr, "birthday").GetValueOrDefault(New DateTime(1900, 1, 1))
                tmpAbsUser.EntryDate = SafeReaders.GetValueAsDateTime(rdr, "entryDate").GetValueOrDefault(New DateTime(1900, 1, 1))
                tmpAbsUser.RetirementDate = SafeReaders.GetValueAsDateTime(rdr, "retirementDate").GetValueOrDefault(New DateTime(2200, 1, 1))
                tmpAbsUser.OrgUnit = New UserManagement.OrganisationalUnit(SafeReaders.GetValueAsIntegerOrError(rdr, "organisationalUnitID"), SafeReaders.GetValueAsString(rdr, "organisationalUnitName"))

                'load "additional authorisation" and build list
                tmpAbsUser.Authorisations = AuthenticateOfLoggedUser(tmpAbsUser)

                'load Attributes (Settings)
                tmpAbsUser.Attributes = GetUserAttributes(tmpAbsUser, True, False)
                ' Settings from the two GetUserAttributes calls, which differ only in the second
                ' flag, are merged into the first call's list, so that call must return a list
                ' rather than Nothing.
                tmpAbsUser.Attributes.AddRange(GetUserAttributes(tmpAbsUser, False, False))

                tmpAbsUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(rdr, "SubstitutionRequired").GetValueOrDefault
                tmpAbsUser.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(rdr, "obligatorySubstitutes").GetValueOrDefault

                tmpAbsUser.Authenticated = True

                ' LoggedUser still holds the previous session user at this point, since it is
                ' replaced only below, so this check depends on an earlier login.
                If LoggedUser.ID > 0 Then
                    CheckAndLoadRepresentedUser()
                End If

                ' The approval count comes from a separate light user load, because the login
                ' query does not supply it.
                tmpAbsUser.EntryApprovalCount = GetUserLight(tmpAbsUser.ID).EntryApprovalCount

                ' Authorised units are loaded for the new user before it becomes LoggedUser.
                LoadAuthOrgUnits(tmpAbsUser)
                LoggedUser = tmpAbsUser
                ' A userID of 0 counts as no user, and the authorised units are reset to an empty
                ' list.
                If LoggedUser.ID = 0 Then
                    _authOrgUnits = New UserManagement.OrganisationalUnitList
                    userExists = False
                Else
                    userExists = True
                End If

            End While
            rdr.Close()
            ' The cache is cleared after the new user is read and before any level or
            ' authorisation lookups run for it.
            ClearCache()

            If userExists Then
                ' The level must be set first, because GetOrgUnitAuthorisation receives
                ' OrgUnitLevel and the deputy list also reads it.
                GetOrgUnitLevel(LoggedUser)
                LoggedUser.OrgUnit.Authorisations = GetOrgUnitAuthorisation(LoggedUser.OrgUnit, LoggedUser.OrgUnitLevel, True, False)
                FillLeaderAndAsistentUnitIds()

                Dim hasYearsCreated As Boolean = False
                ' Ensures a vacation year exists for the current calendar year; the
                ' hasYearsCreated result is not used afterwards.
                If tmpAbsUser.ID <> 0 Then
                    EnsureVacationYearForUser(tmpAbsUser, DateTime.Now.Year, hasYearsCreated, Nothing)
                End If
            End If

        Catch ex As Exception
            ' On failure the authorised units are emptied. LoggedUser may already hold the new
            ' user if the exception came after it was assigned.
            _authOrgUnits = New UserManagement.OrganisationalUnitList
            AppLogManager.Error(ex, LogAppModul.None)
        End Try
        If userExists Then
            message = My.Resources.MSG_LoginSuccessful
        Else
            message = My.Resources.MSG_UserUnknown
        End If
        Return userExists

    End Function

    ''' <summary>
    ''' Returns the highest unitUserLevelID among the user's membership rows in that unit, skipping
    ''' ONLY_PRIORITY rows. For example, rows with levels 1 and 3 give 3, and no rows or only null
    ''' levels give 0.
    ''' </summary>
    Public Function GetOrgUnitLevel(orgUnitId As Integer, userId As ULong) As Integer
        Dim maxLevel As Integer = 0
        Dim sqlQry As String = String.Empty
        Select Case _connection.Engine
            Case DataManagement.DbEngine.Oracle
                Throw New NotImplementedException
            Case DataManagement.DbEngine.MSSQL
                ' Both ids are formatted as quoted literals straight into the query text.
                sqlQry = "Select * FROM OrganisationalUnit_has_User WHERE organisationalUnitID = '{0}' AND userID = '{1}' AND unitUserTypeID <> 'ONLY_PRIORITY'"
                sqlQry = String.Format(sqlQry, orgUnitId, userId)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(sqlQry, True).CreateDataReader()
        Dim thisLevel As Integer = 0
        While rdr.Read
            thisLevel = SafeReaders.GetValueAsInteger(rdr, "unitUserLevelID").GetValueOrDefault
            If thisLevel > maxLevel Then
                maxLevel = thisLevel
            End If
        End While
        rdr.Close()
        Return maxLevel
    End Function

    ''' <summary>
    ''' Sets usr.OrgUnitLevel from the own unit and then optionally raises it by walking up the
    ''' parent units.
    ''' </summary>
    Public Sub GetOrgUnitLevel(ByRef usr As AbsenceUser)
        usr.OrgUnitLevel = GetOrgUnitLevel(usr.OrgUnit.ID, usr.ID)

        ' Inheritance runs only while the level is below leader and the global
        ' PERMISSION_INHERITANCE parameter reads "1".
        If usr.OrgUnitLevel < UserManagement.User.LVL_LEADER Then
            ' Wenn der aktuelle Benutzer user-scope-Rechte auf einer OU hat, auf der er selbst
            ' auch Mitglied ist, und es bestehen keinerlei Rechte auf höher gelegnen Hierarchien,

            If GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then
                ' dann soll laut Statthalter der OrgUnitLevel-Rechte das OU-level 2 sein bzw.
                ' die höchst gefundene Berechtigung vererbt werden.
                ' Wenn hier der eigentliche Root-Level der Strucktur USer_Unit_level 2 als
                ' höchsten Level hätte, würde diese logik richtig sein. (geplant)
                Dim highestOu As UserManagement.OrganisationalUnit
                Dim parentOuId As Integer = GetParentOrganisationalUnitID(usr.OrgUnit.ID)
                Dim currentOuId As Integer = usr.OrgUnit.ID
                Dim currentLv As Integer = 0
                ' Walks upward one parent per pass and keeps the maximum level found. The walk
                ' stops once the level reaches leader, the unit id is not positive, the parent
                ' cannot be resolved, or an error occurs. Example: level 0 in the own unit, 0 in
                ' the parent and 2 in the grandparent gives 2, unless a leader level is met
                ' earlier.
                While currentOuId > 0 AndAlso usr.OrgUnitLevel < UserManagement.User.LVL_LEADER
                    Try

                        ' A parent id of 0 means the top has been reached, and the unit from
                        ' GetMeinOrganisationalUnit is used instead; it is cached in meinOrgUnit
                        ' for later calls.
                        If parentOuId = 0 Then
                            If (meinOrgUnit Is Nothing) Then
                                meinOrgUnit = GetMeinOrganisationalUnit()
                            End If
                            highestOu = meinOrgUnit
                        Else
                            ' Parents are looked up only within the authorised unit trees, so
                            ' LoadAuthOrgUnits must have run first; a Nothing result ends the
                            ' walk.
                            highestOu = DirectCast(_authOrgUnits.GetOrganisationalUnitByIDInTrees(parentOuId), Utils.AbsenceOrganisationalUnit)
                        End If

                        If (highestOu Is Nothing) Then Exit While

                        currentOuId = highestOu.ID
                        parentOuId = GetParentOrganisationalUnitID(highestOu.ID)
                    Catch ex As Exception
                        ' Any error ends the walk quietly and keeps the level found so far.
                        Exit While
                    End Try

                    currentLv = GetOrgUnitLevel(currentOuId, usr.ID)
                    ' The level only ever rises during the walk.
                    If currentLv > usr.OrgUnitLevel Then usr.OrgUnitLevel = currentLv
                End While
            End If
        End If
    End Sub

    ''' <summary>
    ''' Erkennt einen Benutzer anhand einer gelesenen ISO-Card-Id.
    ''' </summary>
    ''' <param name="IsoId">ISO-Card-Laufzeitindetifikationsnummer (Long)</param>
    ''' <param name="message">Statusstring bei Fehler</param>
    Public Function AuthenticateISOCard(IsoId As Long, ByRef message As String,
                                        Optional isSuite As Boolean = False,
                                        Optional isZEWeb As Boolean = False) As Boolean
        ' An unregistered card returns False with a fixed English message, without touching
        ' LoggedUser.
        Dim uid As ULong? = GetUserIDByISOCardId(IsoId)
        If IsNothing(uid) Then
            message = "CardId not registered"
            Return False
        End If

        ' The card id takes the place of a password here: an empty password is passed together
        ' with noImpersonation set to True.
        Dim passwort As String = ""

        Dim noImpersonation As Boolean = True

        Return AuthenticateUser(uid.Value, passwort, message, isSuite, isZEWeb, noImpersonation)

    End Function

#End Region

End Class
