' Loads organisational units, user details, attributes, authorisations and work days for the
' absence manager from the current database connection. Most methods pick an SQL text by engine,
' read the rows through SafeReaders and close the reader; only MSSQL has SQL, and MySQL or any
' other engine throws NotImplementedException. Unit loading builds each unit's child units, work
' days and authorisations through further calls for each row. GetLeaderOrgUnitOfUser filters a
' user's units by the user's level there, and adds their descendants when the
' PERMISSION_INHERITANCE global parameter is "1". The attribute methods read a static cache
' instead of SQL when DataCacheOnOff returns True, and the User overloads pass usr.ID to the ULong
' versions.
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Drawing
Imports EvroLor.Utils.Data.BO
Imports EvroLor.Utils.Data.BL
Imports EvroLor.Utils
Imports EvroLor.DataManagement
Imports EvroLor.UserManagement
Imports EvroLor.Utils.Data

Partial Public Class AbsenceManager

#Region "private fields"

#End Region

#Region "public functions"

#Region "organisational unit methods"

    ''' <summary>
    ''' Builds a root unit with ID -1 and passes it to the unit-based overload, so the result is the
    ''' unit list under that root.
    ''' </summary>
    Public Function GetOrganisationalUnitList() As OrganisationalUnitList

        Dim rootUnit As New AbsenceOrganisationalUnit(-1, "root") 'in real life we won't want to return this

        ' The _availableUnits field keeps the list from the most recent call as well as returning
        ' it.
        _availableUnits = GetOrganisationalUnitList(rootUnit)
        Return _availableUnits

    End Function

    ''' <summary>
    ''' Returns the organisationalUnitName of the last row the query returns, or an empty string
    ''' when there are no rows.
    ''' </summary>
    Public Function GetOrganisationName() As String

        Dim name As String = String.Empty
        Dim sql As String = String.Empty
        Dim tr As DataTableReader

        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = My.Resources.MSSQL_GetOrganisationName
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        ' Each row overwrites name, so if several rows come back only the last one counts.
        While tr.Read()
            name = SafeReaders.GetValueAsString(tr, "organisationalUnitName")
        End While
        tr.Close()

        Return name

    End Function

    ''' <summary>
    ''' Reads loginPassword from the admin-password query and returns it decrypted by Cryptor. The
    ''' last row wins, and with no rows the empty string is returned without any decryption.
    ''' </summary>
    Public Function GetAdminPassword() As String

        Dim pwd As String = String.Empty
        Dim sql As String = String.Empty
        Dim tr As DataTableReader

        Dim c As New Cryptor()

        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = My.Resources.MSSQL_GetAdminPassword
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        While tr.Read()
            pwd = c.Decrypt(SafeReaders.GetValueAsString(tr, "loginPassword"))
        End While
        tr.Close()

        Return pwd

    End Function

    ''' <summary>
    ''' Returns the units of the user that pass the whatNeed test, plus their descendants when
    ''' inheritance is on. userId 0 returns the full list from GetOrganisationalUnitList. whatNeed 1
    ''' accepts LVL_ASSISTANT, 2 accepts LVL_LEADER, 3 accepts either, and 4 accepts any level. Any
    ''' other value leaves isOk False, so no unit is returned.
    ''' </summary>
    Public Function GetLeaderOrgUnitOfUser(userId As ULong, whatNeed As Integer) As OrganisationalUnitList

        Dim usrUnits As OrganisationalUnitList
        Dim myMainList As OrganisationalUnitList
        Dim recursionList As OrganisationalUnitList
        Dim isInheritance As Boolean

        If userId = 0 Then
            Return Me.GetOrganisationalUnitList()
        End If

        recursionList = New OrganisationalUnitList
        usrUnits = Me.GetOrganisationalUnitListOfUser(userId)
        ' Inheritance is read once per call; only the exact string "1" turns on the descent into
        ' child units.
        isInheritance = GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1"
        For Each usrUnit As AbsenceOrganisationalUnit In usrUnits
            ' Flag in funktion übergeben für continue! 
            'recursiv funktion die kegende parameter hat und erst ein orgunit zurückgibt also nur recursiv an die kindelemente geht
            Dim isOk As Boolean = False
            Select Case whatNeed
                Case 1 'default --> Learn if the logged user is LEADER
                    If usrUnit.OrgUnitLevelOfLoggedUser = User.LVL_ASSISTANT Then
                        isOk = True
                    End If
                Case 2 ' default --> Learn if the logged user is DELEGATE
                    If usrUnit.OrgUnitLevelOfLoggedUser = User.LVL_LEADER Then
                        isOk = True
                    End If
                Case 3 ' default --> Learn if the logged user is LEADER or DELEGATE
                    If usrUnit.OrgUnitLevelOfLoggedUser = User.LVL_ASSISTANT OrElse usrUnit.OrgUnitLevelOfLoggedUser = User.LVL_LEADER Then
                        isOk = True
                    End If
                Case 4 'default --> Learn if the logged user is LEADER or DELEGATE or SCHEDULER   --- Schreibrecht
                    isOk = True

            End Select

            ' The starting unit's own level is passed down so that every descendant added for it
            ' takes that level. The lists are joined without an ID check, so a unit reached from
            ' two of the user's units appears once for each.
            recursionList.AddRange(GetLeaderOrgUnitOfUser_Recursion(usrUnit, isOk, isInheritance, usrUnit.OrgUnitLevelOfLoggedUser))

        Next
        ' myMainList only refers to the same list; nothing is copied or filtered.
        myMainList = recursionList

        Return myMainList

    End Function

    ''' <summary>
    ''' Returns an empty list when isOk is False. Otherwise it returns the unit first, then, when
    ''' isInheritance is set, the results for each child, skipping IDs already collected. isOk stays
    ''' True on the way down, so children are included whatever their own level. Each descendant
    ''' added has its OrgUnitLevelOfLoggedUser overwritten on the shared unit object. Example: A
    ''' with children B and C, where C has child D, gives A, B, C, D, with B, C and D set to A's
    ''' level.
    ''' </summary>
    Private Function GetLeaderOrgUnitOfUser_Recursion(unit As AbsenceOrganisationalUnit, isOk As Boolean, isInheritance As Boolean, orgUnitLevelOfLoggedUser As Integer) As OrganisationalUnitList
        Dim myList As New OrganisationalUnitList
        Dim myChildList As OrganisationalUnitList

        If isOk Then
            myList.Add(unit)
            If isInheritance Then
                For Each childUnit As AbsenceOrganisationalUnit In unit.OrganisationalUnits
                    myChildList = GetLeaderOrgUnitOfUser_Recursion(childUnit, isOk, isInheritance, orgUnitLevelOfLoggedUser)
                    For Each inList As AbsenceOrganisationalUnit In myChildList
                        If Not myList.Any(Function(p) p.ID = inList.ID) Then
                            inList.OrgUnitLevelOfLoggedUser = orgUnitLevelOfLoggedUser
                            myList.Add(inList)
                        End If
                    Next
                Next
            End If
        End If
        Return myList
    End Function

    ''' <summary>
    ''' Works like GetOrganisationalUnitListOfUser, but takes its rows from
    ''' StoredProceduresManager.GetOrganisationalUnitListOfUser and can leave out control
    ''' memberships. userId 0 returns the full unit list.
    ''' </summary>
    Public Function GetOrganisationalUnitListOfUser_New(userId As ULong, Optional withControl As Boolean = True) As OrganisationalUnitList
        Dim units As OrganisationalUnitList
        Dim returnUnits As OrganisationalUnitList

        Dim tr As DataTableReader

        If userId = 0 Then
            Return Me.GetOrganisationalUnitList()
        End If

        units = New OrganisationalUnitList

        tr = EvroLor.Utils.Data.BL.StoredProceduresManager.GetOrganisationalUnitListOfUser(_language, userId).CreateDataReader

        While tr.Read()
            ' When withControl is False, rows whose unitUserTypeID is "CONTROL" are skipped;
            ' otherwise every row becomes a unit.
            If withControl OrElse SafeReaders.GetValueAsString(tr, "unitUserTypeID") <> "CONTROL" Then
                Dim unit As New AbsenceOrganisationalUnit()
                Dim foreColor As Integer
                Dim backColor As Integer

                ' The ID uses the OrError reader, unlike the other columns, which fall back to
                ' defaults when empty.
                unit.ID = SafeReaders.GetValueAsIntegerOrError(tr, "organisationalUnitID")
                unit.Name = SafeReaders.GetValueAsString(tr, "organisationalUnitName")
                unit.ExchangeCalendar = SafeReaders.GetValueAsString(tr, "exchangeCalendar")

                ' A null colour column falls back to a fixed integer, which Color.FromArgb reads
                ' as a packed 32-bit ARGB value.
                foreColor = SafeReaders.GetValueAsInteger(tr, "foreColor").GetValueOrDefault(-16777216)
                backColor = SafeReaders.GetValueAsInteger(tr, "backColor").GetValueOrDefault(-5383962)

                unit.ForeColor = Color.FromArgb(foreColor)
                unit.BackColor = Color.FromArgb(backColor)

                ' Missing person limits become 0. Missing overtime limits become Integer.MinValue
                ' and Integer.MaxValue, the widest range an Integer allows.
                unit.MinPresentPersons = SafeReaders.GetValueAsIntegerOrDefault(tr, "minPresentUsers", 0)
                unit.MaxAbsentPersons = SafeReaders.GetValueAsIntegerOrDefault(tr, "maxAbsentUsers", 0)
                unit.MinAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(tr, "minAllowedOvertimeMinutes", Integer.MinValue)
                unit.MaxAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(tr, "maxAllowedOvertimeMinutes", Integer.MaxValue)
                ' For each row, the child units, work days and authorisations are loaded with
                ' further calls before the next row is read.
                unit.OrganisationalUnits = Me.GetOrganisationalUnitList(unit)

                unit.WorkDays = GetOrgUnitWorkDays(unit)

                ' A null unitUserLevelID gives 0, both for the authorisation lookup and for the
                ' stored level.
                unit.Authorisations = Me.GetOrgUnitAuthorisation(unit, SafeReaders.GetValueAsInteger(tr, "unitUserLevelID").GetValueOrDefault())
                unit.OrgUnitLevelOfLoggedUser = SafeReaders.GetValueAsInteger(tr, "unitUserLevelID").GetValueOrDefault()

                units.Add(unit)
            End If
        End While
        tr.Close()

        'dieser Part führt dazu daß wenn mehrere direct rights in einem unit auf tieferen Ebenen enthalten sind wird
        'dieses unit gar nicht angezeigt alle tieferliegenden units werden anzeigen wenn man sich aber die authorisierungen
        'der einzelnen units anzeigen lässt sieht man dass sogar noch leader des ersten elements sind

        returnUnits = New OrganisationalUnitList
        ' Keeps only the first unit for each ID. Example: if unit 5 comes back once as leader and
        ' once as assistant, only the first row's unit is kept, with its level and authorisations;
        ' which one comes first depends on the row order.
        For Each oneUnit As AbsenceOrganisationalUnit In units
            If Not returnUnits.Any(Function(p) p.ID = oneUnit.ID) Then
                returnUnits.Add(oneUnit)
            End If
        Next

        Return returnUnits
    End Function

    ''' <summary>
    ''' Returns the units the user belongs to, one per unit ID, each fully loaded with children,
    ''' work days, authorisations and the user's level in it. userId 0 returns the full list from
    ''' GetOrganisationalUnitList.
    ''' </summary>
    Public Function GetOrganisationalUnitListOfUser(userId As ULong) As OrganisationalUnitList

        Dim units As OrganisationalUnitList
        Dim returnUnits As OrganisationalUnitList
        Dim sql As String
        Dim tr As DataTableReader

        If userId = 0 Then
            Return Me.GetOrganisationalUnitList()
        End If

        units = New OrganisationalUnitList()

        sql = String.Empty
        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The resource text is filled by position: {0} takes _language and {1} takes
                ' userId.
                sql = String.Format(My.Resources.MSSQL_GetOrganisationalUnitListOfUser, _language, userId)
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        While tr.Read()
            Dim unit As New AbsenceOrganisationalUnit()
            Dim foreColor As Integer
            Dim backColor As Integer

            unit.ID = SafeReaders.GetValueAsIntegerOrError(tr, "organisationalUnitID")
            unit.Name = SafeReaders.GetValueAsString(tr, "organisationalUnitName")
            unit.ExchangeCalendar = SafeReaders.GetValueAsString(tr, "exchangeCalendar")

            foreColor = SafeReaders.GetValueAsInteger(tr, "foreColor").GetValueOrDefault(-16777216)
            backColor = SafeReaders.GetValueAsInteger(tr, "backColor").GetValueOrDefault(-5383962)

            unit.ForeColor = Color.FromArgb(foreColor)
            unit.BackColor = Color.FromArgb(backColor)

            unit.MinPresentPersons = SafeReaders.GetValueAsIntegerOrDefault(tr, "minPresentUsers", 0)
            unit.MaxAbsentPersons = SafeReaders.GetValueAsIntegerOrDefault(tr, "maxAbsentUsers", 0)
            unit.MinAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(tr, "minAllowedOvertimeMinutes", Integer.MinValue)
            unit.MaxAllowedOvertimeMinutes = SafeReaders.GetValueAsIntegerOrDefault(tr, "maxAllowedOvertimeMinutes", Integer.MaxValue)
            unit.OrganisationalUnits = Me.GetOrganisationalUnitList(unit)

            unit.WorkDays = GetOrgUnitWorkDays(unit)

            unit.Authorisations = Me.GetOrgUnitAuthorisation(unit, SafeReaders.GetValueAsInteger(tr, "unitUserLevelID").GetValueOrDefault())
            unit.OrgUnitLevelOfLoggedUser = SafeReaders.GetValueAsInteger(tr, "unitUserLevelID").GetValueOrDefault()

            units.Add(unit)
        End While
        tr.Close()

        'dieser Part führt dazu daß wenn mehrere direct rights in einem unit auf tieferen Ebenen enthalten sind wird
        'dieses unit gar nicht angezeigt alle tieferliegenden units werden anzeigen wenn man sich aber die authorisierungen
        'der einzelnen units anzeigen lässt sieht man dass sogar noch leader des ersten elements sind

        returnUnits = New OrganisationalUnitList
        ' Removes duplicate IDs as in GetOrganisationalUnitListOfUser_New: the first row for each
        ' ID wins.
        For Each oneUnit As AbsenceOrganisationalUnit In units
            If Not returnUnits.Any(Function(p) p.ID = oneUnit.ID) Then
                returnUnits.Add(oneUnit)
            End If
        Next

        Return returnUnits

    End Function

    Public Function GetOrganisationalUnitListOfUser(usr As User) As OrganisationalUnitList

        Return Me.GetOrganisationalUnitListOfUser(usr.ID)

    End Function

#End Region

#Region "user methods"

    ''' <summary>
    ''' Returns the user's loginPassword decrypted by Cryptor, or an empty string when no row
    ''' matches. The SQL is written inline and runs without the engine check the other methods use.
    ''' </summary>
    Public Function GetUserPassword(userId As ULong) As String

        Dim pwd As String
        Dim tr As DataTableReader
        Dim sqlCmd As String
        Dim c As Cryptor

        pwd = String.Empty
        c = New Cryptor

        sqlCmd = String.Format("SELECT loginPassword FROM [User] WHERE userID = {0}", userId)
        tr = _connection.ThreadSafeQueryCommand(sqlCmd, True).CreateDataReader()

        While tr.Read()
            pwd = c.Decrypt(SafeReaders.GetValueAsString(tr, "loginPassword"))
        End While

        tr.Close()

        Return pwd

    End Function

    Public Function GetUserPassword(usr As User) As String

        Return Me.GetUserPassword(usr.ID)

    End Function

    ''' <summary>
    ''' Reads the user through StoredProceduresManager.GetUser in "NORMAL" mode and returns the
    ''' ntsid column decrypted. The last row wins, and the result is empty when there are no rows.
    ''' </summary>
    Public Function GetUserNTSID(userId As ULong) As String

        Dim pwd As String
        Dim tr As DataTableReader
        Dim c As Cryptor

        pwd = String.Empty
        c = New Cryptor()

        tr = EvroLor.Utils.Data.BL.StoredProceduresManager.GetUser(userId, _language, "NORMAL").CreateDataReader()

        While tr.Read()
            pwd = c.Decrypt(SafeReaders.GetValueAsString(tr, "ntsid"))
        End While
        tr.Close()

        Return pwd

    End Function

    Public Function GetUserNTSID(usr As User) As String

        Return Me.GetUserNTSID(usr.ID)

    End Function

    ''' <summary>
    ''' Adds one Authorisation for every row, with no check for duplicate IDs. A null allowed column
    ''' becomes False.
    ''' </summary>
    Public Function GetUserAuthorisation(usr As User) As AuthorisationList

        Dim auths As New AuthorisationList()
        Dim sql As String
        Dim tr As DataTableReader

        sql = String.Empty
        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_GetUserAuthorisation, _language, usr.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        While tr.Read()
            auths.Add(New Authorisation(SafeReaders.GetValueAsString(tr, "authorisationID"), SafeReaders.GetValueAsString(tr, "authorisation"), SafeReaders.GetValueAsBoolean(tr, "allowed").GetValueOrDefault()))
        End While
        tr.Close()

        Return auths

    End Function

    ''' <summary>
    ''' Collects the authorisations of a unit at the given level, then, when inheritance is on, adds
    ''' those of its ancestors. A failed query is logged and returns an empty list without climbing.
    ''' Within one query, duplicate authorisation IDs are skipped. Parent results are appended with
    ''' AddRange and no ID check, so an authorisation found on both a unit and its parent appears
    ''' twice.
    ''' </summary>
    Public Function GetOrgUnitAuthorisation(orgUnit As OrganisationalUnit, orgUnitLevel As Integer, Optional inheritance As Boolean = True, Optional isRecursionEnd As Boolean = False) As AuthorisationList

        Dim auths As New AuthorisationList()
        Dim sql As String
        Dim tr As DataTableReader

        sql = String.Empty
        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_GetOrganisationalUnitAuthorisation, _language, orgUnit.ID, orgUnitLevel)
            Case Else
                Throw New NotImplementedException()
        End Select

        Try
            tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()
        Catch ex As Exception
            AppLogManager.Error(ex, LogAppModul.AbsenceManagement)
            Return auths
        End Try

        While tr.Read()
            Dim authId As String = SafeReaders.GetValueAsString(tr, "authorisationID")
            ' Only the first row for each authorisationID is kept from this query.
            If Not auths.Exists(Function(p As Authorisation) p.ID = authId) Then
                auths.Add(New Authorisation(authId, SafeReaders.GetValueAsString(tr, "authorisation")))
            End If
        End While

        ' Climbing stops at a unit with ID 0: that unit is still queried, but no parent is looked
        ' up for it. Recursive calls always pass False for isRecursionEnd, so only the first
        ' caller's flag can stop the climb.
        If (orgUnit.ID <> 0) Then
            If inheritance AndAlso orgUnit.Parent IsNot Nothing AndAlso Not isRecursionEnd Then
                ' This branch and the next one exclude each other. The parent object is used when
                ' it is set, and otherwise the parent ID is looked up.
                auths.AddRange(GetOrgUnitAuthorisation(orgUnit.Parent, orgUnitLevel, inheritance, False))
            End If
        End If

        If (orgUnit.ID <> 0) Then
            If inheritance AndAlso orgUnit.Parent Is Nothing AndAlso Not isRecursionEnd Then
                ' The new unit carries only the parent ID from GetParentOrganisationalUnitID and
                ' an empty name. That is enough for this query, and because its Parent is Nothing,
                ' the climb goes on by ID lookup.
                Dim parentUnit As New OrganisationalUnit(GetParentOrganisationalUnitID(orgUnit.ID), "")
                auths.AddRange(GetOrgUnitAuthorisation(parentUnit, orgUnitLevel, inheritance, False))
            End If
        End If

        ' The reader is closed only after all parent lookups have finished.
        tr.Close()

        Return auths

    End Function

    ''' <summary>
    ''' Returns the predefined values of an attribute, from the static cache when DataCacheOnOff is
    ''' on and from the SQL resource otherwise. Both paths fill the same three fields.
    ''' </summary>
    Public Function GetUserAttributePredefinedValues(att As UserAttribute) As UserAttributePredefinedValueList

        Dim values As New UserAttributePredefinedValueList()
        Dim sql As String = String.Empty
        Dim tr As DataTableReader

        If EvroLor.Utils.Data.BL.GlobalParameterManager.DataCacheOnOff() Then
            Dim liste As List(Of EvroLor.Utils.Data.BO.UserAttributePredefinedCache) = EvroLor.Utils.Data.BL.UserAttributePredefinedManagerStatic.GetSubList(att.ID)
            For Each predefined In liste
                Dim value As New UserAttributePredefinedValue

                value.ID = predefined.userAttributePredefindedValueId
                value.Value = predefined.predefinedValue
                value.TranslatedValue = predefined.translatedValue

                values.Add(value)
            Next

            Return values
        End If

        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' The resource text takes _language as {0} and the attribute ID as {1}.
                sql = String.Format(My.Resources.MSSQL_GetUserAttributePredefinedValues, _language, att.ID)
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        While tr.Read()

            Dim value As New UserAttributePredefinedValue()

            value.ID = SafeReaders.GetValueAsIntegerOrError(tr, "userAttributePredefinedValueID")
            value.Value = SafeReaders.GetValueAsString(tr, "predefinedValue")
            value.TranslatedValue = SafeReaders.GetValueAsString(tr, "translatedValue")

            values.Add(value)

        End While

        tr.Close()

        Return values

    End Function

    ''' <summary>
    ''' Returns the value column of the last row for the user, or an empty string when there are no
    ''' rows.
    ''' </summary>
    Public Function GetUserMemo(userId As ULong) As String

        Dim memo As String = String.Empty
        Dim sql As String = String.Empty
        Dim tr As DataTableReader

        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = String.Format(My.Resources.MSSQL_GetUserMemo, userId, "9") '9=Memo ...
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        While tr.Read()
            memo = SafeReaders.GetValueAsString(tr, "value")
        End While
        tr.Close()

        Return memo

    End Function

    Public Function GetUserMemo(u As User) As String

        Return Me.GetUserMemo(u.ID)

    End Function

    ''' <summary>
    ''' Returns the user's attributes with their labels and, where an attribute has predefined
    ''' values, those values as well. refresh is passed only to the cache. On the SQL path, locked
    ''' becomes 0 or 1 and refresh has no effect.
    ''' </summary>
    Public Function GetUserAttributes(userId As ULong, locked As Boolean, Optional refresh As Boolean = False) As UserAttributeList
        Dim sql As String = String.Empty
        Dim tr As DataTableReader
        Dim lockedValue As UInteger = 0
        Dim attributeList As UserAttributeList

        If EvroLor.Utils.Data.BL.GlobalParameterManager.DataCacheOnOff() Then

            attributeList = New UserAttributeList()

            Dim liste As List(Of EvroLor.Utils.Data.BO.UserAttributeCache) = EvroLor.Utils.Data.BL.UserAttributeManagerStatic.GetSubList(userId, locked, refresh)
            For Each cachedAttribute In liste
                Dim usrAttribute As New UserAttribute()

                usrAttribute.ID = cachedAttribute.userAttributeID
                usrAttribute.Locked = cachedAttribute.locked
                usrAttribute.Name = cachedAttribute.userAttributeName
                ' An empty label falls back to the attribute name, so every attribute has some
                ' label to show.
                usrAttribute.Label = If(cachedAttribute.userAttribute = String.Empty, cachedAttribute.userAttributeName, cachedAttribute.userAttribute)
                usrAttribute.Value = cachedAttribute.value

                ' Each attribute with predefined values starts its own extra lookup, from the
                ' cache or from SQL.
                If cachedAttribute.predefinedCount > 0 Then
                    usrAttribute.PossibleValues = Me.GetUserAttributePredefinedValues(usrAttribute)
                End If


                attributeList.Add(usrAttribute)
            Next

            Return attributeList

        End If

        attributeList = New UserAttributeList()

        If locked Then
            lockedValue = 1
        End If

        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                ' All three arguments are passed as quoted strings, with locked already turned
                ' into 0 or 1.
                sql = String.Format("EXEC GetUserAttributes '{0}', '{1}', '{2}'", _language, userId, lockedValue)
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        While tr.Read()

            Dim usrAtt = New UserAttribute(SafeReaders.GetValueAsIntegerOrError(tr, "userAttributeID"), SafeReaders.GetValueAsString(tr, "userAttributeName"), If(SafeReaders.GetValueAsString(tr, "userAttribute") = String.Empty, SafeReaders.GetValueAsString(tr, "userAttributeName"), SafeReaders.GetValueAsString(tr, "userAttribute")), SafeReaders.GetValueAsString(tr, "value"))
            ' A null predefinedCount gives a Nothing comparison, which If treats as False, so no
            ' values are loaded.
            If SafeReaders.GetValueAsInteger(tr, "predefinedCount") > 0 Then
                usrAtt.PossibleValues = Me.GetUserAttributePredefinedValues(usrAtt)
            End If

            attributeList.Add(usrAtt)

        End While

        tr.Close()

        Return attributeList

    End Function

    Public Function GetUserAttributes(usr As User, locked As Boolean, Optional refresh As Boolean = False) As UserAttributeList
        Return Me.GetUserAttributes(usr.ID, locked, refresh)
    End Function

    ''' <summary>
    ''' Passes the user ID and this manager's connection string to ArbeitszeitUtil and returns its
    ''' list unchanged.
    ''' </summary>
    Public Function ErmittleWorkDayKistMitAktuellenGueltigkeit(userId As ULong) As WorkDayList
        Return ArbeitszeitUtil.ErmittleWorkDayKistMitAktuellenGueltigkeit(userId, Connection.ConnectionString)
    End Function

    ''' <summary>
    ''' Returns the work days of all users in one list, each tagged with its UserId. The rows are
    ''' ordered by user and then weekday, so each user's days come together.
    ''' </summary>
    Public Function GetAllUserWorkDays() As WorkDayList
        Dim workDays As New WorkDayList()
        Dim sql As String = String.Empty
        Dim tr As DataTableReader

        Select Case _connection.Engine
            Case DbEngine.MySQL
                Throw New NotImplementedException()
            Case DbEngine.MSSQL
                sql = "SELECT userID, UserWorkDay.weekDayID, WeekDayIdentity.WeekDayLabel, workTime
	                        FROM UserWorkDay
	                        JOIN WeekDayIdentity ON UserWorkDay.weekDayID = WeekDayIdentity.weekDayID
	                        WHERE geloescht = 0 AND aktiv = 1 AND HistArbeitszeitDef = 0 AND contextTyp = 0
	                        ORDER BY userID ASC, UserWorkDay.weekDayID ASC"
            Case Else
                Throw New NotImplementedException()
        End Select

        tr = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader()

        While tr.Read()

            ' weekDayID must not be null, because .Value on an empty nullable throws
            ' InvalidOperationException. A null workTime, by contrast, becomes 0.
            Dim workDay As New WorkDay(CType(SafeReaders.GetValueAsInteger(tr, "weekDayID").Value, WorkWeekDay), SafeReaders.GetValueAsInteger(tr, "workTime").GetValueOrDefault())
            workDay.UserId = SafeReaders.GetValueAsUlongOrError(tr, "userID")
            workDays.Add(workDay)

        End While
        tr.Close()

        Return workDays
    End Function


#End Region

#Region "absence-type methods"


#End Region


#End Region

End Class
