' Reads the stored license, authenticates the current Windows account and builds the in-memory
' organisational and deputy data that the rest of the class uses. The license is read from the
' License table, unzipped in memory, decrypted and turned into a list of enabled module keys.
' AuthenticateUser finds a user by the encrypted Windows SID, fills its authorisations and
' attributes, and then stores it in LoggedUser. The deputy list methods read LoggedUser, so they
' only work after a successful login. The org-unit helpers walk child units, either loading them
' from the database or using the OrganisationalUnits property already filled by
' GetCompleteChildList.
Imports System.IO
Imports System.Security.Cryptography
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports EvroLor.DataManagement
Imports System.Reflection
Imports System.Data.SqlClient
Imports EvroLor.UserManagement

Partial Public Class AbsenceManager

#Region "File/Server Handling - Module Definitions"
    ''' <summary>
    ''' Any failure while loading the license becomes an empty LicDetails plus a log entry, so
    ''' startup goes on and no module is enabled. Module checks run only while the base license
    ''' entry is still valid.
    ''' </summary>
    Public Sub LoadModules()
        Try
            Dim licString = DownloadLicAsString()
            If (licString IsNot String.Empty) Then
                License = New LicDetails(licString)
            Else
                License = New LicDetails()
            End If
        Catch ex As Exception
            License = New LicDetails()
            AppLogManager.Error(ex)
        End Try

        ' A limit is compared against the midnight that starts its date, so Date.Now on the limit
        ' day is already later and fails. The last valid moment is the start of that day unless
        ' the validity is set to always.
        If License.LicList.GetLicense("=UrlaubsManager4=").UM4ValidityAlways OrElse Date.Now <= License.LicList.GetLicense("=UrlaubsManager4=").UM4ValidityLimit.Date Then
            ' A module missing from the license comes back as Nothing and is skipped. The four
            ' blocks below all use this same valid-or-always test.
            Dim modPs As LicModule = License.LicList.GetLicense(My.Resources.MOD_PersonalStrength)
            If modPs IsNot Nothing Then
                If modPs.UM4ValidityAlways OrElse Date.Now <= modPs.UM4ValidityLimit.Date Then
                    EnabledModules.Add("PERSONAL")
                End If
            End If

            Dim modQua As LicModule = License.LicList.GetLicense(My.Resources.MOD_Qualifications)
            If modQua IsNot Nothing Then
                If modQua.UM4ValidityAlways OrElse Date.Now <= modQua.UM4ValidityLimit.Date Then
                    EnabledModules.Add("QUALIFICATION")
                End If
            End If

            Dim modZE As LicModule = License.LicList.GetLicense(My.Resources.MOD_TimeRegistration)
            If modZE IsNot Nothing Then
                If modZE.UM4ValidityAlways OrElse Date.Now <= modZE.UM4ValidityLimit.Date Then
                    EnabledModules.Add("ZEITERFASSUNG")
                End If
            End If

            Dim modZEProjects As LicModule = License.LicList.GetLicense(My.Resources.MOD_TimeProjects)
            If modZEProjects IsNot Nothing Then
                If modZEProjects.UM4ValidityAlways OrElse Date.Now <= modZEProjects.UM4ValidityLimit.Date Then
                    EnabledModules.Add("ZEITERFASSUNGPROJECTS")
                End If
            End If

            Dim modZEtype As LicModule = License.LicList.GetLicense(My.Resources.MOD_TimeTypes)
            If modZEtype IsNot Nothing Then
                If modZEtype.UM4ValidityAlways OrElse Date.Now <= modZEtype.UM4ValidityLimit.Date Then
                    EnabledModules.Add("ZEITERFASSUNGTYPES")
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Only MS_SQL is supported; other engines throw, and LoadModules catches that. Every row is
    ''' read, and a later row with a non-empty result replaces the value from an earlier row.
    ''' </summary>
    Private Function DownloadLicAsString() As String
        Dim licString As String = String.Empty

        Dim cmdString As String = String.Empty
        Select _connection.Engine
            Case DbEngine.OLE_SQL
                Throw New NotImplementedException()
            Case DbEngine.MS_SQL
                cmdString = "SELECT licData FROM License"
            Case Else
                Throw New NotImplementedException()
        End Select
        Dim reader = _connection.ThreadSafeQueryCommand(cmdString, True).CreateDataReader()

        While reader.Read()

            ' Each row's licData is a zip archive. Every entry whose name contains "lic.mu" is
            ' copied into the same output stream, so several matching entries end up joined.
            Dim zipFile As Byte() = DirectCast(reader("licData"), Byte())


            Dim msIn As New MemoryStream(zipFile)
            Dim msOut As New MemoryStream()

            Dim zipInputStream As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(msIn)
            Dim zipEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry = zipInputStream.GetNextEntry()
            While zipEntry IsNot Nothing

                Dim path As String = zipEntry.Name
                ' VB array bounds are inclusive, so this buffer holds 4097 bytes.
                Dim buffer As Byte() = New Byte(4096) {}
                If path.Contains("lic.mu") Then
                    ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(zipInputStream, msOut, buffer)
                End If

                zipEntry = zipInputStream.GetNextEntry()
            End While

            Dim licStream As String = String.Empty
            ' The copy leaves the stream at its end. Without rewinding, ReadToEnd would return an
            ' empty string.
            msOut.Position = 0
            Dim sr As New StreamReader(msOut, System.Text.Encoding.ASCII)
            licStream = sr.ReadToEnd()
            sr.Close()

            If (licStream IsNot String.Empty) Then

                Dim cryp As New Cryptor()
                licString = cryp.Decrypt(licStream)

            End If

        End While

        reader.Close()
        Return licString
    End Function


    ''' <summary>
    ''' Starts from the user's own authorisations and sets Allowed on each entry whose ID also
    ''' appears in the org unit's list at level 0. Entries are never set back to not allowed.
    ''' </summary>
    Public Function AuthenticateOfLoggedUser(usr As User) As AuthorisationList
        Dim AllAuthList = GetUserAuthorisation(usr)

        Dim OrgUnitAuthList = GetOrgUnitAuthorisation(usr.OrgUnit, 0, True, False)

        For Each auth In OrgUnitAuthList
            For Each auth2 In AllAuthList
                If auth.ID = auth2.ID Then
                    auth2.Allowed = True
                End If
            Next
        Next

        Return AllAuthList
    End Function

    ''' <summary>
    ''' Only the direct children come from the database. Deeper levels are searched through the
    ''' OrganisationalUnits property, so they are found only if that property was filled, for
    ''' example by GetCompleteChildList.
    ''' </summary>
    Public Function IsSubOrgUnitOfViaDB(ouSubID As Integer, ouSuper As OrganisationalUnit) As Boolean
        If ouSuper Is Nothing Then Return False

        ' Aus der Datenbank holen:
        Dim oulSuper = GetOrganisationalUnitList(ouSuper)

        ' A null or empty child list means the unit has no children, so the search ends with
        ' False.
        If oulSuper Is Nothing OrElse oulSuper.Count = 0 Then
            Return False
        Else
            ' prüfen, ob einer der direkten Nachfolger die gesuchte sein kann
            For Each ou In oulSuper
                If ou.ID = ouSubID Then
                    Return True
                End If
            Next
            ' immer noch nicht gefunden, jetzt rekursiv über Nachfolger gehen
            For Each ou In oulSuper
                If IsSubOrgUnitOfViaProperty(ouSubID, ou) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' All direct children are checked before any recursion. The search goes depth-first and as
    ''' deep as the tree, so it ends only if the OrganisationalUnits graph has no cycle.
    ''' </summary>
    Public Function IsSubOrgUnitOfViaProperty(ouSubID As Integer, ouSuper As OrganisationalUnit) As Boolean
        If ouSuper Is Nothing Then Return False

        ' Die geladenen Untereinheiten holen (falls nicht als zirkulere Referenz geladen)
        Dim oulSuper = ouSuper.OrganisationalUnits

        If oulSuper Is Nothing OrElse oulSuper.Count = 0 Then
            Return False
        Else
            ' prüfen, ob einer der direkten Nachfolger die gesuchte sein kann
            For Each ou In oulSuper
                If ou.ID = ouSubID Then
                    Return True
                End If
            Next
            ' immer noch nicht gefunden, jetzt rekursiv über Nachfolger gehen
            For Each ou In oulSuper
                If IsSubOrgUnitOfViaProperty(ouSubID, ou) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs one database query per unit in the subtree and stores each result in the child's
    ''' OrganisationalUnits. That lets IsSubOrgUnitOfViaProperty walk the whole tree later without
    ''' further queries.
    ''' </summary>
    Public Function GetCompleteChildList(orgUnit As OrganisationalUnit) As OrganisationalUnitList
        Dim childUnits = GetOrganisationalUnitList(orgUnit)

        If Not childUnits.Any() Then
            Return childUnits
        End If

        For Each ou In childUnits
            ou.OrganisationalUnits = GetCompleteChildList(ou)
        Next

        Return childUnits
    End Function

    Public Function AuthenticateUser(ByRef message As String) As Boolean

        Dim Result As Boolean = False
        Dim usr As New AbsenceUser
        Dim cmdString As String = String.Empty
        Dim cryp As New Cryptor()
        Dim winIdentifier As String = String.Empty

        ' The lookup key is the encrypted SID of the process's Windows identity, not a login name.
        winIdentifier = cryp.Encrypt(System.Security.Principal.WindowsIdentity.GetCurrent().User.Value.ToString())

        Select _connection.Engine
            Case DbEngine.OLE_SQL
                Throw New NotImplementedException
            Case DbEngine.MS_SQL
                cmdString = String.Format(My.Resources.MSSQL_GetUserByWindowsID, _language, winIdentifier)
            Case Else
                Throw New NotImplementedException
        End Select

        ' Only the first row is used: the loop ends with Exit While after one pass.
        Dim readerUser As DataTableReader = _connection.ThreadSafeQueryCommand(cmdString, True).CreateDataReader
        If readerUser.HasRows Then
            While readerUser.Read()
                usr.ID = SafeReaders.GetValueAsUlongOrError(readerUser, "userID")
                usr.SurName = SafeReaders.GetValueAsString(readerUser, "surname")
                usr.FirstName = SafeReaders.GetValueAsString(readerUser, "firstname")
                usr.MiddleName = SafeReaders.GetValueAsString(readerUser, "middlename")
                usr.Email = SafeReaders.GetValueAsString(readerUser, "email")
                usr.Position = SafeReaders.GetValueAsString(readerUser, "position")
                usr.LoginName = SafeReaders.GetValueAsString(readerUser, "loginName")
                ' Any value other than "male" or "female" leaves Gender at its default.
                Select Case SafeReaders.GetValueAsString(readerUser, "genderValue")
                    Case "male"
                        usr.Gender = Gender.Male
                    Case "female"
                        usr.Gender = Gender.Female
                End Select
                usr.PersonalNumber = SafeReaders.GetValueAsString(readerUser, "personalNumber")
                ' Null dates fall back to fixed sentinel dates: very early ones for birthday and
                ' entry, a far-future one for retirement.
                usr.Birthday = If(SafeReaders.GetValueAsDateTime(readerUser, "birthday"), New DateTime(1900, 1, 1))
                usr.EntryDate = If(SafeReaders.GetValueAsDateTime(readerUser, "entryDate"), New DateTime(1900, 1, 1))
                usr.RetirementDate = If(SafeReaders.GetValueAsDateTime(readerUser, "retirementDate"), New DateTime(2200, 1, 1))

                usr.OrgUnit = New OrganisationalUnit(SafeReaders.GetValueAsIntegerOrError(readerUser, "organisationalUnitID"), SafeReaders.GetValueAsString(readerUser, "organisationalUnitName"))
                usr.Authorisations = AuthenticateOfLoggedUser(usr)

                usr.Attributes = GetUserAttributes(usr, True, False)
                usr.Attributes.AddRange(GetUserAttributes(usr, False, False))

                message = My.Resources.MSG_LoginSuccessful
                usr.Authenticated = True
                ' This is checked before LoggedUser is replaced below, so it refers to the user
                ' still held from an earlier login.
                If LoggedUser.ID > 0 Then
                    CheckAndLoadRepresentedUser()
                End If

                'Anzahl der Pflicht-Stellvertreter des Benutzers
                Dim obligatorySubstNumber = (SafeReaders.GetValueAsInteger(readerUser, "obligatorySubstitutes"))
                ' A null database value gives 0 obligatory substitutes.
                usr.ObligatorySubstitutionNumber = If(obligatorySubstNumber Is Nothing, 0, obligatorySubstNumber)
                ' Cleanup
                readerUser.Close()

                ' The approval count comes from a separate user query, made after the reader is
                ' closed.
                usr.EntryApprovalCount = GetUserLight(usr.ID).EntryApprovalCount
                ' Userinfo holen
                LoadAuthOrgUnits(usr)
                LoggedUser = usr

                GetOrgUnitLevel(usr)

                usr.OrgUnit.Authorisations = GetOrgUnitAuthorisation(usr.OrgUnit, usr.OrgUnitLevel, True, False)

                ClearCache()
                FillLeaderAndAsistentUnitIds()

                Dim updateYear As Boolean = False

                ' Users with ID 0 get no vacation-year check.
                If usr.ID <> 0 Then EnsureVacationYearForUser(usr, System.DateTime.Now.Year, updateYear, Nothing)


                Result = True
                ' Required because the reader was closed inside the loop; another Read on it would
                ' fail.
                Exit While
            End While
        Else
            'without user specific windows ID, user still can login with domain/username and password
            Result = False ' hier auf true bedeutet Popup von User Login wird nicht mehr angezeigt
            ' The message includes the Windows account name that had no match.
            message = String.Format(My.Resources.MSG_ActiveDirectoryNotFound, System.Security.Principal.WindowsIdentity.GetCurrent().Name.ToString())
            readerUser.Close()
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Changes the passed list in place and also returns it. Entries are added only when no unit
    ''' with the same ID is already present.
    ''' </summary>
    Public Function AktualisiereMoeglicheStellvertreterAbteilungen(ByRef oul As OrganisationalUnitList) As OrganisationalUnitList
        'Wenn ich in einer Führungsposition bin, so kann ich bestimmte Mitarbeiter "Vertreten".  Wenn es eine Abteilung ist, wenn ich in der Abteilung "Elektrik" bin
        'kann ich z.B. jemand aus der Elektrik vertreten.
        'Bin ich jedoch im Projekt "Rodeln", so kann ich jemand aus "Elektrik" vertreten... was natuerlich Unsinn ist, er gehoert nicht zum Projekt Rodeln
        'Daher: nur beim Abteilungstyp die Abteilungen des Benutzers übernehmen:

        If LoggedUser.DefaultDeputy Is Nothing Then
            ' Loads the default deputy once and caches it on LoggedUser, so later calls skip this
            ' query.
            Dim usr As User = GetUser(LoggedUser.ID, False, False, True, False, False, 1)
            Dim proxyDeputy = usr.DefaultDeputy
            ' nur wegen der Methode IsSubOrgUnitOf
            LoggedUser.DefaultDeputy = proxyDeputy
        End If

        ' The parent is loaded by ID only when missing, because the parent check further down
        ' reads LoggedUser.OrgUnit.Parent.ID.
        If LoggedUser.OrgUnit.Parent Is Nothing Then
            ' try to load parent
            Dim parentID = GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID)
            Dim parent = GetOrganisationalUnitByID(parentID)
            LoggedUser.OrgUnit.Parent = parent
        End If

        Dim canSeeParentOu = LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED")

        If LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") Then
            For Each ouSub In LoggedUser.OrgUnit.OrganisationalUnits
                ' Every sub-unit must be an AbsenceOrganisationalUnit, otherwise CType throws.
                Dim currentOrgUnit = CType(ouSub, AbsenceOrganisationalUnit)
                If Not oul.Exists(Function(x) x.ID = currentOrgUnit.ID) Then
                    oul.Add(currentOrgUnit)
                End If
            Next
        End If

        If canSeeParentOu Then
            If Not oul.Exists(Function(x) x.ID = LoggedUser.OrgUnit.Parent.ID) Then oul.Add(LoggedUser.OrgUnit.Parent)
        End If

        'hier testen, ob die gesetzte Gruppe des akt. Benutzers in der aktuellen Übersichtsliste vorhanden ist.
        'wenn nicht, die Gruppe hinzufügen.

        Dim doesEnthalten = False
        ' Looks for the deputy's org unit in the list by ID. The deputy and its OrgUnit may both
        ' be Nothing, so each is checked first.
        For Each x In oul
            If LoggedUser.DefaultDeputy IsNot Nothing AndAlso LoggedUser.DefaultDeputy.OrgUnit IsNot Nothing AndAlso x.ID = LoggedUser.DefaultDeputy.OrgUnit.ID Then
                doesEnthalten = True
                Exit For
            End If
        Next

        ' The deputy's unit is added only for a deputy with a non-zero ID and an org unit, and
        ' only when no list entry has that unit's ID.
        If doesEnthalten = False AndAlso LoggedUser.DefaultDeputy IsNot Nothing AndAlso LoggedUser.DefaultDeputy.ID <> 0 AndAlso LoggedUser.DefaultDeputy.OrgUnit IsNot Nothing AndAlso oul.Exists(Function(x) x.ID = LoggedUser.DefaultDeputy.OrgUnit.ID) = False Then
            ' Die OrgUnit des DefaultDeputy hinzufügen
            oul.Add(LoggedUser.DefaultDeputy.OrgUnit)
        End If

        Return oul
    End Function

    ''' <summary>
    ''' brauche Liste der Benutzerobjekte, da ich immer noch die ID benötige zum Kachelzugriff
    ''' </summary>
    Public Function AktualisiereMoeglicheStellvertreterListe(ByRef ul As List(Of AbsenceUser), Optional ByVal ergaenzeMitarbeiterAusFremdenAbteilungen As Boolean = False) As List(Of AbsenceUser)

        ' Sicherstellen, dass der DefaultDeputy initialisiert ist:
        If LoggedUser.DefaultDeputy Is Nothing Then
            Dim usr As User = GetUser(LoggedUser.ID, False, False, True, False, False, 1)
            Dim proxyDeputy = usr.DefaultDeputy
            ' nur wegen der Methode IsSubOrgUnitOf
            LoggedUser.DefaultDeputy = proxyDeputy
        End If

        If LoggedUser.OrgUnit.Parent Is Nothing Then            ' try to load parent
            Dim parentID = GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID)
            Dim parent = GetOrganisationalUnitByID(parentID)
            LoggedUser.OrgUnit.Parent = parent
        End If


        ' The deputy group ID comes from LoggedUser. With an ID of 0 or less, the passed list is
        ' returned unchanged.
        Dim ulNew As New List(Of AbsenceUser)
        Dim kachelInstance = GetStellvertreterGruppe(LoggedUser)

        If kachelInstance > 0 Then
            ' Gemäss ID aus Administration-kachel wählen die Stellvertreter

            Dim stichtag = DateTime.Now

            ' Group membership is read for the current moment, then each member is loaded with a
            ' separate GetUser call.
            Dim idUserListe As New List(Of Long)
            idUserListe = GetUserDerGruppe(kachelInstance, stichtag)

            'befülle mir die Liste der möglichen Stellvertreter
            For Each userID In idUserListe
                Dim nuser = GetUser(CType(userID, UInt64), False, False, True, False, False, 1)
                ulNew.Add(nuser)
            Next

            ' jetzt die Unterschiede füllen
            For Each u In ulNew
                ' Leaves out the logged user, users already in the list by Contains, and users
                ' whose AppVisible is False.
                If ul.Contains(u) = False AndAlso u.ID <> LoggedUser.ID Then
                    ' Authorization Check:
                    If u.AppVisible Then ul.Add(u)
                End If
            Next
        End If
        ' This returns the same list object that was passed in, now extended.
        Return ul
    End Function

End Class
