' Builds lists of absence-management users from the database in three ways. GetUserList reads a
' stored-procedure user list and checks each row against the logged user's and the represented
' user's authorisations. It reuses or fills the shared AbsenceUserManagerStatic cache and fully
' populates each user, including up to five deputies. GetLoginUsers builds full users only for
' rows with a login, with no visibility filtering and no cache lookup. GetLoginUsersLight runs its
' own SQL Server query and builds lightweight Zeiterfassung users. Each method reads its reader to
' the end, closes it, then returns the list.
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports EvroLor.UserManagement
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Drawing
Imports EvroLor.DataManagement

Partial Public Class AbsenceManager

#Region "Private Members"

#End Region

#Region "Public Properties"

#End Region

#Region "Public Functions"

   ''' <summary>
   ''' A Nothing orgUnit is passed to the stored procedure as ID 0. appVisible goes straight to the
   ''' procedure. A nonzero ueberspringtDenFehler stops the obligatorySubstitutes column from being
   ''' read. isWithoutCache turns off both the cache lookup and the cache insert for users built
   ''' here.
   ''' </summary>
   Public Function GetUserList(ByVal orgUnit As OrganisationalUnit, Optional appVisible As Integer = 1, Optional ueberspringtDenFehler As Integer = 0, Optional isWithoutCache As Boolean = False) As List(Of AbsenceUser)
      Dim result As New List(Of AbsenceUser)
      Dim nOrgUnitID As Integer = 0

      If Not orgUnit Is Nothing Then
         nOrgUnitID = orgUnit.ID
      End If

      ' The procedure returns a DataTable, and the reader walks its rows. Each row yields at most
      ' one user in the result.
      Dim rdr As DataTableReader = StoredProceduresManager.GetUserList(_language, nOrgUnitID, 0, "NORMAL", appVisible).CreateDataReader
      ' Cache lookup needs both the global data-cache switch and the caller's consent. The insert
      ' further down checks only isWithoutCache, so users can be cached even when the global
      ' switch is off.
      Dim putInCache As Boolean = GlobalParameterManager.DataCacheOnOff() AndAlso Not isWithoutCache
      While rdr.Read
         Dim nOrgUnitID_ As Integer = SafeReaders.GetValueAsInteger(rdr, "organisationalUnitID").GetValueOrDefault
         Dim cOrgUnitName As String = SafeReaders.GetValueAsString(rdr, "organisationalUnitName")
         Dim nUnitLevel As Integer = SafeReaders.GetValueAsInteger(rdr, "unitUserLevelID").GetValueOrDefault

         Dim hasVisibility As Boolean = False

         ' Visibility accumulates over the checks below. A logged user with ID 0 bypasses them
         ' all, because the gate further down admits every row when the ID is 0.
         If LoggedUser.ID > 0 Then
            hasVisibility = hasVisibility OrElse _authOrgUnits.IDExistsInTrees(nOrgUnitID_)
         End If

         ' AndAlso binds tighter than OrElse, so this reads as (view-sub-groups and row unit under
         ' own unit) or (root-folder viewing and row unit under the parent of own unit).
         If LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso IsSubOrgUnitOfViaProperty(nOrgUnitID_, LoggedUser.OrgUnit) OrElse
            LoggedUser.HasAuthorisation("UM_ORG_VIEWING_TO_ROOT_FOLDER_ALLOWED") AndAlso IsSubOrgUnitOfViaProperty(nOrgUnitID_, LoggedUser.OrgUnit.Parent) Then
            hasVisibility = True
         End If


         ' The show-all authorisation overrides every earlier result.
         If LoggedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") Then
            hasVisibility = True
         End If


         If LoggedUser.ID = 0 OrElse hasVisibility Then

            Dim nUserID As ULong = SafeReaders.GetValueAsUlongOrError(rdr, "userID")

            Dim appUser As AbsenceUser = Nothing

            If putInCache Then
               ' A cached user is used exactly as cached. None of the fields below are refreshed
               ' for it, and ueberspringtDenFehler has no effect on it.
               appUser = AbsenceUserManagerStatic.GetItem(nUserID)
            End If

            If appUser Is Nothing Then

               ' The user starts with an empty AuthorisationList and an org unit that holds only
               ' the row's ID and name. Authorisations and colours are filled in below.
               appUser = New AbsenceUser(nUserID,
                                SafeReaders.GetValueAsString(rdr, "surname"),
                                SafeReaders.GetValueAsString(rdr, "firstname"),
                                SafeReaders.GetValueAsString(rdr, "middlename"),
                                SafeReaders.GetValueAsString(rdr, "loginName"),
                                SafeReaders.GetValueAsString(rdr, "email"),
                                False,
                                New AuthorisationList,
                                New AbsenceOrganisationalUnit(nOrgUnitID_, cOrgUnitName),
                                nUnitLevel)


               appUser.Position = SafeReaders.GetValueAsString(rdr, "position")


               ' Any value other than "male" or "female", including an empty one, leaves Gender as
               ' the constructor set it.
               Select Case SafeReaders.GetValueAsString(rdr, "genderValue")
                  Case "male"
                     appUser.Gender = Gender.Male
                  Case "female"
                     appUser.Gender = Gender.Female
               End Select


               appUser.PersonalNumber = SafeReaders.GetValueAsString(rdr, "personalNumber")
               ' Missing dates fall back to 1900-01-01 for birthday and entry and to 2200-01-01
               ' for retirement, so an unset range stays open at both ends.
               appUser.Birthday = SafeReaders.GetValueAsDateTime(rdr, "birthday").GetValueOrDefault(New DateTime(1900, 1, 1))
               appUser.EntryDate = SafeReaders.GetValueAsDateTime(rdr, "entryDate").GetValueOrDefault(New DateTime(1900, 1, 1))
               appUser.RetirementDate = SafeReaders.GetValueAsDateTime(rdr, "retirementDate").GetValueOrDefault(New DateTime(2200, 1, 1))
               ' These ARGB integers are the fallbacks used by Color.FromArgb when the row has no
               ' colour.
               Dim nForeColor As Integer = SafeReaders.GetValueAsInteger(rdr, "foreColor").GetValueOrDefault(CInt(&HFF000000))
               Dim nBackColor As Integer = SafeReaders.GetValueAsInteger(rdr, "backColor").GetValueOrDefault(CInt(&HFFADD8E6))
               appUser.OrgUnit.ForeColor = Color.FromArgb(nForeColor)
               appUser.OrgUnit.BackColor = Color.FromArgb(nBackColor)
               ' Org-unit authorisations come from the org unit and level stored on the user just
               ' built. User authorisations are derived next from the same user object.
               appUser.OrgUnit.Authorisations = GetOrgUnitAuthorisation(appUser.OrgUnit, appUser.OrgUnitLevel, True, False)
               appUser.Authorisations = GetUserAuthorisation(appUser)
               appUser.DefaultVacationExpiryDate = GetDefaultVacationExpiryDate(appUser)
               appUser.DefaultAnnualLeave = GetDefaultAnnualLeave(appUser)
               appUser.Priority = SafeReaders.GetValueAsInteger(rdr, "priority").GetValueOrDefault
               appUser.WorkDays = GetUserWorkDays(appUser)
               appUser.HistDefinition = GetUserHistorischeDefinicion(appUser.ID)
               appUser.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(rdr, "userDefinedApproval", False)
               appUser.AppVisible = SafeReaders.GetValueAsBooleanOrDefault(rdr, "appVisible", True)
               appUser.Visible = SafeReaders.GetValueAsBooleanOrDefault(rdr, "visible", True)
               appUser.EntryApprovalCount = SafeReaders.GetValueAsInteger(rdr, "entryApprovalCount").GetValueOrDefault(1)
               appUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(rdr, "SubstitutionRequired").GetValueOrDefault
               appUser.Memo = SafeReaders.GetValueAsString(rdr, "memo")
               ' With a nonzero ueberspringtDenFehler the column is never read, and the number is
               ' fixed at 0.
               If ueberspringtDenFehler = 0 Then
                  appUser.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(rdr, "obligatorySubstitutes").GetValueOrDefault
               Else
                  appUser.ObligatorySubstitutionNumber = 0
               End If

               ' A missing hasLogin value gives False.
               appUser.IsActive = SafeReaders.GetValueAsBoolean(rdr, "hasLogin").GetValueOrDefault

               ' Both calls append to the same list, first with the flag True and then with False,
               ' so the attributes from both calls end up together.
               appUser.Attributes.AddRange(GetUserAttributes(appUser, True, False))
               appUser.Attributes.AddRange(GetUserAttributes(appUser, False, False))
               ' The region lookup uses its cache unless the caller asked for no cache.
               appUser.DefaultHolidayDateList = GetRegionOfUser(appUser, Not isWithoutCache)
               Dim putInDeputyCache As Boolean = False
               If putInCache Then
                  putInDeputyCache = True
               End If

               ' A missing defaultDeputyID becomes 0 before being passed to GetUserOrDefault. The
               ' deputy cache flag simply mirrors putInCache.
               appUser.DefaultDeputy = GetUserOrDefault(SafeReaders.GetValueAsUlong(rdr, "defaultDeputyID").GetValueOrDefault, False, putInDeputyCache)


               ' Deputies form a chain, and a null at any level stops reading the later ones. For
               ' example, deputy1 = 5, deputy2 = null, deputy3 = 9 sets only DefaultDeputy, and
               ' deputy3 is ignored.
               If SafeReaders.GetValueAsUlong(rdr, "defaultDeputyID").GetValueOrDefault > 0 Then
                  Dim DefaultDeputy2ID As ULong? = SafeReaders.GetValueAsUlong(rdr, "defaultDeputy2ID")
                  If Not DefaultDeputy2ID Is Nothing Then
                     appUser.DefaultDeputy2 = GetUser(DefaultDeputy2ID.Value, False, False, putInCache, False, False, 1)

                     Dim DefaultDeputy3ID As ULong? = SafeReaders.GetValueAsUlong(rdr, "defaultDeputy3ID")
                     If Not DefaultDeputy3ID Is Nothing Then
                        appUser.DefaultDeputy3 = GetUser(DefaultDeputy3ID.Value, False, False, putInCache, False, False, 1)

                        Dim DefaultDeputy4ID As ULong? = SafeReaders.GetValueAsUlong(rdr, "defaultDeputy4ID")
                        If Not DefaultDeputy4ID Is Nothing Then
                           appUser.DefaultDeputy4 = GetUser(DefaultDeputy4ID.Value, False, False, putInCache, False, False, 1)

                           Dim DefaultDeputy5ID As ULong? = SafeReaders.GetValueAsUlong(rdr, "defaultDeputy5ID")
                           If Not DefaultDeputy5ID Is Nothing Then
                              appUser.DefaultDeputy5 = GetUser(DefaultDeputy5ID.Value, False, False, putInCache, False, False, 1)
                           End If
                        End If

                     End If
                  End If
               End If

               appUser.IstHistorischeArbeitszeitAktiv = IstHistorischeArbeitszeitAktiv(appUser.ID)
               appUser.IstMaxArbeitsZeitAktiv = IstMaxArbeitsZeitAktiv(appUser.ID)

               appUser.IstUrlaubsTeilAbzugAktiv = SafeReaders.GetValueAsBoolean(rdr, "teilAbzug").GetValueOrDefault

               ' The user is cached whenever isWithoutCache is False, whatever the global cache
               ' switch says.
               If Not isWithoutCache Then
                  AbsenceUserManagerStatic.AddItem(appUser)
               End If
            End If

            ' A second visibility pass runs for every admitted row, whether the user was just
            ' built or came from the cache.
            Dim skipUser As Boolean = False

            'Wenn Org nicht gesehen werden darf
            If Not Me.MaySeeUsersInOrgUnit(New OrganisationalUnit(nOrgUnitID_, "placeholder")) Then
               skipUser = True
            End If

            'Falls kein nicht-anonymer RepraesentationsUser existiert, skippe ich alle anderen als mich
            If skipUser AndAlso LoggedUser.ID > 0 AndAlso _representedUser IsNot Nothing Then
               skipUser = False

               If _representedUser.ID > 0 Then
                  ' This case applies only when the row is in the represented user's own unit and
                  ' that user has neither show-all nor own-unit visibility.
                  If Not _representedUser.HasAuthorisation("UM_ORG_SHOW_ALL_ORG_ON") AndAlso nOrgUnitID_ = _representedUser.OrgUnit.ID AndAlso _
                     Not _representedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") Then
                     ' The two sub-group branches only keep the row. Unlike the earlier check,
                     ' they test the hierarchy through the database, against the logged user's
                     ' unit and then its parent.
                     If LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso IsSubOrgUnitOfViaDB(nOrgUnitID_, LoggedUser.OrgUnit) Then
                        'Mich darf immer jeder Reader r_e_a_d sehen
                     ElseIf LoggedUser.HasAuthorisation("UM_CAN_VIEW_SUB_GROUPS") AndAlso _
                        IsSubOrgUnitOfViaDB(nOrgUnitID_, GetOrganisationalUnitByID(GetParentOrganisationalUnitID(LoggedUser.OrgUnit.ID))) Then
                        'WIEDER NEUE LOGIK - ICH DARF SICH SELBER IN DEN UNTERGRUPPEN DER GRUPPE IN DER ICH LIEGE SEHEN
                     ElseIf Not _representedUser.HasAuthorisation("UM_OWN_ORGUNIT_VISIBLE") _
                              AndAlso Not _representedUser.OrgUnitLevel = User.LVL_LEADER _
                              AndAlso Not _representedUser.OrgUnitLevel = User.LVL_ASSISTANT Then
                        skipUser = True
                     End If
                  End If
               End If
            End If

            ' A skipped row still yields the logged user themselves. For example, a logged user
            ' with ID 42 in a hidden unit still gets their own entry.
            If skipUser Then
               If appUser.ID = LoggedUser.ID Then
                  result.Add(appUser)
               End If
            Else
               result.Add(appUser)
            End If
         End If

      End While

      rdr.Close()
      Return result
   End Function

   ''' <summary>
   ''' The org unit is passed as -1 and appVisible as 1. There is no visibility filtering and no
   ''' cache lookup or insert. Only rows with hasLogin set produce a user.
   ''' </summary>
   Public Function GetLoginUsers() As List(Of AbsenceUser)
      Dim result As New List(Of AbsenceUser)
      Dim nOrgUnitID As Integer = -1

      Dim rdr As DataTableReader = StoredProceduresManager.GetUserList(_language, nOrgUnitID, 0, "NORMAL", 1).CreateDataReader
      While rdr.Read
         If SafeReaders.GetValueAsBoolean(rdr, "hasLogin").GetValueOrDefault() Then
            Dim nOrgUnitID_ As Integer = SafeReaders.GetValueAsInteger(rdr, "organisationalUnitID").GetValueOrDefault
            Dim cOrgUnitName As String = SafeReaders.GetValueAsString(rdr, "organisationalUnitName")
            Dim nUnitLevel As Integer = SafeReaders.GetValueAsInteger(rdr, "unitUserLevelID").GetValueOrDefault

            ' Compared with GetUserList, these users get no historical definition, no deputies 2
            ' to 5, and no working-time or partial-deduction flags.
            Dim appUser As AbsenceUser = New AbsenceUser(SafeReaders.GetValueAsUlongOrError(rdr, "userID"),
                                       SafeReaders.GetValueAsString(rdr, "surname"),
                                       SafeReaders.GetValueAsString(rdr, "firstname"),
                                       SafeReaders.GetValueAsString(rdr, "middlename"),
                                       SafeReaders.GetValueAsString(rdr, "loginName"),
                                       SafeReaders.GetValueAsString(rdr, "email"),
                                       False,
                                       New AuthorisationList,
                                       New AbsenceOrganisationalUnit(nOrgUnitID_, cOrgUnitName),
                                       nUnitLevel)


            appUser.Position = SafeReaders.GetValueAsString(rdr, "position")


            Select Case SafeReaders.GetValueAsString(rdr, "genderValue")
               Case "male"
                  appUser.Gender = Gender.Male
               Case "female"
                  appUser.Gender = Gender.Female
            End Select


            appUser.PersonalNumber = SafeReaders.GetValueAsString(rdr, "personalNumber")
            appUser.Birthday = SafeReaders.GetValueAsDateTime(rdr, "birthday").GetValueOrDefault(New DateTime(1900, 1, 1))
            appUser.EntryDate = SafeReaders.GetValueAsDateTime(rdr, "entryDate").GetValueOrDefault(New DateTime(1900, 1, 1))
            appUser.RetirementDate = SafeReaders.GetValueAsDateTime(rdr, "retirementDate").GetValueOrDefault(New DateTime(2200, 1, 1))
            Dim nForeColor As Integer = SafeReaders.GetValueAsInteger(rdr, "foreColor").GetValueOrDefault(CInt(&HFF000000))
            Dim nBackColor As Integer = SafeReaders.GetValueAsInteger(rdr, "backColor").GetValueOrDefault(CInt(&HFFADD8E6))
            appUser.OrgUnit.ForeColor = Color.FromArgb(nForeColor)
            appUser.OrgUnit.BackColor = Color.FromArgb(nBackColor)
            appUser.OrgUnit.Authorisations = GetOrgUnitAuthorisation(appUser.OrgUnit, appUser.OrgUnitLevel, True, False)
            appUser.Authorisations = GetUserAuthorisation(appUser)
            appUser.DefaultVacationExpiryDate = GetDefaultVacationExpiryDate(appUser)
            appUser.DefaultAnnualLeave = GetDefaultAnnualLeave(appUser)
            appUser.Priority = SafeReaders.GetValueAsInteger(rdr, "priority").GetValueOrDefault
            appUser.WorkDays = GetUserWorkDays(appUser)
            appUser.UserDefinedApproval = SafeReaders.GetValueAsBooleanOrDefault(rdr, "userDefinedApproval", False)
            appUser.AppVisible = SafeReaders.GetValueAsBooleanOrDefault(rdr, "appVisible", True)
            appUser.Visible = SafeReaders.GetValueAsBooleanOrDefault(rdr, "visible", True)
            appUser.EntryApprovalCount = SafeReaders.GetValueAsInteger(rdr, "entryApprovalCount").GetValueOrDefault(1)
            appUser.SubstitutionRequired = SafeReaders.GetValueAsBoolean(rdr, "SubstitutionRequired").GetValueOrDefault
            appUser.Memo = SafeReaders.GetValueAsString(rdr, "memo")
            ' Unlike GetUserList, the obligatorySubstitutes column is always read here.
            appUser.ObligatorySubstitutionNumber = SafeReaders.GetValueAsInteger(rdr, "obligatorySubstitutes").GetValueOrDefault

            ' The hasLogin filter above already guarantees a login, so IsActive is True.
            appUser.IsActive = True

            appUser.Attributes.AddRange(GetUserAttributes(appUser, True, False))
            appUser.Attributes.AddRange(GetUserAttributes(appUser, False, False))
            ' The region lookup always uses its cache here.
            appUser.DefaultHolidayDateList = GetRegionOfUser(appUser, True)
            ' The deputy lookup never uses the cache here.
            appUser.DefaultDeputy = GetUserOrDefault(SafeReaders.GetValueAsUlong(rdr, "defaultDeputyID").GetValueOrDefault, False, False)


            result.Add(appUser)
         End If

      End While

      rdr.Close()
      Return result
   End Function
   ''' <summary>
   ''' Only SQL Server is supported. Oracle and every other engine throw NotImplementedException
   ''' before any query runs.
   ''' </summary>
   Public Function GetLoginUsersLight() As List(Of Evrolor.Zeiterfassung.Data.User)
      Dim result As New List(Of Evrolor.Zeiterfassung.Data.User)

      Dim SQLCommand As String = String.Empty
      Select Case _connection.Engine
         Case Is = DbEngine.Oracle
            Throw New NotImplementedException
         Case Is = DbEngine.MSSql
            ' The query keeps users with a non-empty NT SID or password who are app-visible and
            ' visible, whose entry date is before now, and whose retirement date is in the future
            ' or before 1900-01-02, a value treated as unset. Rows are sorted by first name. The
            ' CAST lets LEN work on text-typed columns.
            SQLCommand = "Select userID , surname, firstname, appVisible, visible, loginName, loginPassword, ntsid, entryDate, retirementDate FROM [User]                   " & vbCrLf & _
                        "                        WHERE (LEN(CAST(ntsid As nvarchar(4000))) > 0 Or LEN(CAST(loginPassword As nvarchar(4000))) > 0) " & vbCrLf & _
                        "                        And appVisible = 1 And visible = 1 AND entryDate <GETDATE() AND (retirementDate > GETDATE() OR retirementDate < '1900-1-2') " & vbCrLf & _
                        "                        ORDER BY firstname ASC"
         Case Else
            Throw New NotImplementedException
      End Select
      Dim rdr As DataTableReader = _connection.ThreadSafeQueryCommand(SQLCommand, True).CreateDataReader

      While rdr.Read

         Dim appUser As New Evrolor.Zeiterfassung.Data.User(SafeReaders.GetValueAsUlongOrError(rdr, "userID"),
                               SafeReaders.GetValueAsString(rdr, "surname"),
                               SafeReaders.GetValueAsString(rdr, "firstname"))
         appUser.LoginName = SafeReaders.GetValueAsString(rdr, "loginName")
         appUser.EntryDate = SafeReaders.GetValueAsDateTime(rdr, "entryDate").GetValueOrDefault(New Date(1900, 1, 1))
         appUser.RetirementDate = SafeReaders.GetValueAsDateTime(rdr, "retirementDate").GetValueOrDefault(New Date(2200, 1, 1))
         ' This mirrors the query's sentinel rule. A stored retirement date of 1900-01-01 becomes
         ' 2200-01-02, one day later than the 2200-01-01 used for a null date.
         If appUser.RetirementDate < New Date(1900, 1, 2) Then
            appUser.RetirementDate = New Date(2200, 1, 2)
         End If

         ' The query returns only rows with appVisible and visible equal to 1, so these flags come
         ' out False for the rows it returns.
         appUser.IsHidden = Not SafeReaders.GetValueAsBooleanOrDefault(rdr, "appVisible", True)
         appUser.IsDeleted = Not SafeReaders.GetValueAsBooleanOrDefault(rdr, "visible", True)
         ' Every returned row has an NT SID or password, so each user is marked active.
         appUser.IsActive = True

         result.Add(appUser)

      End While

      rdr.Close()
      Return result
   End Function

#End Region

End Class
