' Builds lists of AbsenceUser objects from user rows read from the database, filtered by what the
' logged-in user may see. The two list methods that call StoredProceduresManager.GetUserList share
' one pipeline: read a row, check its org unit against the _authOrgUnits trees, build and fill the
' user through further per-user lookups, then decide by a chain of authorisation checks whether to
' add it. The deleted-user method runs an engine-specific resource query first, then a second
' query that adds invisible users the first pass did not return. All of them depend on the shared
' state LoggedUser, _authOrgUnits, _language and _connection. A LoggedUser.ID of 0 bypasses the
' org unit pre-filter in every method.
Imports EvroLor.DataManagement
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports System.Drawing
Imports EvroLor.Utils.Data.BL
Imports System.Data.Common
Imports System.Data.SqlClient

Partial Public Class AbsenceManager

#Region "private members"
    'definition of all private members

#End Region

#Region "public methods"
    'definition of all public methods

    <Obsolete("Appears To be faulty. Don't use")>
    Public Function GetUserListByRights(orgUnit As OrganisationalUnit, Optional appVisible As Integer = 1) As List(Of AbsenceUser)
        ' Reads every "NORMAL" user row for the given unit and fully populates each admitted user,
        ' including attributes, region holidays and up to five deputies. Every admitted row
        ' triggers several further lookups, so cost grows with the number of rows returned.
        Dim absenceUser As AbsenceUser
        Dim userList As New List(Of AbsenceUser)()
        Dim organisationalUnitName As String
        Dim unitUserLevel, organisationalUnitID As Integer
        Dim mayAdd As Boolean

        ' When orgUnit is Nothing, 0 is passed to the stored procedure as the unit ID instead of
        ' dereferencing the argument.
        Dim orgUnitID As Integer = 0
        If Not orgUnit Is Nothing Then
            orgUnitID = orgUnit.ID
        End If

        Dim tmp = StoredProceduresManager.GetUserList(_language, orgUnitID, 0, "NORMAL", appVisible)
        Dim reader = tmp.CreateDataReader()
        Do While reader.Read()

            ' auslesen der benötigten Daten
            organisationalUnitID = SafeReaders.GetValueAsInteger(reader, "organisationalUnitID").GetValueOrDefault()
            organisationalUnitName = SafeReaders.GetValueAsString(reader, "organisationalUnitName")
            unitUserLevel = SafeReaders.GetValueAsInteger(reader, "unitUserLevelID").GetValueOrDefault()
            mayAdd = False
            ' Pre-filter: a logged user with ID > 0 only gets rows whose org unit ID lies in the
            ' _authOrgUnits trees, and ID 0 skips the check. Example: LoggedUser.ID = 5 and the
            ' row's unit 12 is not in the trees, so mayAdd stays False and no AbsenceUser is built
            ' for that row.
            If LoggedUser.ID > 0 Then
                mayAdd = mayAdd OrElse _authOrgUnits.IDExistsInTrees(organisationalUnitID)
            End If
            If LoggedUser.ID = 0 OrElse mayAdd Then
                ' organisationsebene anlegen
                Dim orgUnitNew As New AbsenceOrganisationalUnit(organisationalUnitID, organisationalUnitName)
                ' Each row gets its own new AbsenceOrganisationalUnit and an empty
                ' AuthorisationList, so users of the same unit never share an org unit instance.
                ' userID is the only column read with the OrError variant; the other columns here
                ' fall back to defaults.
                absenceUser = New AbsenceUser(SafeReaders.GetValueAsUlongOrError(reader, "userID"), SafeReaders.GetValueAsString(reader, "surname"), SafeReaders.GetValueAsString(reader, "firstname"), SafeReaders.GetValueAsString(reader, "middlename"), SafeReaders.GetValueAsString(reader, "loginName"), SafeReaders.GetValueAsString(reader, "email"), False, New AuthorisationList, orgUnitNew, unitUserLevel)
                absenceUser.Position = SafeReaders.GetValueAsString(reader, "position")
                ' Only the exact lowercase values "male" and "female" set Gender; any other value,
                ' including null, leaves whatever the constructor assigned.
                Select Case SafeReaders.GetValueAsString(reader, "genderValue")
                    Case "male"
                        absenceUser.Gender = Gender.Male
                    Case "female"
                        absenceUser.Gender = Gender.Female
                End Select
                absenceUser.PersonalNumber = SafeReaders.GetValueAsString(reader, "personalNumber")
                ' Missing dates fall back to fixed sentinels: an early date for birthday and entry
                ' date, and a far-future date for retirement, so a user with no retirement date
                ' reads as not yet retired.
                absenceUser.Birthday = If(SafeReaders.GetValueAsDateTime(reader, "birthday"), New DateTime(1900, 1, 1))
                absenceUser.EntryDate = If(SafeReaders.GetValueAsDateTime(reader, "entryDate"), New DateTime(1900, 1, 1))
                absenceUser.RetirementDate = If(SafeReaders.GetValueAsDateTime(reader, "retirementDate"), New DateTime(2200, 1, 1))
                ' If() coalesces the nullable column, so a null colour column falls back to these
                ' fixed ARGB integers before Color.FromArgb converts them.
                Dim colFore As Integer = If(SafeReaders.GetValueAsInteger(reader, "foreColor"), -16777216)
                Dim colBack As Integer = If(SafeReaders.GetValueAsInteger(reader, "backColor"), -5383962)
                With absenceUser
                    .OrgUnit.ForeColor = Color.FromArgb(colFore)
                    .OrgUnit.BackColor = Color.FromArgb(colBack)
                    ' The unit's authorisations are set before the user-level lookups below, so
                    ' the user object handed to GetUserAuthorisation and the later calls already
                    ' carries them.
                    .OrgUnit.Authorisations = Me.GetOrgUnitAuthorisation(.OrgUnit, .OrgUnitLevel, True, False)
                End With
                absenceUser.Authorisations = GetUserAuthorisation(absenceUser)
                absenceUser.DefaultVacationExpiryDate = GetDefaultVacationExpiryDate(absenceUser)
                absenceUser.DefaultAnnualLeave = GetDefaultAnnualLeave(absenceUser)

                ' A null priority becomes 0.
                absenceUser.Priority = SafeReaders.GetValueAsInteger(reader, "priority").GetValueOrDefault()

                absenceUser.WorkDays = GetUserWorkDays(absenceUser)

                absenceUser.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(reader, "userDefinedApproval", False)
                absenceUser.AppVisible = SafeReaders.GetValueAsBooleanOrDefault(reader, "appVisible", True)
                absenceUser.Visible = SafeReaders.GetValueAsBooleanOrDefault(reader, "visible", True)
                ' EntryApprovalCount defaults to 1 when null, unlike the other integer columns,
                ' which default to 0.
                absenceUser.EntryApprovalCount = If(SafeReaders.GetValueAsInteger(reader, "entryApprovalCount"), 1)

                ' Null substitution flags and counts become False and 0.
                absenceUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(reader, "SubstitutionRequired").GetValueOrDefault()
                absenceUser.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(reader, "obligatorySubstitutes").GetValueOrDefault()

                ' IsActive mirrors the hasLogin column; null means inactive.
                absenceUser.IsActive = SafeReaders.GetValueAsBoolean(reader, "hasLogin").GetValueOrDefault()

                ' Attributes are collected in two calls that differ only in the first flag,
                ' appended in that order onto the user's existing list.
                absenceUser.Attributes.AddRange(Me.GetUserAttributes(absenceUser, True, False))
                absenceUser.Attributes.AddRange(Me.GetUserAttributes(absenceUser, False, False))

                absenceUser.DefaultHolidayDateList = GetRegionOfUser(absenceUser, True)

                ' Deputy 1 is looked up with ID 0 when the column is null. Deputies 2 to 5 are
                ' only read when deputy 1's ID is above 0, and each deeper one only when the
                ' previous column was non-null. Example: IDs 7, null, 9 set only DefaultDeputy,
                ' and DefaultDeputy3 stays unset despite its value.
                absenceUser.DefaultDeputy = GetUserOrDefault(SafeReaders.GetValueAsUlong(reader, "defaultDeputyID").GetValueOrDefault(), False, False)
                If SafeReaders.GetValueAsUlong(reader, "defaultDeputyID").GetValueOrDefault() > 0 Then
                    Dim ultmp = SafeReaders.GetValueAsUlong(reader, "defaultDeputy2ID")
                    If ultmp IsNot Nothing Then
                        absenceUser.DefaultDeputy2 = GetUser(ultmp.Value, False, False, True, False, False, 1)
                        ultmp = SafeReaders.GetValueAsUlong(reader, "defaultDeputy3ID")
                        If ultmp IsNot Nothing Then
                            absenceUser.DefaultDeputy3 = GetUser(ultmp.Value, False, False, True, False, False, 1)
                            ultmp = SafeReaders.GetValueAsUlong(reader, "defaultDeputy4ID")
                            If ultmp IsNot Nothing Then
                                absenceUser.DefaultDeputy4 = GetUser(ultmp.Value, False, False, True, False, False, 1)
                                ultmp = SafeReaders.GetValueAsUlong(reader, "defaultDeputy5ID")
                                If ultmp IsNot Nothing Then
                                    absenceUser.DefaultDeputy5 = GetUser(ultmp.Value, False, False, True, False, False, 1)
                                End If
                            End If
                        End If
                    End If
                End If


                ' Rights chain: the first matching branch adds the user. The order is self,
                ' show-all, same unit, sub-unit of the own unit, sub-unit of the parent of the own
                ' unit, leader or assistant of the same unit, and finally another authorised unit
                ' led or assisted by the logged user. The two IsSubOrgUnitOfViaDB branches query
                ' the database per row.
                If LoggedUser.ID > 0 AndAlso LoggedUser.Authenticated Then
                    If absenceUser.ID = LoggedUser.ID Then
                        userList.Add(absenceUser)
                    ElseIf LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") Then
                        userList.Add(absenceUser)
                    ElseIf LoggedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") AndAlso LoggedUser.OrgUnit.ID = absenceUser.OrgUnit.ID Then
                        userList.Add(absenceUser)
                    ElseIf LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso Me.IsSubOrgUnitOfViaDB(absenceUser.OrgUnit.ID, LoggedUser.OrgUnit) Then
                        userList.Add(absenceUser)
                    ElseIf LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") AndAlso Me.IsSubOrgUnitOfViaDB(absenceUser.OrgUnit.ID, Me.GetOrganisationalUnitByID(Me.GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID))) Then
                        userList.Add(absenceUser)
                    ElseIf LoggedUser.OrgUnit.ID = absenceUser.OrgUnit.ID AndAlso (LoggedUser.OrgUnitLevel = User.LVL_LEADER OrElse LoggedUser.OrgUnitLevel = User.LVL_ASSISTANT) Then
                        userList.Add(absenceUser)
                    ElseIf Not LoggedUser.OrgUnit.ID = absenceUser.OrgUnit.ID AndAlso _authOrgUnits.IDExistsInTrees(absenceUser.OrgUnit.ID) Then

                        ' Only reached when the units differ and the user's unit is in the
                        ' authorised trees. Lookup exceptions are logged and not rethrown, so
                        ' orgUnitOfUser can stay Nothing.
                        Dim orgUnitOfUser As AbsenceOrganisationalUnit = Nothing
                        Try
                            orgUnitOfUser = DirectCast(Me._authOrgUnits.GetOrganisationalUnitByIDInTrees(absenceUser.OrgUnit.ID), AbsenceOrganisationalUnit)
                        Catch ex As Exception
                            AppLogManager.Error(ex)
                        End Try
                        ' The user is admitted if the unit found in the trees is one where the
                        ' logged user is leader or assistant.
                        If LoggedUserIsLeaderInUnitIds.Any(Function(id) id = orgUnitOfUser.ID) OrElse LoggedUserIsAssistentInUnitIds.Any(Function(id) id = orgUnitOfUser.ID) Then
                            userList.Add(absenceUser)
                        End If

                    End If
                Else
                    ' Anonymous (ID 0) or unauthenticated callers get every row that passed the
                    ' pre-filter.
                    userList.Add(absenceUser)
                End If
            End If
        Loop

        ' Closed only after the loop; rows are processed one at a time while it is open.
        reader.Close()

        Return userList

    End Function

    ''' <summary>
    ''' Same read-and-populate pipeline as GetUserListByRights, but for a caller-given unit user
    ''' type. It skips attributes, region holidays and deputies and adds a UserType mapping. orgUnit
    ''' is dereferenced directly here, so a non-null unit is required.
    ''' </summary>
    Public Function GetUserListByType(orgUnit As OrganisationalUnit, unitUserTypeID As String, Optional appVisible As Integer = 1) As List(Of AbsenceUser)
        Dim absenceUser As AbsenceUser
        Dim user As New List(Of AbsenceUser)()
        Dim organisationalUnitName As String
        Dim unitUserLevel, organisationalUnitID As Integer
        Dim userValue As String
        Dim mayAdd As Boolean

        Dim tmp = StoredProceduresManager.GetUserList(_language, orgUnit.ID, 0, unitUserTypeID, appVisible)
        Dim reader = tmp.CreateDataReader()

        Do While reader.Read()
            organisationalUnitID = SafeReaders.GetValueAsInteger(reader, "organisationalUnitID").GetValueOrDefault()
            organisationalUnitName = SafeReaders.GetValueAsString(reader, "organisationalUnitName")
            unitUserLevel = SafeReaders.GetValueAsInteger(reader, "unitUserLevelID").GetValueOrDefault()

            ' Identical pre-filter: with ID > 0 only rows from units in the _authOrgUnits trees
            ' get past this point.
            mayAdd = False
            If LoggedUser.ID > 0 Then
                mayAdd = mayAdd OrElse _authOrgUnits.IDExistsInTrees(organisationalUnitID)
            End If
            If LoggedUser.ID = 0 OrElse mayAdd Then
                ' organisationsebene anlegen
                Dim orgUnitNew As New AbsenceOrganisationalUnit(organisationalUnitID, organisationalUnitName)

                ' As above, userID is read with the OrError variant and each user gets its own org
                ' unit instance.
                absenceUser = New AbsenceUser(SafeReaders.GetValueAsUlongOrError(reader, "userID"), SafeReaders.GetValueAsString(reader, "surname"), SafeReaders.GetValueAsString(reader, "firstname"), SafeReaders.GetValueAsString(reader, "middlename"), SafeReaders.GetValueAsString(reader, "loginName"), SafeReaders.GetValueAsString(reader, "email"), False, New AuthorisationList, orgUnitNew, unitUserLevel)
                absenceUser.Position = SafeReaders.GetValueAsString(reader, "position")
                Select Case SafeReaders.GetValueAsString(reader, "genderValue")
                    Case "male"
                        absenceUser.Gender = Gender.Male
                    Case "female"
                        absenceUser.Gender = Gender.Female
                End Select
                absenceUser.PersonalNumber = SafeReaders.GetValueAsString(reader, "personalNumber")
                ' The same sentinel dates and colour fallbacks as in GetUserListByRights apply
                ' here.
                absenceUser.Birthday = If(SafeReaders.GetValueAsDateTime(reader, "birthday"), New DateTime(1900, 1, 1))
                absenceUser.EntryDate = If(SafeReaders.GetValueAsDateTime(reader, "entryDate"), New DateTime(1900, 1, 1))
                absenceUser.RetirementDate = If(SafeReaders.GetValueAsDateTime(reader, "retirementDate"), New DateTime(2200, 1, 1))
                Dim colFore As Integer = If(SafeReaders.GetValueAsInteger(reader, "foreColor"), -16777216)
                Dim colBack As Integer = If(SafeReaders.GetValueAsInteger(reader, "backColor"), -5383962)
                With absenceUser
                    .OrgUnit.ForeColor = System.Drawing.Color.FromArgb(colFore)
                    .OrgUnit.BackColor = System.Drawing.Color.FromArgb(colBack)
                    ' The row's type column is mapped by exact match. "ALIAS" and "CONTROL" get
                    ' their enum values, and anything else, including null, becomes Unknown.
                    userValue = SafeReaders.GetValueAsString(reader, "unitUserTypeID")
                    Select Case userValue
                        Case "ALIAS"
                            .UserType = UnitUserType.Alias
                        Case "CONTROL"
                            .UserType = UnitUserType.Control
                        Case Else
                            .UserType = UnitUserType.Unknown
                    End Select

                    ' Set before GetUserAuthorisation, so the user passed on already carries its
                    ' unit's authorisations.
                    .OrgUnit.Authorisations = Me.GetOrgUnitAuthorisation(.OrgUnit, .OrgUnitLevel, True, False)
                End With
                absenceUser.Authorisations = GetUserAuthorisation(absenceUser)
                absenceUser.DefaultVacationExpiryDate = GetDefaultVacationExpiryDate(absenceUser)
                absenceUser.DefaultAnnualLeave = GetDefaultAnnualLeave(absenceUser)
                absenceUser.Priority = SafeReaders.GetValueAsInteger(reader, "priority").GetValueOrDefault()
                absenceUser.WorkDays = GetUserWorkDays(absenceUser)

                absenceUser.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(reader, "userDefinedApproval", False)
                absenceUser.AppVisible = SafeReaders.GetValueAsBooleanOrDefault(reader, "appVisible", True)
                absenceUser.Visible = SafeReaders.GetValueAsBooleanOrDefault(reader, "visible", True)
                ' As in the other methods, a null approval count becomes 1, not 0.
                absenceUser.EntryApprovalCount = If(SafeReaders.GetValueAsInteger(reader, "entryApprovalCount"), 1)

                absenceUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(reader, "SubstitutionRequired").GetValueOrDefault()
                absenceUser.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(reader, "obligatorySubstitutes").GetValueOrDefault()

                absenceUser.IsActive = SafeReaders.GetValueAsBoolean(reader, "hasLogin").GetValueOrDefault()
                ' Visibility: MaySeeUsersInOrgUnit is asked first. Failing that, any one of the
                ' three rights admits the row on its own, with no unit comparison in this method,
                ' and ID 0 is the last fallback.
                If MaySeeUsersInOrgUnit(absenceUser.OrgUnit) Then
                    user.Add(absenceUser)
                Else
                    If LoggedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") Then
                        user.Add(absenceUser)
                    Else
                        If LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") Then
                            user.Add(absenceUser)
                        Else
                            If LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") Then
                                user.Add(absenceUser)
                            Else
                                ' Reached only when no right matched; an anonymous caller (ID 0)
                                ' still gets the row.
                                If LoggedUser.ID = 0 Then
                                    user.Add(absenceUser)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Loop

        reader.Close()
        ' Only rows that passed both the pre-filter and the visibility chain are returned.
        Return user


    End Function

    ''' <summary>
    ''' Works in two passes. The first runs the engine's resource query formatted with _language;
    ''' only MSSQL is handled, and Oracle or any other engine throws NotImplementedException before
    ''' any query runs. Admitted rows get a lighter population than the other lists: no attributes,
    ''' deputies, obligatory substitutes or IsActive.
    ''' </summary>
    Public Function GetDeletedUserList() As List(Of AbsenceUser)
        Dim absenceUser As AbsenceUser
        Dim userList As New List(Of AbsenceUser)()
        Dim organisationalUnitName As String
        Dim unitUserLevel, organisationalUnitID As Integer
        Dim queryString As String = String.Empty
        Dim mayAdd As Boolean

        Select Case _connection.Engine
            Case DbEngine.Oracle
                Throw New NotImplementedException
            Case DbEngine.MSSQL
                queryString = String.Format(My.Resources.MSSQL_GetDeletedUserList, _language)
            Case Else
                Throw New NotImplementedException
        End Select
        Dim reader = _connection.ThreadSafeQueryCommand(queryString, True).CreateDataReader()
        ' Collects the IDs of users added in the first pass. Example: IDs 3 and 8 give "3,8",
        ' which the second query then excludes.
        Dim userIDsComma As String = String.Empty
        Do While reader.Read()
            ' auslesen der benötigten Daten
            organisationalUnitID = SafeReaders.GetValueAsInteger(reader, "organisationalUnitID").GetValueOrDefault()
            organisationalUnitName = SafeReaders.GetValueAsString(reader, "organisationalUnitName")
            unitUserLevel = SafeReaders.GetValueAsInteger(reader, "unitUserLevelID").GetValueOrDefault()
            mayAdd = False
            If LoggedUser.ID > 0 Then
                mayAdd = mayAdd OrElse _authOrgUnits.IDExistsInTrees(organisationalUnitID)
            End If
            If LoggedUser.ID = 0 OrElse mayAdd Then
                ' organisationsebene anlegen
                Dim orgUnitNew As New AbsenceOrganisationalUnit(organisationalUnitID, organisationalUnitName)
                absenceUser = New AbsenceUser(SafeReaders.GetValueAsUlongOrError(reader, "userID"), SafeReaders.GetValueAsString(reader, "surname"), SafeReaders.GetValueAsString(reader, "firstname"), SafeReaders.GetValueAsString(reader, "middlename"), SafeReaders.GetValueAsString(reader, "loginName"), SafeReaders.GetValueAsString(reader, "email"), False, New AuthorisationList, orgUnitNew, unitUserLevel)
                absenceUser.Position = SafeReaders.GetValueAsString(reader, "position")
                Select Case SafeReaders.GetValueAsString(reader, "genderValue")
                    Case "male"
                        absenceUser.Gender = Gender.Male
                    Case "female"
                        absenceUser.Gender = Gender.Female
                End Select

                ' IDs are appended only for rows that pass the pre-filter. A skipped row can
                ' therefore reappear in the second pass if it is invisible in the User table.
                If userIDsComma.Length > 0 Then
                    userIDsComma &= "," & absenceUser.ID.ToString
                Else
                    userIDsComma = absenceUser.ID.ToString
                End If
                absenceUser.PersonalNumber = SafeReaders.GetValueAsString(reader, "personalNumber")
                absenceUser.Birthday = If(SafeReaders.GetValueAsDateTime(reader, "birthday"), New DateTime(1900, 1, 1))
                absenceUser.EntryDate = If(SafeReaders.GetValueAsDateTime(reader, "entryDate"), New DateTime(1900, 1, 1))
                absenceUser.RetirementDate = If(SafeReaders.GetValueAsDateTime(reader, "retirementDate"), New DateTime(2200, 1, 1))
                Dim colFore As Integer = If(SafeReaders.GetValueAsInteger(reader, "foreColor"), -16777216)
                Dim colBack As Integer = If(SafeReaders.GetValueAsInteger(reader, "backColor"), -5383962)
                absenceUser.OrgUnit.ForeColor = System.Drawing.Color.FromArgb(colFore)
                absenceUser.OrgUnit.BackColor = System.Drawing.Color.FromArgb(colBack)

                absenceUser.OrgUnit.Authorisations = Me.GetOrgUnitAuthorisation(absenceUser.OrgUnit, absenceUser.OrgUnitLevel, True, False)
                absenceUser.Authorisations = Me.GetUserAuthorisation(absenceUser)
                absenceUser.DefaultVacationExpiryDate = Me.GetDefaultVacationExpiryDate(absenceUser)
                absenceUser.DefaultAnnualLeave = Me.GetDefaultAnnualLeave(absenceUser)
                absenceUser.Priority = SafeReaders.GetValueAsInteger(reader, "priority").GetValueOrDefault()
                absenceUser.WorkDays = Me.GetUserWorkDays(absenceUser)

                absenceUser.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(reader, "userDefinedApproval", False)
                absenceUser.AppVisible = SafeReaders.GetValueAsBooleanOrDefault(reader, "appVisible", True)
                absenceUser.Visible = SafeReaders.GetValueAsBooleanOrDefault(reader, "visible", True)
                absenceUser.EntryApprovalCount = If(SafeReaders.GetValueAsInteger(reader, "entryApprovalCount"), 1)

                absenceUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(reader, "SubstitutionRequired").GetValueOrDefault()

                userList.Add(absenceUser)
            End If
        Loop

        reader.Close()
        ' With no first-pass users the list becomes "0", so the NOT IN clause still has one
        ' element and stays valid SQL.
        If String.IsNullOrWhiteSpace(userIDsComma) Then
            userIDsComma = "0"
        End If
        ' The second query has no org unit pre-filter and no LoggedUser checks. It returns every
        ' invisible user not already listed.
        queryString = $"Select userid, surname FROM [User] where visible=0 and userId not in ({userIDsComma})"

        Dim readerDeletedButStillRelevant As DataTableReader
        readerDeletedButStillRelevant = _connection.ThreadSafeQueryCommand(queryString, True).CreateDataReader()
        Do While readerDeletedButStillRelevant.Read()
            ' These entries carry only ID and surname. They are attached to a placeholder unit
            ' with ID -1 and a label saying they belong to no department, so callers can tell them
            ' apart from first-pass users.
            absenceUser = New AbsenceUser
            absenceUser.ID = SafeReaders.GetValueAsUlongOrError(readerDeletedButStillRelevant, "userID")
            absenceUser.SurName = SafeReaders.GetValueAsString(readerDeletedButStillRelevant, "surname")
            absenceUser.OrgUnit = New AbsenceOrganisationalUnit(-1, "keiner Abteilung zugeordnet")
            userList.Add(absenceUser)
        Loop

        ' First-pass users come first in the result, followed by the invisible remainder in query
        ' order.
        Return userList

    End Function

    Public Function GetUserList(orgUnit As OrganisationalUnit, searchTerm As String, appVisible As Boolean) As List(Of AbsenceUser)
        ' visible is declared Integer, so the call below binds to the Integer overload rather than
        ' recursing into this one. True maps to 1 and False to 0.
        Dim visible As Integer = If(appVisible, 1, 0)
        Return GetUserList(orgUnit, searchTerm, visible)

    End Function

#End Region

End Class
