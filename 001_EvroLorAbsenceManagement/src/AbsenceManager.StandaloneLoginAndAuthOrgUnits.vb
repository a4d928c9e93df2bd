Imports System.Data.SqlClient
Imports Evrolor.Common
Imports Evrolor.Zeiterfassung.Data
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports OrganisationalUnit = EvroLor.UserManagement.OrganisationalUnit
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL

Partial Public Class AbsenceManager

    ''' <summary>
    ''' Checks the login for the user with the given ID and, on a match, makes that user LoggedUser
    ''' with authorisations, attributes and authorised units loaded. A blank password is refused
    ''' unless isISOCardLogin is set, and with that flag the stored password is not compared at all.
    ''' Each False return sets message; Access and unknown engines throw before any query runs.
    ''' </summary>
    Public Function AuthenticateUser(id As UInt64, password As String, ByRef message As String, Optional isSuite As Boolean = False, Optional isZEWeb As Boolean = False, Optional isISOCardLogin As Boolean = False) As Boolean
        Dim user = New AbsenceUser()

        ' Falls das Passwort leer ist, einen Fehler melden. Auf diese Weise wird ein Sicherheitsrisiko ausgeschlossen, denn
        ' das Feld 'LoginPasswort' ist nur verschlüsselt hinterlegt, d.h. man kann theoretisch irgendein
        ' Passwort eingeben und es ist dann doch OK, weil es verschlüsselt das gleiche ist.
        If String.IsNullOrWhiteSpace(password) AndAlso Not isISOCardLogin Then
            message = My.Resources.Resources.MSG_WrongPassword
            Return False
        End If

        Dim sqlComString As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.Mssql
                ' The resource takes the language first and the user ID second, both formatted
                ' straight into the SQL text.
                sqlComString = String.Format(My.Resources.Resources.MSSQL_GetUserByLoginData, _language, id)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sqlComString, True).CreateDataReader()

        ' An empty result means no user with this ID, so the unknown-user message is given instead
        ' of the wrong-password one.
        If Not reader.HasRows Then
            message = My.Resources.Resources.MSG_UserUnknown
            reader.Close()
            Return False
        End If

        ' Passwortdetails in das Objekt laden und verfügbarkeit checken
        Dim crypt As New Cryptor
        ' Rows are tried in turn. The first row whose password matches ends the method with True,
        ' so no later row is read.
        While reader.Read()
            user.ID = SafeReaders.GetValueAsUlongOrError(reader, "userID")
            user.SurName = SafeReaders.GetValueAsString(reader, "surname")
            user.FirstName = SafeReaders.GetValueAsString(reader, "firstname")
            user.MiddleName = SafeReaders.GetValueAsString(reader, "middlename")
            user.Email = SafeReaders.GetValueAsString(reader, "email")
            user.Position = SafeReaders.GetValueAsString(reader, "position")
            user.LoginName = SafeReaders.GetValueAsString(reader, "loginName")
            Dim genderValue = SafeReaders.GetValueAsString(reader, "genderValue")
            ' Gender is set only for exactly "male" or "female"; any other value leaves what the
            ' new AbsenceUser already holds.
            Select Case genderValue
                Case "male"
                    user.Gender = Gender.Male
                Case "female"
                    user.Gender = Gender.Female
            End Select
            user.PersonalNumber = SafeReaders.GetValueAsString(reader, "personalNumber")

            ' Dates are read only for IDs above 0. A missing birthday or entry date becomes 1
            ' January 1900, and a missing retirement date becomes 1 January 2200.
            If user.ID > 0 Then
                user.Birthday = If(SafeReaders.GetValueAsDateTime(reader, "birthday"), New DateTime(1900, 1, 1))
                user.EntryDate = If(SafeReaders.GetValueAsDateTime(reader, "entryDate"), New DateTime(1900, 1, 1))
                user.RetirementDate = If(SafeReaders.GetValueAsDateTime(reader, "retirementDate"), New DateTime(2200, 1, 1))
            End If

            AppLogManager.Info($"Angemeldeter Benutzer: {user.UserFullName}")

            Dim pw = SafeReaders.GetValueAsString(reader, "loginPassword")
            pw = crypt.Decrypt(pw)

            ' The stored value is compared with a fresh encryption of the entered password, so it
            ' only matches a value written by the same Cryptor.Encrypt, as SetUser does.
            If isISOCardLogin OrElse SafeReaders.GetValueAsString(reader, "loginPassword") = crypt.Encrypt(password) Then ' -> OK, das kombinierte Passwort ist noch immer das passende
                user.OrgUnit = New OrganisationalUnit(SafeReaders.GetValueAsIntegerOrError(reader, "organisationalUnitID"), SafeReaders.GetValueAsString(reader, "organisationalUnitName"))
                user.Authorisations = AuthenticateOfLoggedUser(user)
                message = My.Resources.Resources.MSG_LoginSuccessful 'Passwort war richtig
                user.Authenticated = True
                ' Attributes come from two GetUserAttributes calls that differ only in the first
                ' flag, with the second result appended to the first.
                user.Attributes = GetUserAttributes(user, True, False)
                user.Attributes.AddRange(GetUserAttributes(user, False, False))
                user.SubstitutionRequired = SafeReaders.GetValueAsBoolean(reader, "SubstitutionRequired").GetValueOrDefault()
                user.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(reader, "obligatorySubstitutes").GetValueOrDefault()

                ' The reader is closed here, inside the loop, because this branch returns True
                ' below without reading again.
                reader.Close()

                If user.ID > 0 Then
                    CheckAndLoadRepresentedUser()
                End If

                ' Only EntryApprovalCount is taken from the GetUserLight result.
                user.EntryApprovalCount = GetUserLight(user.ID).EntryApprovalCount

                ' Liste mit den Organisationseinheiten laden, für die der User eine Eintragsgenmigung erteilen kann. Wird im klasseninternen _authOrgUnits hinterlegt
                LoadAuthOrgUnits(user)

                ' LoggedUser is assigned only after LoadAuthOrgUnits(user) has run, which is why
                ' the overload taking the user is called above and not the parameterless one that
                ' reads LoggedUser.
                LoggedUser = user

                GetOrgUnitLevel(user)

                ' This takes user.OrgUnitLevel, so it has to come after GetOrgUnitLevel(user).
                user.OrgUnit.Authorisations = GetOrgUnitAuthorisation(user.OrgUnit, user.OrgUnitLevel, True, False)
                ClearCache()

                'Find Leader and asistent unit ids
                FillLeaderAndAsistentUnitIds()

                ' Suite logins skip the vacation-year step. Otherwise it runs only for a non-zero
                ' ID and only for the current calendar year. isShortYear goes in as False and is
                ' not read again.
                If Not isSuite Then
                    Dim isShortYear As Boolean = False
                    If user.ID <> 0 Then EnsureVacationYearForUser(user, Date.Now.Year, isShortYear, Nothing)
                End If

                AppLogManager.Info($"AuthenticateUser, successful")
                Return True
            End If
        End While
        ' Reaching this point means rows were read but no password matched. user was created at
        ' the top, so the wrong-password message is the one set.
        If user Is Nothing Then
            message = My.Resources.Resources.MSG_UserUnknown
        Else
            message = My.Resources.Resources.MSG_WrongPassword
        End If
        reader.Close()
        AppLogManager.Important($"AuthenticateUser, error")
        Return False
    End Function

    ''' <summary>
    ''' Logs in without a password as the standalone user. It reads the row for ID 0 and builds a
    ''' user with ID 0 whose first name is the standalone-mode word, then runs the same loading
    ''' steps as a normal login. The first row read returns True. No rows returns False and leaves
    ''' message unchanged.
    ''' </summary>
    Public Function AuthenticateStandalone(ByRef message As String) As Boolean
        Dim user = New AbsenceUser()

        Dim sqlComString As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.Access
                Throw New NotImplementedException
            Case DbEngine.Mssql
                ' This uses the same query resource as AuthenticateUser, with 0 as the user ID.
                sqlComString = String.Format(My.Resources.Resources.MSSQL_GetUserByLoginData, _language, 0)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim reader As DataTableReader = _connection.ThreadSafeQueryCommand(sqlComString, True).CreateDataReader()

        If Not reader.HasRows Then
            reader.Close()
            Return False
        End If

        ' Passwortdetails in das Objekt laden und verfügbarkeit checken
        While reader.Read()
            ' The ID is forced to 0 whatever the row holds. As a result the date block below is
            ' skipped and surname and middle name are never read.
            user.ID = 0
            user.FirstName = My.Resources.Resources.WORD_StandaloneMode
            user.Email = SafeReaders.GetValueAsString(reader, "email")
            user.Position = SafeReaders.GetValueAsString(reader, "position")
            user.LoginName = SafeReaders.GetValueAsString(reader, "loginName")
            Dim genderValue = SafeReaders.GetValueAsString(reader, "genderValue")
            Select Case genderValue
                Case "male"
                    user.Gender = Gender.Male
                Case "female"
                    user.Gender = Gender.Female
            End Select
            user.PersonalNumber = SafeReaders.GetValueAsString(reader, "personalNumber")
            If user.ID > 0 Then
                user.Birthday = If(SafeReaders.GetValueAsDateTime(reader, "birthday"), New DateTime(1900, 1, 1))
                user.EntryDate = If(SafeReaders.GetValueAsDateTime(reader, "entryDate"), New DateTime(1900, 1, 1))
                user.RetirementDate = If(SafeReaders.GetValueAsDateTime(reader, "retirementDate"), New DateTime(2200, 1, 1))
            End If

            user.OrgUnit = New OrganisationalUnit(SafeReaders.GetValueAsIntegerOrError(reader, "organisationalUnitID"), SafeReaders.GetValueAsString(reader, "organisationalUnitName"))
            user.Authorisations = AuthenticateOfLoggedUser(user)
            message = My.Resources.Resources.MSG_LoginSuccessful 'Passwort war richtig
            user.Authenticated = True
            user.Attributes = GetUserAttributes(user, True, False)
            user.Attributes.AddRange(GetUserAttributes(user, False, False))
            user.SubstitutionRequired = SafeReaders.GetValueAsBoolean(reader, "SubstitutionRequired").GetValueOrDefault()
            user.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(reader, "obligatorySubstitutes").GetValueOrDefault()


            reader.Close()

            user.EntryApprovalCount = GetUserLight(user.ID).EntryApprovalCount

            ' Liste mit den Organisationseinheiten laden, für die der User eine Eintragsgenmigung erteilen kann. Wird im klasseninternen _authOrgUnits hinterlegt
            LoadAuthOrgUnits(user)

            LoggedUser = user

            GetOrgUnitLevel(user)

            user.OrgUnit.Authorisations = GetOrgUnitAuthorisation(user.OrgUnit, user.OrgUnitLevel, True, False)
            ClearCache()

            'Find Leader and asistent unit ids
            FillLeaderAndAsistentUnitIds()

            ' With the ID fixed at 0 this test fails, so EnsureVacationYearForUser is not reached
            ' in standalone mode. No isSuite check is needed.
            Dim isShortYear As Boolean = False
            If user.ID <> 0 Then EnsureVacationYearForUser(user, Date.Now.Year, isShortYear, Nothing)

            Return True
        End While

        reader.Close()
        Return False
    End Function

    ''' <summary>
    ''' If the user's historic work-time definitions are not yet active, one definition per weekday
    ''' is created, valid from the employee's entry date and recorded under LoggedUser's ID.
    ''' UM_ERW_ZEITDEF_AKTIV is then set to "1" in both cases. The method returns True unless an
    ''' exception escapes.
    ''' </summary>
    Public Function CloneWorkDaysToHistArbeitszeitDef(ByVal userId As UInt64) As Boolean
        If EvroLor.Utils.ArbeitszeitUtil.HistArbeitszeitBereitsAktiviert(userId, Connection.ConnectionString) = False Then
            Dim mitarbeiter As Mitarbeiter = ArbeitszeitUtil.GetMitarbeiter(userId, Connection.ConnectionString)
            Dim arbeitszeitdefiniotions As List(Of Common.ArbeitszeitDefinition) = PreparationToCloneWorkDaysToHistArbeitszeitDef(userId)
            For Each obj As Common.ArbeitszeitDefinition In arbeitszeitdefiniotions
                obj.ValidFrom = mitarbeiter.EntryDate
                ArbeitszeitUtil.PartWorkDaysErstellen(obj, Connection.ConnectionString, LoggedUser.ID)
            Next
        End If

        SetUserSettings(userId, "UM_ERW_ZEITDEF_AKTIV", "1")

        Return True
    End Function

    ''' <summary>
    ''' Builds one definition for each WorkWeekDay value, in enum order. A weekday with exactly one
    ''' existing definition reuses it. Zero or several found gives a new definition holding only the
    ''' user ID and the weekday. Errors are logged and rethrown.
    ''' </summary>
    Public Function PreparationToCloneWorkDaysToHistArbeitszeitDef(ByVal userId As UInt64) As List(Of Common.ArbeitszeitDefinition)
        Dim resultList As New List(Of Common.ArbeitszeitDefinition)
        Dim arbeitszeitdefiniotions As New List(Of Common.ArbeitszeitDefinition)
        Try
            For Each value As WorkWeekDay In System.Enum.GetValues(GetType(WorkWeekDay))
                resultList = ArbeitszeitUtil.ErmittleArbeitszeitDefinitionFuerTagUndMitarbeiter(userId, value, Connection.ConnectionString, False)
                If (resultList.Count = 1) Then
                    arbeitszeitdefiniotions.Add(resultList(0))
                Else
                    Dim obj As New Common.ArbeitszeitDefinition()
                    obj.userID = userId
                    obj.WeekDay = value
                    arbeitszeitdefiniotions.Add(obj)
                End If
            Next
        Catch ex As Exception
            AppLogManager.Error(ex)
            Throw
        End Try

        Return arbeitszeitdefiniotions
    End Function

    ''' <summary>
    ''' Rebuilds _authOrgUnits, the units LoggedUser may work with, so LoggedUser must be set before
    ''' this is called. The list is chosen by the first matching right. With show-all, every unit is
    ''' loaded. With root-folder viewing, the contents of the parent of the user's unit are added,
    ''' then the user's units and, where allowed, their full child lists. Otherwise the user's units
    ''' are used, either pruned as below or as returned. Levels are then copied onto the authorised
    ''' units.
    ''' </summary>
    Public Sub LoadAuthOrgUnits()
        Dim orglist As OrganisationalUnitList = GetOrganisationalUnitListOfUser(LoggedUser)

        If LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") Then
            _authOrgUnits = GetOrganisationalUnitList()
        ElseIf LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") Then
            _authOrgUnits = New OrganisationalUnitList()
            ' This overload adds the parent's OrganisationalUnits rather than the parent unit
            ' itself.
            Dim org As AbsenceOrganisationalUnit = GetOrganisationalUnitByID(GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID))
            _authOrgUnits.AddRange(org.OrganisationalUnits)
            For Each item In orglist
                ' When the loaded list holds the user's own unit, that loaded instance replaces
                ' LoggedUser.OrgUnit.
                If item.ID = LoggedUser.OrgUnit.ID Then
                    LoggedUser.OrgUnit = item
                End If
                ' IDExistsInTrees searches nested units as well, so a unit already inside an added
                ' tree is not added again as its own entry.
                If Not _authOrgUnits.IDExistsInTrees(item.ID) Then
                    _authOrgUnits.Add(item)
                End If
                If LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") OrElse GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then ' 'TEAMLEITER': Subgruppen einer Gruppe dürfen auch gesehen werden
                    For Each subItem As OrganisationalUnit In GetCompleteChildList(item) 'Studiere di Child-Objekte
                        If Not _authOrgUnits.IDExistsInTrees(subItem.ID) Then
                            _authOrgUnits.Add(subItem)
                        End If
                    Next
                End If
            Next
        Else
            If LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") OrElse GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then 'ABTEILUNGSLEITER
                _authOrgUnits = New OrganisationalUnitList

                ' Zuerst führen wir die zwei Listen zusammen ...
                Dim checkAuthOrgUnitsList As New OrganisationalUnitList
                checkAuthOrgUnitsList.AddRange(orglist)

                ' ... dann löschen wir die doppelten Einträge heraus
                Dim index = 0
                ' A unit is removed when IsSubOrgUnitOfViaDB returns True for its ID against any
                ' other listed unit. The index advances only when nothing was removed, because
                ' RemoveAt shifts the next unit into the same slot. For example, in [A, B, C], if
                ' the check holds for B against A, B is removed and C, now at index 1, is checked
                ' next.
                While index < checkAuthOrgUnitsList.Count
                    Dim currentItemHasBeenDeleted As Boolean = False
                    For Each secondUnit In checkAuthOrgUnitsList
                        ' The IndexOf test skips comparing a unit with itself.
                        If Not index = checkAuthOrgUnitsList.IndexOf(secondUnit) Then
                            If IsSubOrgUnitOfViaDB(checkAuthOrgUnitsList(index).ID, secondUnit) Then
                                currentItemHasBeenDeleted = True
                            End If
                        Else
                            'Do nothing
                        End If
                    Next

                    If currentItemHasBeenDeleted Then
                        checkAuthOrgUnitsList.RemoveAt(index)
                    Else
                        index += 1
                    End If
                End While

                For Each item In checkAuthOrgUnitsList
                    If item.ID = LoggedUser.OrgUnit.ID Then
                        LoggedUser.OrgUnit = item
                    End If
                Next


                _authOrgUnits.AddRange(checkAuthOrgUnitsList)
            Else
                _authOrgUnits = orglist
            End If
        End If

        ' The user's units are sorted with treeHeightComparer before their levels are copied.
        ' Because SetUserLevelInTree pushes a level down a tree, a unit handled later can
        ' overwrite levels set inside it by an earlier one.
        orglist.Sort(New treeHeightComparer(Me))

        For Each org As AbsenceOrganisationalUnit In orglist
            Dim authorg As AbsenceOrganisationalUnit = Nothing
            ' A failed lookup is logged and leaves authorg as Nothing, so that unit is skipped.
            Try
                authorg = _authOrgUnits.GetOrganisationalUnitByIDInTrees(org.ID)
            Catch ex As Exception
                AppLogManager.Error(ex)
            End Try

            If authorg IsNot Nothing Then
                ' In this overload the level is copied whether it is higher or lower than the
                ' current one.
                authorg.OrgUnitLevelOfLoggedUser = org.OrgUnitLevelOfLoggedUser

                ' With PERMISSION_INHERITANCE set to "1", the level is also pushed through the
                ' unit's subtree.
                If GetGlobalParameter("PERMISSION_INHERITANCE", True).ToString() = "1" Then
                    authorg.SetUserLevelInTree(org.OrgUnitLevelOfLoggedUser)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' This does the same as the parameterless overload but for the given user, which need not be
    ''' LoggedUser yet. It differs in two ways: the root-folder case adds the parent unit itself,
    ''' and a unit's level is only ever raised. user.OrgUnit may be replaced by the matching loaded
    ''' instance.
    ''' </summary>
    Public Sub LoadAuthOrgUnits(ByRef user As AbsenceUser)
        Dim orglist As OrganisationalUnitList = GetOrganisationalUnitListOfUser(user)

        If user.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") Then
            _authOrgUnits = GetOrganisationalUnitList()
        ElseIf user.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") Then
            _authOrgUnits = New OrganisationalUnitList()
            Dim org As AbsenceOrganisationalUnit = GetOrganisationalUnitByID(GetParentOrganisationalUnitID(user.OrgUnit.ID))
            ' The parent unit itself is added, so any of the user's units already in its tree fail
            ' the IDExistsInTrees check below and are not added twice.
            _authOrgUnits.Add(org)
            For Each item In orglist
                If item.ID = user.OrgUnit.ID Then
                    user.OrgUnit = item
                End If
                If Not _authOrgUnits.IDExistsInTrees(item.ID) Then
                    _authOrgUnits.Add(item)
                End If
                If user.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") OrElse GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then ' 'TEAMLEITER': Subgruppen einer Gruppe dürfen auch gesehen werden
                    For Each subItem As OrganisationalUnit In GetCompleteChildList(item) 'Studiere di Child-Objekte
                        If Not _authOrgUnits.IDExistsInTrees(subItem.ID) Then
                            _authOrgUnits.Add(subItem)
                        End If
                    Next
                End If
            Next
        Else
            If user.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") OrElse GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" Then 'ABTEILUNGSLEITER
                _authOrgUnits = New OrganisationalUnitList

                ' Zuerst führen wir die zwei Listen zusammen ...
                Dim checkAuthOrgUnitsList As New OrganisationalUnitList
                checkAuthOrgUnitsList.AddRange(orglist)

                ' ... dann löschen wir die doppelten Einträge heraus
                Dim index = 0
                While index < checkAuthOrgUnitsList.Count
                    Dim currentItemHasBeenDeleted As Boolean = False
                    For Each secondUnit In checkAuthOrgUnitsList
                        If Not index = checkAuthOrgUnitsList.IndexOf(secondUnit) Then
                            If IsSubOrgUnitOfViaDB(checkAuthOrgUnitsList(index).ID, secondUnit) Then
                                currentItemHasBeenDeleted = True
                            End If
                        Else
                            'Do nothing
                        End If
                    Next

                    If currentItemHasBeenDeleted Then
                        checkAuthOrgUnitsList.RemoveAt(index)
                    Else
                        index += 1
                    End If
                End While

                For Each item In checkAuthOrgUnitsList
                    If item.ID = user.OrgUnit.ID Then
                        user.OrgUnit = item
                    End If
                Next

                _authOrgUnits.AddRange(checkAuthOrgUnitsList)
            Else
                _authOrgUnits = orglist
            End If
        End If

        orglist.Sort(New treeHeightComparer(Me))

        For Each org As AbsenceOrganisationalUnit In orglist
            Dim authorg As AbsenceOrganisationalUnit = Nothing
            Try
                authorg = _authOrgUnits.GetOrganisationalUnitByIDInTrees(org.ID)
            Catch ex As Exception
                AppLogManager.Error(ex)
            End Try

            ' Levels only go up. For example, if authorg holds 2 and org brings 1, it stays 2,
            ' while a 3 would replace it and, with inheritance on, spread through its subtree.
            If authorg IsNot Nothing AndAlso org.OrgUnitLevelOfLoggedUser > authorg.OrgUnitLevelOfLoggedUser Then
                authorg.OrgUnitLevelOfLoggedUser = org.OrgUnitLevelOfLoggedUser

                If GetGlobalParameter("PERMISSION_INHERITANCE", True).ToString() = "1" Then
                    authorg.SetUserLevelInTree(org.OrgUnitLevelOfLoggedUser)
                End If
            End If
        Next
        AppLogManager.Info($"LoadAuthOrgUnits of {user.UserFullName} is finished")
    End Sub

End Class
