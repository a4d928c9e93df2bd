' Builds lists of AbsenceUser objects from database rows and filters each row by what the
' logged-in user, and any user they represent, may see. The light list reads a stored-procedure
' result and fills each user with profile fields, org-unit colours and up to five deputy IDs. It
' takes each user's work days from one preloaded work-day list, then applies a second check that
' can narrow the result to the logged user's own row. The calendar list runs an engine-specific
' SQL template and loads work days user by user. The two org-unit helpers reuse GetUserList and
' keep only users whose unit is exactly the given one; one of them then appends alias users.
Imports EvroLor.UserManagement
Imports EvroLor.Utils
Imports EvroLor.DataManagement
Imports EvroLor.Utils.Data


Partial Public Class AbsenceManager


    ''' <summary>
    ''' Returns one AbsenceUser per visible row of the stored-procedure user list. A Nothing orgUnit
    ''' becomes filter ID 0 for the procedure. appVisible and unitUserTypeID are passed through
    ''' unchanged. showOwnOrgunit only matters for the logged user's own row.
    ''' </summary>
    Public Function GetUserListLight(orgUnit As OrganisationalUnit, Optional appVisible As Integer = 1, Optional showOwnOrgunit As Boolean = False, Optional unitUserTypeID As String = "NORMAL") As List(Of AbsenceUser)
        Console.WriteLine("GetUserListLight DB  START")

        Dim userList As New List(Of AbsenceUser)

        Dim myuser As New User
        Dim dtr As DataTableReader

        ' All work days are loaded once, before the loop, and each user's days are later filtered
        ' out of this list.
        Dim allUserWorkDays As WorkDayList = GetAllUserWorkDays()
        GetAllTeilAbzugDefinicion()

        Dim filterOrgID As Integer = 0

        If Not orgUnit Is Nothing Then
            filterOrgID = orgUnit.ID
        End If

        ' The third argument is passed as a constant 0. The reader is closed after the loop.
        dtr = BL.StoredProceduresManager.GetUserList(_language, filterOrgID, 0, unitUserTypeID, appVisible).CreateDataReader
        Do While dtr.Read
            Dim uid As ULong = SafeReaders.GetValueAsULongOrError(dtr, "userID")

            ' A NULL org unit or level becomes 0, so rows without a unit are checked against org
            ' ID 0.
            Dim orgid As Integer = SafeReaders.GetValueAsInteger(dtr, "organisationalUnitID").GetValueOrDefault()
            Dim orgname As String = SafeReaders.GetValueAsString(dtr, "organisationalUnitName")
            Dim unitUserLevel As Integer = SafeReaders.GetValueAsInteger(dtr, "unitUserLevelID").GetValueOrDefault()
            Dim disp As Boolean = False

            ' With no logged user (ID 0), disp stays False, but the row still passes the next
            ' check through the LoggedUser.ID = 0 branch.
            If LoggedUser.ID > 0 Then
                disp = disp OrElse _authOrgUnits.IDExistsInTrees(orgid)
                disp = disp OrElse _representedOrgUnits.IDExistsInTrees(orgid)
                'UM_CAN_VIEW_SUB_GROUPS / UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED
                If (LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso IsSubOrgUnitOfViaProperty(orgid, LoggedUser.OrgUnit)) _
                        OrElse (LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") AndAlso IsSubOrgUnitOfViaProperty(orgid, LoggedUser.OrgUnit.Parent)) Then
                    disp = True
                End If

            End If

            ' A row is built only if one of these holds: no logged user, disp, show-all
            ' authorisation for the logged or represented user, or PERMISSION_INHERITANCE = "1"
            ' and the row's parent unit is the logged user's unit. Example: logged user 5 has no
            ' matching trees or authorisations, inheritance is "1" and the row's unit has the
            ' logged user's unit as parent, so the row is included.
            If LoggedUser.ID = 0 OrElse disp = True OrElse LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") _
                    OrElse (Not _representedUser Is Nothing AndAlso _representedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON")) _
                    OrElse (GetGlobalParameter("PERMISSION_INHERITANCE", True) = "1" AndAlso GetParentOrganisationalUnitID(orgid) = LoggedUser.OrgUnit.ID) Then

                ' The user is created with an empty authorisation list and an org unit holding
                ' only the ID and name read above.
                Dim absenceUser As New AbsenceUser(SafeReaders.GetValueAsULongOrError(dtr, "userID"), SafeReaders.GetValueAsString(dtr, "surname"),
                                    SafeReaders.GetValueAsString(dtr, "firstname"),
                                    SafeReaders.GetValueAsString(dtr, "middlename"),
                                    SafeReaders.GetValueAsString(dtr, "loginName"),
                                    SafeReaders.GetValueAsString(dtr, "email"),
                                    False,
                                    New AuthorisationList(),
                                    New AbsenceOrganisationalUnit(orgid, orgname), unitUserLevel)

                absenceUser.Position = SafeReaders.GetValueAsString(dtr, "position")

                ' Only the exact strings "male" and "female" are mapped. Any other value leaves
                ' Gender as the constructor set it.
                Select Case SafeReaders.GetValueAsString(dtr, "genderValue")
                    Case "male"
                        absenceUser.Gender = Gender.Male
                    Case "female"
                        absenceUser.Gender = Gender.Female
                End Select

                absenceUser.PersonalNumber = SafeReaders.GetValueAsString(dtr, "personalNumber")
                ' Missing birth and entry dates fall back to 1900-01-01. A missing retirement date
                ' falls back to 2200-01-01, so date-range checks treat the user as employed
                ' open-ended.
                absenceUser.Birthday = If(SafeReaders.GetValueAsDateTime(dtr, "birthday"), New Date(1900, 1, 1))

                absenceUser.EntryDate = If(SafeReaders.GetValueAsDateTime(dtr, "entryDate"), New Date(1900, 1, 1))
                absenceUser.RetirementDate = If(SafeReaders.GetValueAsDateTime(dtr, "retirementDate"), New Date(2200, 1, 1))



                ' NULL colour columns fall back to these fixed ARGB integers. The colours are
                ' stored on this user's own org-unit object, not on a shared one.
                Dim foreColor As Integer = If(SafeReaders.GetValueAsInteger(dtr, "foreColor"), -16777216)
                Dim backColor As Integer = If(SafeReaders.GetValueAsInteger(dtr, "backColor"), -5383962)
                absenceUser.OrgUnit.ForeColor = Drawing.Color.FromArgb(foreColor)
                absenceUser.OrgUnit.BackColor = Drawing.Color.FromArgb(backColor)
                absenceUser.Priority = SafeReaders.GetValueAsInteger(dtr, "priority").GetValueOrDefault()
                absenceUser.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(dtr, "userDefinedApproval", False)
                absenceUser.AppVisible = SafeReaders.GetValueAsBooleanOrDefault(dtr, "appVisible", True)
                absenceUser.Visible = SafeReaders.GetValueAsBooleanOrDefault(dtr, "visible", True)
                ' A NULL approval count becomes 1. Priority, unlike this, becomes 0.
                absenceUser.EntryApprovalCount = If(SafeReaders.GetValueAsInteger(dtr, "entryApprovalCount"), 1)


                absenceUser.Attributes.AddRange(GetUserAttributes(absenceUser, True, False))

                ' DefaultDeputy is always set. An ID of 0, or a NULL column, means no deputy, and
                ' then no further deputy columns are read.
                absenceUser.DefaultDeputy = New AbsenceUser()
                absenceUser.DefaultDeputy.ID = SafeReaders.GetValueAsULong(dtr, "defaultDeputyID").GetValueOrDefault()
                If absenceUser.DefaultDeputy.ID > 0 Then
                    ' Each further deputy is read only if the previous one was present, so a NULL
                    ' breaks the chain. Example: deputy 7, deputy2 9, deputy3 NULL, deputy4 12
                    ' gives Deputy2 = 9, and Deputy3 and Deputy4 stay unset. Only deputy 1 treats
                    ' 0 as absent; deputies 2 to 5 are set whenever the column is non-NULL.
                    Dim defaultDeputy2ID As System.Nullable(Of ULong) = SafeReaders.GetValueAsULong(dtr, "defaultDeputy2ID")
                    If defaultDeputy2ID IsNot Nothing Then
                        absenceUser.DefaultDeputy2 = New AbsenceUser()
                        absenceUser.DefaultDeputy2.ID = defaultDeputy2ID.Value

                        Dim defaultDeputy3ID As System.Nullable(Of ULong) = SafeReaders.GetValueAsULong(dtr, "defaultDeputy3ID")
                        If defaultDeputy3ID IsNot Nothing Then
                            absenceUser.DefaultDeputy3 = New AbsenceUser()
                            absenceUser.DefaultDeputy3.ID = defaultDeputy3ID.Value

                            Dim defaultDeputy4ID As System.Nullable(Of ULong) = SafeReaders.GetValueAsULong(dtr, "defaultDeputy4ID")
                            If defaultDeputy4ID IsNot Nothing Then
                                absenceUser.DefaultDeputy4 = New AbsenceUser()
                                absenceUser.DefaultDeputy4.ID = defaultDeputy4ID.Value

                                Dim defaultDeputy5ID As System.Nullable(Of ULong) = SafeReaders.GetValueAsULong(dtr, "defaultDeputy5ID")
                                If defaultDeputy5ID IsNot Nothing Then
                                    absenceUser.DefaultDeputy5 = New AbsenceUser()
                                    absenceUser.DefaultDeputy5.ID = defaultDeputy5ID.Value
                                End If

                            End If
                        End If
                    End If
                End If

                absenceUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(dtr, "SubstitutionRequired").GetValueOrDefault()
                absenceUser.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(dtr, "obligatorySubstitutes").GetValueOrDefault()
                absenceUser.IsActive = SafeReaders.GetValueAsBoolean(dtr, "hasLogin").GetValueOrDefault()
                ' When showInList ends up True, only the logged user's own row is kept for this
                ' user (see the add step below).
                Dim showInList As Boolean = False

                If Not Me.MaySeeUsersInOrgUnit(absenceUser.OrgUnit) Then
                    showInList = True
                End If

                ' If a represented user exists, the first result is discarded and rebuilt from the
                ' nested checks. A restriction then applies only when the row is in the
                ' represented user's own unit, neither sub-group rule of the logged user covers
                ' it, and the represented user lacks both show-all and own-unit rights and is
                ' neither leader nor assistant.
                If showInList AndAlso LoggedUser.ID > 0 AndAlso Not _representedUser Is Nothing Then
                    showInList = False

                    If _representedUser.ID > 0 AndAlso Not _representedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") AndAlso orgid = _representedUser.OrgUnit.ID AndAlso Not _representedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") Then
                        If Not (LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso IsSubOrgUnitOfViaDB(orgid, LoggedUser.OrgUnit)) Then
                            If Not (LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso IsSubOrgUnitOfViaDB(orgid, GetOrganisationalUnitByID(GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID)))) Then
                                If Not _representedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") AndAlso _representedUser.OrgUnitLevel <> User.LVL_LEADER AndAlso _representedUser.OrgUnitLevel <> User.LVL_ASSISTANT Then
                                    showInList = True
                                End If
                            End If
                        End If
                    End If

                End If

                ' A bare User holding only this ID serves as the target of BelongsTo, which picks
                ' this user's entries from the preloaded list.
                myuser = New User
                myuser.ID = absenceUser.ID

                'Hier nun jeweils nicht jeden User einzeln abfragen (sehr ZeitIntensiv), sondern das Array aller WorkDays im Scope des Users
                absenceUser.WorkDays = New WorkDayList()
                absenceUser.WorkDays.AddRange(allUserWorkDays.FindAll(AddressOf myuser.BelongsTo))

                ' These two flags are looked up per user through separate calls. The
                ' partial-deduction flag, by contrast, comes straight from the row.
                absenceUser.IstHistorischeArbeitszeitAktiv = (Me.IstHistorischeArbeitszeitAktiv(absenceUser.ID))
                absenceUser.IstMaxArbeitsZeitAktiv = (Me.IstMaxArbeitsZeitAktiv(absenceUser.ID))
                absenceUser.IstUrlaubsTeilAbzugAktiv = SafeReaders.GetValueAsBoolean(dtr, "teilAbzug").GetValueOrDefault()

                ' Restricted rows are added only when they are the logged user's own. All other
                ' rows are always added.
                If showInList Then
                    If absenceUser.ID = LoggedUser.ID Then
                        userList.Add(absenceUser)
                    End If
                Else
                    userList.Add(absenceUser)
                End If


                ' Adds the logged user's row only when no entry with that ID is in the list yet,
                ' so the own row is never added twice.
                If showOwnOrgunit AndAlso absenceUser.ID = LoggedUser.ID AndAlso Not userList.Exists(Function(m) m.ID = LoggedUser.ID) Then
                    userList.Add(absenceUser)
                End If

            End If
        Loop
        ' Each user received its own new WorkDayList through AddRange, so clearing the shared list
        ' leaves their work days intact.
        dtr.Close()
        allUserWorkDays.Clear()

        GetUserListLight = userList

    End Function

    ''' <summary>
    ''' Returns users for the calendar view with holiday list and user type, and loads work days one
    ''' user at a time. appVisible and the alias flag (1 or 0) are formatted into the SQL template.
    ''' </summary>
    Public Function GetUserListForCalendar(loadAliases As Boolean, appVisible As Integer) As List(Of AbsenceUser)
        Dim userList As New List(Of AbsenceUser)
        Dim sql As String = String.Empty

        Select Case _connection.Engine
            Case DbEngine.MSSQL
                ' Only the MSSQL engine fills the query text. For other engines sql stays empty.
                sql = String.Format(My.Resources.MSSQL_GetUserListForCalendarAllUnits, appVisible, If(loadAliases, 1, 0))
        End Select

        Dim dtr As DataTableReader = _connection.ThreadSafeQueryCommand(sql, True).CreateDataReader
        Do While dtr.Read
            Dim orgid As Integer = SafeReaders.GetValueAsIntegerOrDefault(dtr, "organisationalUnitID", 0)
            Dim orgname As String = SafeReaders.GetValueAsString(dtr, "organisationalUnitName")
            Dim uid As ULong = SafeReaders.GetValueAsULongOrError(dtr, "userID")

            ' The logged user's own row is always kept. Any other row needs its unit in the
            ' flattened authorised-unit tree and MaySeeUsersInOrgUnit to allow it. Because of
            ' OrElse, the tree is flattened only for rows of other users.
            If uid = LoggedUser.ID OrElse (AuthOrgUnits.FlattenTree().Exists(Function(unit) unit.ID = orgid) AndAlso MaySeeUsersInOrgUnit(New AbsenceOrganisationalUnit(orgid, orgname))) Then

                Dim unitType As UnitUserType = UnitUserType.Normal
                ' "ALIAS" and "CONTROL" map to their types. Any other value, including NULL,
                ' leaves Normal.
                Select Case SafeReaders.GetValueAsString(dtr, "unitUserTypeID")
                    Case "ALIAS"
                        unitType = UnitUserType.[Alias]
                    Case "CONTROL"
                        unitType = UnitUserType.Control
                End Select

                Dim userGender As Gender = Gender.Unknown
                ' The gender is in genderValue ("male"/"female"), as the other user readers read it.
                Select Case SafeReaders.GetValueAsString(dtr, "genderValue")
                    Case "male"
                        userGender = Gender.Male
                    Case "female"
                        userGender = Gender.Female
                End Select

                ' A holiday list is attached only when dateListID is non-NULL. A NULL type ID is
                ' cast as 0, and the colour arguments are fixed values.
                Dim dateListID As Integer? = SafeReaders.GetValueAsInteger(dtr, "dateListID")
                Dim holidayList As Datelist = If(dateListID.HasValue,
                                                 New Datelist(dateListID.Value,
                                                              SafeReaders.GetValueAsString(dtr, "dateListName"),
                                                              CType(SafeReaders.GetValueAsInteger(dtr, "dateListTypeID").GetValueOrDefault(), DateListType),
                                                              Nothing, Nothing, Nothing, -5383962, -16777216, Nothing),
                                                 Nothing)

                ' The user is built from the three-argument constructor plus initialisers. The
                ' remaining fields follow as plain assignments, with the same date fallbacks as
                ' the light list.
                Dim absenceUser As New AbsenceUser(uid, SafeReaders.GetValueAsString(dtr, "surname"), SafeReaders.GetValueAsString(dtr, "firstname")) With {
                    .MiddleName = SafeReaders.GetValueAsString(dtr, "middlename"),
                    .LoginName = SafeReaders.GetValueAsString(dtr, "loginName"),
                    .AppVisible = SafeReaders.GetValueAsBooleanOrDefault(dtr, "appVisible", True),
                    .Visible = SafeReaders.GetValueAsBooleanOrDefault(dtr, "visible", True),
                    .OrgUnit = New AbsenceOrganisationalUnit(orgid, orgname),
                    .UserType = unitType,
                    .DefaultHolidayDateList = holidayList}

                absenceUser.EntryDate = If(SafeReaders.GetValueAsDateTime(dtr, "entryDate"), New Date(1900, 1, 1))
                absenceUser.RetirementDate = If(SafeReaders.GetValueAsDateTime(dtr, "retirementDate"), New Date(2200, 1, 1))
                absenceUser.Gender = userGender
                absenceUser.Email = SafeReaders.GetValueAsString(dtr, "email")
                absenceUser.Position = SafeReaders.GetValueAsString(dtr, "position")
                absenceUser.PersonalNumber = SafeReaders.GetValueAsString(dtr, "personalNumber")
                absenceUser.Birthday = If(SafeReaders.GetValueAsDateTime(dtr, "birthday"), New Date(1900, 1, 1))

                ' Work days come from a GetUserWorkDays call per user, not from a preloaded list
                ' as in GetUserListLight.
                absenceUser.WorkDays = GetUserWorkDays(absenceUser)
                absenceUser.IstHistorischeArbeitszeitAktiv = Me.IstHistorischeArbeitszeitAktiv(absenceUser.ID)
                absenceUser.IstMaxArbeitsZeitAktiv = Me.IstMaxArbeitsZeitAktiv(absenceUser.ID)
                absenceUser.IstUrlaubsTeilAbzugAktiv = SafeReaders.GetValueAsBoolean(dtr, "teilAbzug").GetValueOrDefault()

                userList.Add(absenceUser)
            End If
        Loop

        Return userList
    End Function

    ''' <summary>
    ''' Returns the users whose unit is exactly orgUnit, then appends all alias users of that unit.
    ''' Users of sub-units are dropped. Aliases are appended without checks for ID 0, unit or
    ''' duplicates.
    ''' </summary>
    Public Function GetUserListOnlyInOrgUnitWithAlias(orgUnit As OrganisationalUnit, Optional appVisible As Integer = 1, Optional ueberspringtDenFehler As Integer = 0) As List(Of AbsenceUser)
        Dim orgUser As New List(Of AbsenceUser)

        For Each user As AbsenceUser In GetUserList(orgUnit, appVisible, ueberspringtDenFehler, False)
            ' Entries with ID 0 are skipped before the unit comparison.
            If user.ID = 0 Then Continue For

            ' orgUnit.ID is read for each returned user, so a Nothing orgUnit fails as soon as
            ' GetUserList returns a user with a non-zero ID.
            If user.OrgUnit.ID = orgUnit.ID Then
                orgUser.Add(user)
            End If
        Next


        ' Aliases are fetched separately by type "ALIAS" with the same appVisible value.
        Dim ali As List(Of AbsenceUser) = GetUserListByType(orgUnit, "ALIAS", appVisible)

        orgUser.AddRange(ali.ToArray)
        Return orgUser
    End Function

    ''' <summary>
    ''' Same filter as GetUserListOnlyInOrgUnitWithAlias, but without appending aliases. Only users
    ''' with a non-zero ID and exactly this unit ID are returned.
    ''' </summary>
    Public Function GetUserListOnlyInOrgUnit(orgUnit As OrganisationalUnit, Optional appVisible As Integer = 1, Optional ueberspringtDenFehler As Integer = 0) As List(Of AbsenceUser)
        Dim orgUser As New List(Of AbsenceUser)

        For Each user As AbsenceUser In GetUserList(orgUnit, appVisible, ueberspringtDenFehler, False)
            If user.ID = 0 Then Continue For

            ' The match is on unit ID alone, so a user in a child unit of orgUnit is excluded.
            If user.OrgUnit.ID = orgUnit.ID Then
                orgUser.Add(user)
            End If
        Next

        Return orgUser
    End Function


End Class
