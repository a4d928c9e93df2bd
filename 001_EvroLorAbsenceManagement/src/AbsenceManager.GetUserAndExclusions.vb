' Loads absence users from the database and maintains the exclusion relations between them.
' GetUser builds each AbsenceUser from one stored-procedure row plus many lookups on this class,
' and it can serve and fill a static user cache. It calls itself for up to five default deputies,
' and a recursion counter limits how deep deputies are loaded. Exclusions live in the
' Abwesenheitsausschluss table: GetExclusionUsersIds reads the rows not marked deleted,
' GetExclusionUsers turns those IDs into users, and SetExclusionUsers compares a new ID list with
' the stored one. The remaining functions read organisational unit names with direct SQL, or merge
' the NORMAL and ALIAS light user lists.
Imports System.Drawing
Imports EvroLor.DataManagement
Imports System.Data.SqlClient
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils.Data.BL.Syncronization
Imports EvroLor.Utils.DataBase

Partial Public Class AbsenceManager
#Region "Properties"

#End Region
#Region "User"
    ''' <summary>
    ''' An id of 0 returns a placeholder user without touching the database. When the global cache
    ''' is on and isWithoutCache is False, a cached user is returned unchanged, so getExclusion,
    ''' getNTSID and getDeputy have no effect on a cache hit. If the stored procedure returns no
    ''' row, the result is a blank AbsenceUser whose FirstName is "Administrator".
    ''' </summary>
    Public Function GetUser(ByVal id As ULong,
                            Optional ByVal getExclusion As Boolean = False,
                            Optional ByVal getRegion As Boolean = False,
                            Optional ByVal getDeputy As Boolean = True,
                            Optional ByVal getNTSID As Boolean = False,
                            Optional ByVal isWithoutCache As Boolean = False,
                            Optional ByVal recursionNo As Integer = 1
                          ) As AbsenceUser
        Dim usr As New AbsenceUser(0, "Evrolor", "Admin")
        If id = 0 Then Return usr
        ' Records whether this call read the cache; the same flag later decides whether the built
        ' user is stored, and the deputy logic can switch it off.
        Dim issUseCache As Boolean = False
        If GlobalParameterManager.DataCacheOnOff() = True AndAlso isWithoutCache = False Then
            issUseCache = True
            usr = AbsenceUserManagerStatic.GetItem(id)

        Else
            usr = Nothing
        End If
        If usr Is Nothing Then
            ' getRegion is forced True on every cache miss, and in this method it is only passed
            ' on to the deputy calls.
            getRegion = True
            usr = New AbsenceUser()
            usr.FirstName = "Administrator"
            ' Every row read creates a new AbsenceUser, so if the procedure returns several rows
            ' the last one is returned. With caching on, each of those users is added to the
            ' cache.
            Dim sqlUser As DataTableReader = StoredProceduresManager.GetUser(id, _language, "NORMAL").CreateDataReader
            While sqlUser.Read
                ' A null unit ID becomes 0 through GetValueOrDefault, so the fallback unit then
                ' has ID 0.
                Dim organisationalUnitID As Integer = SafeReaders.GetValueAsInteger(sqlUser, "organisationalUnitID").GetValueOrDefault
                Dim organisationalUnitName As String = SafeReaders.GetValueAsString(sqlUser, "organisationalUnitName")
                Dim _unit_UserLevelID As Integer = SafeReaders.GetValueAsInteger(sqlUser, "unitUserLevelID").GetValueOrDefault
                usr = New AbsenceUser(SafeReaders.GetValueAsUlongOrError(sqlUser, "userID"), SafeReaders.GetValueAsString(sqlUser, "surname"), SafeReaders.GetValueAsString(sqlUser, "firstname"), SafeReaders.GetValueAsString(sqlUser, "middlename"), SafeReaders.GetValueAsString(sqlUser, "loginName"), SafeReaders.GetValueAsString(sqlUser, "email"), False, New AuthorisationList, New AbsenceOrganisationalUnit(organisationalUnitID, organisationalUnitName), _unit_UserLevelID)
                usr.Position = SafeReaders.GetValueAsString(sqlUser, "position")
                ' A copy of the unit from the loaded trees replaces the bare ID/name unit when one is
                ' found, so the colours and authorisations below stay with this user and never reach
                ' the shared tree unit.
                Dim unit As OrganisationalUnit = _availableUnits.GetOrganisationalUnitByIDInTrees(organisationalUnitID)
                If Not (unit Is Nothing) Then
                    ' The clone must be assigned before the colour, calendar and authorisation
                    ' lines below, because those write to whatever unit usr.OrgUnit holds at that
                    ' moment.
                    usr.OrgUnit = unit.ShallowClone()
                End If
                Select Case SafeReaders.GetValueAsString(sqlUser, "genderValue")
                    Case "male"
                        usr.Gender = Gender.Male
                    Case "female"
                        usr.Gender = Gender.Female
                End Select
                usr.PersonalNumber = SafeReaders.GetValueAsString(sqlUser, "personalNumber")
                ' Null dates fall back to 1900-01-01 for birthday and entry, and to 2200-01-01 for
                ' retirement, as far-past and far-future bounds.
                usr.Birthday = If(SafeReaders.GetValueAsDateTime(sqlUser, "birthday"), New Date(1900, 1, 1))
                usr.EntryDate = If(SafeReaders.GetValueAsDateTime(sqlUser, "entryDate"), New Date(1900, 1, 1))
                usr.RetirementDate = If(SafeReaders.GetValueAsDateTime(sqlUser, "retirementDate"), New Date(2200, 1, 1))
                ' If() takes the column value when it is present and the default otherwise; a null
                ' foreColor gives Color.Black.ToArgb, which is -16777216.
                Dim foreArgb As Integer = If(SafeReaders.GetValueAsInteger(sqlUser, "foreColor"), Color.Black.ToArgb)
                Dim backArgb As Integer = If(SafeReaders.GetValueAsInteger(sqlUser, "backColor"), Color.LightBlue.ToArgb)
                usr.OrgUnit.ForeColor = Color.FromArgb(foreArgb)
                usr.OrgUnit.BackColor = Color.FromArgb(backArgb)
                usr.OrgUnit.ExchangeCalendar = SafeReaders.GetValueAsString(sqlUser, "exchangeCalendar")
                ' Each of these lookups receives the user as built so far, so they run after ID,
                ' unit and level have been set from the row.
                usr.OrgUnit.Authorisations = Me.GetOrgUnitAuthorisation(usr.OrgUnit, usr.OrgUnitLevel, True, False)
                usr.Authorisations = Me.GetUserAuthorisation(usr)
                usr.DefaultVacationExpiryDate = Me.GetDefaultVacationExpiryDate(usr)
                usr.DefaultAnnualLeave = Me.GetDefaultAnnualLeave(usr)
                usr.Priority = SafeReaders.GetValueAsInteger(sqlUser, "priority").GetValueOrDefault
                usr.WorkDays = Me.GetUserWorkDays(usr)
                usr.HistDefinition = GetUserHistorischeDefinicion(usr.ID)
                usr.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(sqlUser, "userDefinedApproval", False)
                usr.AppVisible = SafeReaders.GetValueAsBooleanOrDefault(sqlUser, "appVisible", True)
                usr.Visible = SafeReaders.GetValueAsBooleanOrDefault(sqlUser, "visible", True)
                ' A null approval count defaults to 1, while a null priority above defaults to 0.
                usr.EntryApprovalCount = SafeReaders.GetValueAsInteger(sqlUser, "entryApprovalCount").GetValueOrDefault(1)
                ' Attributes are fetched twice, with True and then with False as the second
                ' argument, and both results are appended to the same list.
                usr.Attributes.AddRange(Me.GetUserAttributes(usr, True, False))
                usr.Attributes.AddRange(Me.GetUserAttributes(usr, False, False))
                ' The NTSID is only decrypted on request; deputy calls pass False, so deputies
                ' never carry it.
                If getNTSID Then
                    Dim Cr As New Cryptor
                    usr.NTSID = Cr.Decrypt(SafeReaders.GetValueAsString(sqlUser, "ntsid"))
                End If

                ' The region lookup may use the cache unless the caller asked to bypass it.
                usr.DefaultHolidayDateList = Me.GetRegionOfUser(usr, Not isWithoutCache)

                ' The deputy ID is read before the branch because both paths use it: a full load,
                ' or a stub that holds only the ID.
                Dim deputy As ULong = SafeReaders.GetValueAsUlong(sqlUser, "defaultDeputyID").GetValueOrDefault
                If getDeputy Then
                    Dim useCache As Boolean = False
                    ' The useCache value becomes the deputy's getDeputy argument. Trace with the
                    ' cache on: level 1 loads deputies with getDeputy True at level 2. Level 2
                    ' does the same for level 3. At level 3 recursionNo is 3, so useCache is False
                    ' and its deputies only get stub deputies; level 3 itself is also kept out of
                    ' the cache. With the cache off, useCache is False at level 1, so level-2
                    ' deputies already get stubs.
                    If Not recursionNo < 3 Then
                        issUseCache = False
                    Else
                        If issUseCache Then
                            useCache = True
                        End If
                    End If
                    ' Each further deputy is only read when the previous one exists, so a null
                    ' deputy2 ends the chain even if the later columns hold values.
                    If deputy > 0 Then
                        usr.DefaultDeputy = Me.GetUser(deputy, getExclusion, getRegion, useCache, False, False, recursionNo + 1)
                        Dim deputy2 As ULong? = SafeReaders.GetValueAsUlong(sqlUser, "defaultDeputy2ID")
                        ' HasValue is also True for a stored 0, and GetUser(0) then returns the
                        ' placeholder user from the id 0 branch.
                        If deputy2.HasValue Then
                            usr.DefaultDeputy2 = Me.GetUser(deputy2.Value, getExclusion, getRegion, useCache, False, False, recursionNo + 1)
                            Dim deputy3 As ULong? = SafeReaders.GetValueAsUlong(sqlUser, "defaultDeputy3ID")
                            If deputy3.HasValue Then
                                usr.DefaultDeputy3 = Me.GetUser(deputy3.Value, getExclusion, getRegion, useCache, False, False, recursionNo + 1)
                                Dim deputy4 As ULong? = SafeReaders.GetValueAsUlong(sqlUser, "defaultDeputy4ID")
                                If deputy4.HasValue Then
                                    usr.DefaultDeputy4 = Me.GetUser(deputy4.Value, getExclusion, getRegion, useCache, False, False, recursionNo + 1)
                                    Dim deputy5 As ULong? = SafeReaders.GetValueAsUlong(sqlUser, "defaultDeputy5ID")
                                    If deputy5.HasValue Then
                                        usr.DefaultDeputy5 = Me.GetUser(deputy5.Value, getExclusion, getRegion, useCache, False, False, recursionNo + 1)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A deputy ID of 0 gives a stub with ID 0 rather than Nothing, so callers
                        ' can read DefaultDeputy.ID without a null check.
                        usr.DefaultDeputy = New AbsenceUser With {
                            .ID = 0
                        }
                    End If
                Else
                    ' Without deputy loading, the stub keeps the real deputy ID so that it can be
                    ' resolved later.
                    usr.DefaultDeputy = New AbsenceUser With {
                        .ID = deputy
                    }
                End If

                usr.SubstitutionRequired = SafeReaders.GetValueAsBoolean(sqlUser, "SubstitutionRequired").GetValueOrDefault
                usr.Memo = SafeReaders.GetValueAsString(sqlUser, "memo")
                usr.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(sqlUser, "obligatorySubstitutes").GetValueOrDefault
                usr.IsActive = SafeReaders.GetValueAsBoolean(sqlUser, "hasLogin").GetValueOrDefault
                If getExclusion Then
                    ' GetExclusionUsers loads users with getExclusion False, so excluded users
                    ' never load their own exclusions.
                    usr.ExclusionUsers = Me.GetExclusionUsers(usr.ID)
                End If
                usr.IstHistorischeArbeitszeitAktiv = Me.IstHistorischeArbeitszeitAktiv(usr.ID)
                usr.IstMaxArbeitsZeitAktiv = Me.IstMaxArbeitsZeitAktiv(usr.ID)
                usr.IstUrlaubsTeilAbzugAktiv = SafeReaders.GetValueAsBoolean(sqlUser, "teilAbzug").GetValueOrDefault
                ' Users built with getDeputy False only hold stub deputies, and they are not
                ' stored here.
                If issUseCache Then
                    If getDeputy Then
                        AbsenceUserManagerStatic.AddItem(usr)
                    End If
                End If
            End While
            sqlUser.Close()

        End If
        Return usr
    End Function

    ''' <summary>
    ''' Returns the unit name for an exact user, unit and level match. The result is an empty string
    ''' when no row matches or when the query fails; a failure is logged rather than thrown. If
    ''' several rows match, the last one read wins.
    ''' </summary>
    Public Function GetOrganisationalUnitNameRG(ByVal userID As ULong, ByVal organisationalUnitID As Long, ByVal unitUserLevelID As Long) As String

        Dim sqlUser As DataTableReader
        Dim organisationalUnitName As String = String.Empty
        Dim selectStr As String = String.Format("SELECT OrganisationalUnit.organisationalUnitName,OrganisationalUnit.organisationalUnitID,OrganisationalUnit_has_User.unitUserLevelID FROM OrganisationalUnit_has_User 
                                JOIN OrganisationalUnit ON OrganisationalUnit_has_User.organisationalUnitID = OrganisationalUnit.organisationalUnitID 
                                WHERE OrganisationalUnit_has_User.userID = {0} and  OrganisationalUnit.organisationalUnitID ={1} and unitUserLevelID ={2}", userID, organisationalUnitID, unitUserLevelID)

        Try
            sqlUser = _connection.ThreadSafeQueryCommand(selectStr, True).CreateDataReader
            While (sqlUser.Read)
                organisationalUnitName = SafeReaders.GetValueAsString(sqlUser, "organisationalUnitName")
            End While
        Catch ex As Exception
            BL.AppLogManager.Error(ex, LogAppModul.ZeiterfassungMvc)
        End Try

        Return organisationalUnitName
    End Function

    Public Function GetOrganisationalUnitName(ByVal id As ULong) As String
        Dim organisationalUnitName As String = String.Empty
        ' TOP 1 without ORDER BY means that, for a user with several NORMAL units, the database
        ' picks which name is returned. Exceptions here reach the caller.
        Dim selectStr As String = String.Format("SELECT TOP 1 organisationalUnitName FROM OrganisationalUnit_has_User JOIN OrganisationalUnit ON OrganisationalUnit_has_User.organisationalUnitID = OrganisationalUnit.organisationalUnitID WHERE OrganisationalUnit_has_User.userID = {0} AND OrganisationalUnit_has_User.unitUserTypeID = 'NORMAL'", id)
        Dim sqlUser As DataTableReader = _connection.ThreadSafeQueryCommand(selectStr, True).CreateDataReader
        While (sqlUser.Read)
            organisationalUnitName = SafeReaders.GetValueAsString(sqlUser, "organisationalUnitName")
        End While
        Return organisationalUnitName
    End Function

    ''' <summary>
    ''' Returns the exclusionUserID column of the user row, or 0 when no row is found.
    ''' </summary>
    Private Function GetExclusionUser(ByVal usrId As ULong) As ULong
        Dim exclUser As ULong = 0
        Dim selectStr As String = String.Empty
        ' Only SQL Server has a query. Every other engine throws NotImplementedException.
        Select Case _connection.Engine
            Case DbEngine.PostgreSql
                Throw New NotImplementedException
            Case DbEngine.MsSql
                selectStr = String.Format("SELECT * FROM [User] WHERE userID = {0}", usrId)
            Case Else
                Throw New NotImplementedException
        End Select


        Dim sqlUser As DataTableReader = _connection.ThreadSafeQueryCommand(selectStr, True).CreateDataReader
        While (sqlUser.Read)
            exclUser = CType(SafeReaders.GetValueAsUlong(sqlUser, "exclusionUserID"), ULong)
        End While
        sqlUser.Close()

        Return exclUser
    End Function

    ''' <summary>
    ''' IDs of 0 are skipped. Each user is loaded without deputies or exclusions, and may come from
    ''' the cache. If an exception occurs it is logged, and the users loaded up to that point are
    ''' returned.
    ''' </summary>
    Public Function GetExclusionUsers(ByVal usrID As ULong) As List(Of AbsenceUser)
        Dim retValue As New List(Of AbsenceUser)
        Try
            Dim usrIDs As List(Of ULong) = GetExclusionUsersIds(usrID)
            For Each ID As ULong In usrIDs
                If ID > 0 Then
                    retValue.Add(GetUser(ID, False, False, False, False, False, 1))
                End If
            Next
        Catch ex As Exception
            BL.AppLogManager.Error(ex, LogAppModul.ZeiterfassungMvc)
        End Try


        Return retValue
    End Function

    Private Function GetExclusionUsersIds(ByVal usrID As ULong) As List(Of ULong)
        Dim retValue As New List(Of ULong)
        Dim SQLstr As String = String.Empty
        Select Case _connection.Engine
            Case DbEngine.PostgreSql
                Throw New NotImplementedException
            Case DbEngine.MsSql
                ' Rows marked geloescht = 1 are left out, so soft-deleted exclusions disappear
                ' from every reader built on this method.
                SQLstr = String.Format("SELECT * FROM Abwesenheitsausschluss WHERE userID = {0} AND geloescht = 0", usrID)
            Case Else
                Throw New NotImplementedException
        End Select

        Dim tmp As DataTableReader = _connection.ThreadSafeQueryCommand(SQLstr, True).CreateDataReader
        While tmp.Read
            retValue.Add(CType(SafeReaders.GetValueAsUlong(tmp, "exclusionID"), ULong))
        End While
        tmp.Close()
        Return retValue
    End Function

    ''' <summary>
    ''' Compares the new list with the stored one. For example, stored {5,7} and new {7,9} inserts
    ''' 9, updates the audit fields of 7 and soft-deletes 5. An ID repeated in Neu is handled once
    ''' per occurrence. The method returns True whenever no exception is thrown.
    ''' </summary>
    Public Function SetExclusionUsers(ByVal usrID As ULong, ByVal Neu As List(Of ULong)) As Boolean
        Dim Alt As List(Of ULong) = Me.GetExclusionUsersIds(usrID)
        Dim InNewUndOld As New List(Of ULong)
        Dim InNewUndNotInOld As New List(Of ULong)
        Dim InOldUndnotInNew As New List(Of ULong)
        Dim SQLstr As String
        For Each i As ULong In Neu
            If Alt.Contains(i) Then
                InNewUndOld.Add(i)
            Else
                InNewUndNotInOld.Add(i)
            End If
        Next

        For Each i As ULong In Alt
            If Not Neu.Contains(i) Then
                InOldUndnotInNew.Add(i)
            End If
        Next

        SQLstr = String.Empty
        ' The loop variable converts each ULong ID to String; String.Format writes the same digits
        ' either way.
        For Each i As String In InNewUndNotInOld
            Select Case _connection.Engine
                Case DbEngine.PostgreSql
                    Throw New NotImplementedException
                Case DbEngine.MsSql
                    SQLstr = String.Format("INSERT INTO Abwesenheitsausschluss (userID, exclusionID, geloescht, erstelltUserID, erstelltAm, geaendertUserID, geaendertAm) " &
                                        "VALUES ( {0}, {1}, 0, {2}, GetDate(), {3}, GetDate())", usrID, i, LoggedUser.ID, LoggedUser.ID)
                Case Else
                    Throw New NotImplementedException
            End Select
            _connection.ThreadSafeQueryCommand(SQLstr, True)
        Next

        For Each i As String In InNewUndOld
            Select Case _connection.Engine
                Case DbEngine.PostgreSql
                    Throw New NotImplementedException
                Case DbEngine.MsSql
                    ' Kept IDs only get new modifier fields, so their rows and creation data stay
                    ' as they were.
                    SQLstr = String.Format("UPDATE Abwesenheitsausschluss SET geaendertUserID = {0}, geaendertAm = GetDate() WHERE userID = {1} AND exclusionID = {2} AND geloescht = 0", LoggedUser.ID, usrID, i)
                Case Else
                    Throw New NotImplementedException
            End Select
            _connection.ThreadSafeQueryCommand(SQLstr, True)
        Next

        For Each i As String In InOldUndnotInNew
            Select Case _connection.Engine
                Case DbEngine.PostgreSql
                    Throw New NotImplementedException
                Case DbEngine.MsSql
                    ' Removal is a soft delete. Adding the same ID again later inserts a new row,
                    ' because this update and the reader only match rows that are not deleted.
                    SQLstr = String.Format("UPDATE Abwesenheitsausschluss SET geloescht = 1, geaendertUserID = {0}, geaendertAm = GetDate() WHERE userID = {1} AND exclusionID = {2} AND geloescht = 0", LoggedUser.ID, usrID, i)
                Case Else
                    Throw New NotImplementedException
            End Select
            _connection.ThreadSafeQueryCommand(SQLstr, True)
        Next

        Return True
    End Function

    ''' <summary>
    ''' The NORMAL list comes first and the ALIAS users are appended to that same list instance.
    ''' </summary>
    Public Function GetUserAndAliasLight(orgUnit As OrganisationalUnit, Optional ByVal appVisible As Integer = 1, Optional showOwnOrgunit As Boolean = False) As List(Of AbsenceUser)
        Dim resultList As List(Of AbsenceUser)
        resultList = GetUserListLight(orgUnit, appVisible, showOwnOrgunit, "NORMAL")
        resultList.AddRange(GetUserListLight(orgUnit, appVisible, showOwnOrgunit, "ALIAS"))
        Return resultList
    End Function
#End Region

End Class
