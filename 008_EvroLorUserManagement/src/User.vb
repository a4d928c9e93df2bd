' Models a user with identity, login, contact and employment data, together with the
' membership-kind and gender enumerations and a list of users that signals changes. A User holds
' its own AuthorisationList and an OrganisationalUnit whose authorisations it inherits.
' HasAuthorisation grants any right to an authenticated user with ID 0, and otherwise checks
' personal rights before unit rights. The date setters clamp their input: 1900-01-01 is the
' earliest stored entry or birth date, and 2200-01-01 stands for no retirement. Age, Jubilee,
' EntryDateString and CheckEmployment all read those clamped fields. UserList raises Changed from
' its own Add, Remove and RemoveAt, and finds users by ID together with their UnitUserType.
Imports System.Collections.Generic

Namespace EvroLor.UserManagement

    Public Enum Gender As Integer
        unknown = 0
        male = 1
        female = 2
    End Enum

    ''' <summary>
    ''' Kind of a user's membership in a unit; the stored kinds are NORMAL, CONTROL, ALIAS and
    ''' ONLY_PRIORITY. The other names are the spellings callers use for these same kinds and share
    ''' their values: a leader's own membership is Normal (LEADER, MainUnit), a membership held
    ''' over another unit is Control (DEPUTY_LEADER, Substitute, SubUnit). Only
    ''' NEGATIVE_ASSIGNMENT and Unknown (a stored kind not recognised) are values of their own.
    ''' </summary>
    Public Enum UnitUserType As Integer
        Unknown = -1
        Normal = 0
        Control = 1
        UAlias = 2
        OnlyPriorityInfo = 3
        NEGATIVE_ASSIGNMENT = 4

        ''' <summary>
        ''' These names share values with the stored kinds, so testing a UserType against LEADER is
        ''' the same test as against Normal, and ToString on such a value may print any of the names
        ''' that share it.
        ''' </summary>
        [Alias] = UAlias
        Alias1 = UAlias
        ONLY_PRIORITY = OnlyPriorityInfo
        Priority = OnlyPriorityInfo
        LEADER = Normal
        MainUnit = Normal
        DEPUTY_LEADER = Control
        Substitute = Control
        SubUnit = Control
    End Enum

    ''' <summary>
    ''' A serializable class, so when a User is serialized, the objects its fields point to are
    ''' written with it, including the deputy Users.
    ''' </summary>
    <Serializable()> _
    Public Class User

        ''' <summary>
        ''' These are the values of OrgUnitLevel. OrgUnitLevelString names only ASSISTANT and
        ''' LEADER, and shows every other value, VIRTUAL included, as Standard.
        ''' </summary>
        Public Const LVL_VIRTUAL As Integer = -1
        Public Const LVL_STANDARD As Integer = 0
        Public Const LVL_ASSISTANT As Integer = 1
        Public Const LVL_LEADER As Integer = 2

        'Eigenschaften
        Protected _id As ULong
        Protected _surname As String
        ''' <summary>
        ''' Stored apart from _defaultDeputy: neither property's setter touches the other, so
        ''' callers must keep the ID and the object consistent.
        ''' </summary>
        Protected _defaultDeputyID As ULong
        Protected _firstname As String
        Protected _middleName As String
        Protected _email As String
        Protected _position As String
        Protected _loginName As String
        Protected _loginPassword As String
        ''' <summary>
        ''' Kept apart from _loginPassword; setting one does not update the other.
        ''' </summary>
        Protected _hasPassword As Boolean = False
        Protected _ntsid As String = String.Empty
        Protected _gender As Gender = Gender.unknown
        Protected _organisationalUnit As OrganisationalUnit
        Protected _organisationalUnitLevel As Integer
        Protected _priority As Integer = 0
        ''' <summary>
        ''' The default Normal matches the default uType of the UserList lookups, so a user whose
        ''' type was never set is found without passing a type.
        ''' </summary>
        Protected _userType As UnitUserType = UnitUserType.Normal
        Protected _birthday As Date
        ''' <summary>
        ''' 1900-01-01 is the value EntryDateString shows as "-", Jubilee treats as zero years, and
        ''' the EntryDate setter clamps earlier dates to.
        ''' </summary>
        Protected _entryDate As Date = New Date(1900, 1, 1)
        ''' <summary>
        ''' Starts as 2200-01-01, the same "no retirement" value the setter uses, so until
        ''' RetirementDate is assigned CheckEmployment stays open-ended.
        ''' </summary>
        Protected _retirementDate As Date = New Date(2200, 1, 1)
        Protected _authorisations As AuthorisationList
        Protected _authenticated As Boolean
        ''' <summary>
        ''' Created up front, and the Attributes setter replaces Nothing with a new list, so that
        ''' path never leaves the field empty.
        ''' </summary>
        Protected _attributes As UserAttributeList = New UserAttributeList
        Protected _appVisible As Boolean = True
        Protected _visible As Boolean = True

        'Ersatzpeson für sprunghafte Erreichbarkeit
        Protected _defaultDeputy As User
        Protected _defaultDeputy2 As User = Nothing
        Protected _defaultDeputy3 As User = Nothing
        Protected _defaultDeputy4 As User = Nothing
        Protected _defaultDeputy5 As User = Nothing

        'Stellvertretergruppe OType
        Protected _stellvertreterGruppe As ULong?

        ''' <summary>
        ''' No code here links these substitution values to each other or to the deputy slots; they
        ''' are plain stored values.
        ''' </summary>
        Private _substitutionRequired As Boolean
        Private _obligatorySubstitutionNumber As Integer
        ''' <summary>
        ''' Starts as an empty string, whereas _position and _personalNumber have no initialiser and
        ''' start as Nothing.
        ''' </summary>
        Private _memo As String = String.Empty
        Private _exchangeSyncOwnInPublic As Boolean
        Private _exchangeSyncOwnInPersonal As Boolean
        Private _exchangeSyncMembersInPersonal As Boolean

        ''' <summary>
        ''' Starts False while _visible and _appVisible start True, so a new user is visible but
        ''' inactive until IsActive is set.
        ''' </summary>
        Protected _isActive As Boolean = False
        Private _personalNumber As String

        ''' <summary>
        ''' Each constructor fills the fields it does not take with the same defaults: empty name,
        ''' login and email strings, an empty NTSID, unknown gender and a 1900-01-01 birthday.
        ''' EntryDate, RetirementDate, Priority, UserType and the flags come from the field
        ''' initialisers instead.
        ''' </summary>
        Public Sub New()
            _id = 0
            _surname = String.Empty
            _firstname = String.Empty
            _middleName = String.Empty
            _loginName = String.Empty
            _email = String.Empty
            _authenticated = False
            _authorisations = New AuthorisationList()
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = String.Empty
            _loginName = String.Empty
            _email = String.Empty
            _authenticated = False
            _authorisations = New AuthorisationList()
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String, ByVal middleName As String)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = middleName
            _loginName = String.Empty
            _email = String.Empty
            _authenticated = False
            _authorisations = New AuthorisationList()
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        ''' <summary>
        ''' This overload and the next both take five arguments and differ only in the type of the
        ''' fifth. A String fifth argument sets MiddleName and Email; a Boolean one takes the fourth
        ''' argument as LoginName and sets Authenticated.
        ''' </summary>
        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String, ByVal middleName As String, ByVal email As String)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = middleName
            _loginName = String.Empty
            _email = email
            _authenticated = False
            _authorisations = New AuthorisationList()
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String, ByVal loginName As String, ByVal authenticated As Boolean)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = String.Empty
            _loginName = loginName
            _email = String.Empty
            _authenticated = authenticated
            _authorisations = New AuthorisationList()
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String, ByVal loginName As String, ByVal authenticated As Boolean, ByVal authorisations As AuthorisationList)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = String.Empty
            _loginName = loginName
            _email = String.Empty
            _authenticated = authenticated
            _authorisations = authorisations
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String, ByVal middleName As String, ByVal loginName As String, ByVal email As String, ByVal authenticated As Boolean)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = middleName
            _loginName = loginName
            _email = email
            _authenticated = authenticated
            _authorisations = New AuthorisationList()
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String, ByVal middleName As String, ByVal loginName As String, ByVal email As String, ByVal authenticated As Boolean, ByVal authorisations As AuthorisationList)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = middleName
            _loginName = loginName
            _email = email
            _authenticated = authenticated
            _authorisations = authorisations
            _organisationalUnit = New OrganisationalUnit()
            _organisationalUnitLevel = LVL_STANDARD
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        ''' <summary>
        ''' This is the only overload that takes the unit and the level. HasUnitAuthorisation reads
        ''' orgUnit.Authorisations, so pass a unit rather than Nothing.
        ''' </summary>
        Public Sub New(ByVal id As ULong, ByVal surname As String, ByVal firstname As String, ByVal middleName As String, ByVal loginName As String, ByVal email As String, ByVal authenticated As Boolean, ByVal authorisations As AuthorisationList, ByVal orgUnit As OrganisationalUnit, ByVal orgUnitLevel As Integer)
            _id = id
            _surname = surname
            _firstname = firstname
            _middleName = middleName
            _loginName = loginName
            _email = email
            _authenticated = authenticated
            _authorisations = authorisations
            _organisationalUnit = orgUnit
            _organisationalUnitLevel = orgUnitLevel
            _ntsid = String.Empty
            _gender = Gender.unknown
            _birthday = New Date(1900, 1, 1)
        End Sub

        ''' <summary>
        ''' With ID 7, first name F and surname S, this gives "ID: 7 Name: F S"; the middle name is
        ''' not included.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("ID: {0} Name: {1} {2}", Me.ID, Me.FirstName, Me.SurName)
        End Function

        ''' <summary>
        ''' Looks only in the user's personal list; rights inherited from the unit are checked by
        ''' HasUnitAuthorisation.
        ''' </summary>
        Public Function HasOwnAuthorisation(ByVal authorisationID As String) As Boolean
            If _authorisations.AuthorisationExists(authorisationID) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function HasUnitAuthorisation(ByVal authorisationID As String) As Boolean
            If _organisationalUnit.Authorisations.AuthorisationExists(authorisationID) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' The checks run in order and stop at the first that passes: the ID-0 case grants any
        ''' authorisationID without looking at either list, then personal rights, then rights of
        ''' OrgUnit.
        ''' </summary>
        Public Function HasAuthorisation(ByVal authorisationID As String) As Boolean
            If _id = 0 And _authenticated Then    'Wenn nicht gegen OType authentifiziert, dann ID=0
                Return True
            ElseIf Me.HasOwnAuthorisation(authorisationID) Then
                Return True        'Persönliche Rechte
            ElseIf Me.HasUnitAuthorisation(authorisationID) Then
                Return True 'Geerbte Org. Rechte 
            Else
                Return False       'Alle anderen
            End If
        End Function

        ''' <summary>
        ''' Both bounds are inclusive and the comparison includes the time of day. With
        ''' RetirementDate left at 2200-01-01, every testDate from EntryDate onward counts as
        ''' employed. A testDate at 10:00 on the retirement day is already past a midnight
        ''' RetirementDate and returns False.
        ''' </summary>
        Public Function CheckEmployment(ByVal testDate As Date) As Boolean
            If testDate >= Me.EntryDate And testDate <= Me.RetirementDate Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Falls back to whichever part is not blank. With surname S and first name F, surnameFirst
        ''' gives "S, F" and otherwise "F S". If both are blank, SurName is returned as it is. The
        ''' middle name is never used.
        ''' </summary>
        Public Function GetFormattedName(ByVal surnameFirst As Boolean) As String
            If String.IsNullOrWhiteSpace(Me.FirstName) Then
                Return Me.SurName
            ElseIf String.IsNullOrWhiteSpace(Me.SurName) Then
                Return Me.FirstName
            ElseIf surnameFirst Then
                Return Me.SurName & ", " & Me.FirstName
            Else
                Return Me.FirstName & " " & Me.SurName
            End If
        End Function

        Public Property ID() As ULong
            Get
                Return _id
            End Get
            Set(ByVal value As ULong)
                _id = value
            End Set
        End Property

        Public Property SurName() As String
            Get
                Return _surname
            End Get
            Set(ByVal value As String)
                _surname = value
            End Set
        End Property

        Public Property DefaultDeputyID() As ULong
            Get
                Return _defaultDeputyID
            End Get
            Set(ByVal value As ULong)
                _defaultDeputyID = value
            End Set
        End Property

        Public Property ExchangeSyncOwnInPublic() As Boolean
            Get
                Return _exchangeSyncOwnInPublic
            End Get
            Set(ByVal value As Boolean)
                _exchangeSyncOwnInPublic = value
            End Set
        End Property

        Public Property ExchangeSyncOwnInPersonal() As Boolean
            Get
                Return _exchangeSyncOwnInPersonal
            End Get
            Set(ByVal value As Boolean)
                _exchangeSyncOwnInPersonal = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable, so "no group" (Nothing) stays distinct from the value 0.
        ''' </summary>
        Public Property StellvertreterGruppe() As ULong?
            Get
                Return _stellvertreterGruppe
            End Get
            Set(ByVal value As ULong?)
                _stellvertreterGruppe = value
            End Set
        End Property

        Public Property ExchangeSyncMembersInPersonal() As Boolean
            Get
                Return _exchangeSyncMembersInPersonal
            End Get
            Set(ByVal value As Boolean)
                _exchangeSyncMembersInPersonal = value
            End Set
        End Property

        Public Property FirstName() As String
            Get
                Return _firstname
            End Get
            Set(ByVal value As String)
                _firstname = value
            End Set
        End Property

        Public Property MiddleName() As String
            Get
                Return _middleName
            End Get
            Set(ByVal value As String)
                _middleName = value
            End Set
        End Property

        Public Property LoginName() As String
            Get
                Return _loginName
            End Get
            Set(ByVal value As String)
                _loginName = value
            End Set
        End Property

        Public Property LoginPassword() As String
            Get
                Return _loginPassword
            End Get
            Set(ByVal value As String)
                _loginPassword = value
            End Set
        End Property

        Public Property HasPassword() As Boolean
            Get
                Return _hasPassword
            End Get
            Set(ByVal value As Boolean)
                _hasPassword = value
            End Set
        End Property

        Public Property NTSID() As String
            Get
                Return _ntsid
            End Get
            Set(ByVal value As String)
                _ntsid = value
            End Set
        End Property

        Public Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
            Set(ByVal value As Boolean)
                _isActive = value
            End Set
        End Property

        Public Property Gender() As Gender
            Get
                Return _gender
            End Get
            Set(ByVal value As Gender)
                _gender = value
            End Set
        End Property

        ''' <summary>
        ''' A stored literal "null", in any letter case, marks a missing address; the getter hides
        ''' it as an empty string.
        ''' </summary>
        Public Property Email() As String
            Get
                If _email.ToLower = "null" Then
                    Return ""
                Else
                    Return _email
                End If
            End Get
            Set(ByVal value As String)
                _email = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the raw field, "null" marker included, so saving writes back exactly what was
        ''' loaded.
        ''' </summary>
        Public ReadOnly Property GetEmailForSave() As String
            Get
                Return _email
            End Get
        End Property

        ''' <summary>
        ''' True only for the "null" marker; an empty string gives False.
        ''' </summary>
        Public ReadOnly Property EmailIstLeer() As Boolean
            Get
                If _email.ToLower = "null" Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Property Position() As String
            Get
                Return _position
            End Get
            Set(ByVal value As String)
                _position = value
            End Set
        End Property

        Public Property Authenticated() As Boolean
            Get
                Return _authenticated
            End Get
            Set(ByVal value As Boolean)
                _authenticated = value
            End Set
        End Property

        Public Property AppVisible() As Boolean
            Get
                Return _appVisible
            End Get
            Set(ByVal value As Boolean)
                _appVisible = value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
            End Set
        End Property

        Public Property Authorisations() As AuthorisationList
            Get
                Return _authorisations
            End Get
            Set(ByVal value As AuthorisationList)
                _authorisations = value
            End Set
        End Property

        Public Property OrgUnit() As OrganisationalUnit
            Get
                Return _organisationalUnit
            End Get
            Set(ByVal value As OrganisationalUnit)
                _organisationalUnit = value
            End Set
        End Property

        Public Property OrgUnitLevel() As Integer
            Get
                Return _organisationalUnitLevel
            End Get
            Set(ByVal value As Integer)
                _organisationalUnitLevel = value
            End Set
        End Property

        Public ReadOnly Property OrgUnitLevelString() As String
            Get
                ' Resource strings are looked up on every read, so the text follows the resource
                ' culture in effect at that moment.
                Select Case _organisationalUnitLevel
                    Case LVL_ASSISTANT
                        Return My.Resources.Resources.WORD_Assistant
                    Case LVL_LEADER
                        Return My.Resources.Resources.WORD_Leader
                    Case Else
                        Return My.Resources.Resources.WORD_Standard
                End Select
            End Get
        End Property

        Public Property Birthday() As Date
            Get
                Return _birthday
            End Get
            Set(ByVal value As Date)
                ' Any earlier date is raised to 1900-01-01, so assigning the default Date stores
                ' the same value the constructors use.
                If value < New Date(1900, 1, 1) Then value = New Date(1900, 1, 1)
                _birthday = value
            End Set
        End Property

        Public Property EntryDate() As Date
            Get
                Return _entryDate
            End Get
            Set(ByVal value As Date)
                ' Assigning the default Date yields 1900-01-01, which EntryDateString and Jubilee
                ' then treat as having no entry date.
                If value < New Date(1900, 1, 1) Then value = New Date(1900, 1, 1)
                _entryDate = value
            End Set
        End Property

        Public ReadOnly Property EntryDateString() As String
            Get
                ' Only an exact midnight 1900-01-01 matches; any time of day on that date is
                ' formatted as a normal date.
                If _entryDate = New Date(1900, 1, 1) Then
                    Return "-"
                Else
                    Return _entryDate.ToShortDateString
                End If
            End Get
        End Property

        Public Property RetirementDate() As Date
            Get
                Return _retirementDate
            End Get
            Set(ByVal value As Date)
                ' The test uses <=, so 1900-01-01 itself, and the default Date as well, become
                ' 2200-01-01 and make CheckEmployment open-ended.
                If value <= New Date(1900, 1, 1) Then value = New Date(2200, 1, 1)
                _retirementDate = value
            End Set
        End Property

        Public Property Priority() As Integer
            Get
                Return _priority
            End Get
            Set(ByVal value As Integer)
                _priority = value
            End Set
        End Property

        Public Property UserType() As UnitUserType
            Get
                Return _userType
            End Get
            Set(ByVal value As UnitUserType)
                _userType = value
            End Set
        End Property

        Public Property Attributes() As UserAttributeList
            Get
                Return _attributes
            End Get
            Set(ByVal value As UserAttributeList)
                ' Replacing Nothing with an empty list lets callers iterate Attributes without a
                ' null check after any assignment.
                If value Is Nothing Then
                    _attributes = New UserAttributeList
                Else
                    _attributes = value
                End If
            End Set
        End Property

        Public Property PersonalNumber() As String
            Get
                Return _personalNumber
            End Get
            Set(ByVal value As String)
                _personalNumber = value
            End Set
        End Property

        Public ReadOnly Property ZodiacSign As String
            Get
                Dim day As Integer = _birthday.Day
                Dim month As Integer = _birthday.Month
                ' Only the day and month are kept, so the time of day is dropped and every
                ' birthday is compared inside the year 2000. Because 2000 is a leap year, a 29
                ' February birthday still builds a valid date.
                Dim checkDate As Date = New Date(2000, month, day)

                ' The ranges are inclusive and the first match wins. Cancer is tested before Leo,
                ' so 22 June to 22 July give Cancer and Leo in effect covers 23 July to 22 August.
                If (checkDate >= New Date(2000, 3, 21) AndAlso checkDate <= New Date(2000, 4, 20)) Then
                    Return My.Resources.Resources.WORD_Aries
                ElseIf (checkDate >= New Date(2000, 4, 21) AndAlso checkDate <= New Date(2000, 5, 20)) Then
                    Return My.Resources.Resources.WORD_Taurus
                ElseIf (checkDate >= New Date(2000, 5, 21) AndAlso checkDate <= New Date(2000, 6, 21)) Then
                    Return My.Resources.Resources.WORD_Gemini
                ElseIf (checkDate >= New Date(2000, 6, 22) AndAlso checkDate <= New Date(2000, 7, 22)) Then
                    Return My.Resources.Resources.WORD_Cancer
                ElseIf (checkDate >= New Date(2000, 6, 23) AndAlso checkDate <= New Date(2000, 8, 22)) Then
                    Return My.Resources.Resources.WORD_Leo
                ElseIf (checkDate >= New Date(2000, 8, 23) AndAlso checkDate <= New Date(2000, 9, 23)) Then
                    Return My.Resources.Resources.WORD_Virgo
                ElseIf (checkDate >= New Date(2000, 9, 24) AndAlso checkDate <= New Date(2000, 10, 23)) Then
                    Return My.Resources.Resources.WORD_Libra
                ElseIf (checkDate >= New Date(2000, 10, 24) AndAlso checkDate <= New Date(2000, 11, 22)) Then
                    Return My.Resources.Resources.WORD_Scorpio
                ElseIf (checkDate >= New Date(2000, 11, 23) AndAlso checkDate <= New Date(2000, 12, 21)) Then
                    Return My.Resources.Resources.WORD_Sagittarius
                ElseIf (checkDate >= New Date(1999, 12, 22) AndAlso checkDate <= New Date(2000, 1, 20)) Then
                    Return My.Resources.Resources.WORD_Capricornus
                ElseIf (checkDate >= New Date(2000, 12, 22) AndAlso checkDate <= New Date(2001, 1, 20)) Then
                    Return My.Resources.Resources.WORD_Capricornus
                ElseIf (checkDate >= New Date(2000, 1, 21) AndAlso checkDate <= New Date(2000, 2, 18)) Then
                    Return My.Resources.Resources.WORD_Aquarius
                ElseIf (checkDate >= New Date(2000, 2, 19) AndAlso checkDate <= New Date(2000, 3, 20)) Then
                    Return My.Resources.Resources.WORD_Pisces
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property Age() As Integer
            Get
                ' The plain year difference is reduced by one while this year's birthday is still
                ' ahead. For a birthday on 15 June read on 1 March, the difference n becomes n-1.
                ' AddYears turns 29 February into 28 February in non-leap years, so such birthdays
                ' count as reached on the 28th.
                Dim iage As Integer = Date.Today.Year - _birthday.Year
                If (_birthday.AddYears(iage) > Date.Today) Then iage -= 1
                Return iage
            End Get
        End Property

        ''' <summary>
        ''' Counts calendar years only, without checking whether the anniversary has passed: an
        ''' entry in December read in January of the next year already gives 1.
        ''' </summary>
        Public ReadOnly Property Jubilee() As Integer
            Get
                If EntryDate = New Date(1900, 1, 1) Then Return 0
                Return Date.Today.Year - EntryDate.Year
            End Get
        End Property

        Public ReadOnly Property JubileeDate() As Date
            Get
                ' Gives this year's anniversary of the entry, which may lie before or after today.
                ' For the unset entry 1900-01-01 it gives 1 January of the current year.
                Return EntryDate.AddYears(Date.Today.Year - EntryDate.Year)
            End Get
        End Property

        Public ReadOnly Property WeekDay() As String
            Get
                ' The name of the weekday of the birth date, formatted with "dddd" in the current
                ' culture.
                Return _birthday.ToString("dddd")
            End Get
        End Property


        ''' <summary>
        ''' The five deputy slots are independent references; nothing here orders them, fills gaps
        ''' or keeps them apart from DefaultDeputyID.
        ''' </summary>
        Public Property DefaultDeputy() As User
            Get
                Return _defaultDeputy
            End Get
            Set(value As User)
                _defaultDeputy = value
            End Set
        End Property

        Public Property DefaultDeputy2() As User
            Get
                Return _defaultDeputy2
            End Get
            Set(value As User)
                _defaultDeputy2 = value
            End Set
        End Property

        Public Property DefaultDeputy3() As User
            Get
                Return _defaultDeputy3
            End Get
            Set(value As User)
                _defaultDeputy3 = value
            End Set
        End Property

        Public Property DefaultDeputy4() As User
            Get
                Return _defaultDeputy4
            End Get
            Set(value As User)
                _defaultDeputy4 = value
            End Set
        End Property

        Public Property DefaultDeputy5() As User
            Get
                Return _defaultDeputy5
            End Get
            Set(value As User)
                _defaultDeputy5 = value
            End Set
        End Property

        Public Property SubstitutionRequired() As Boolean
            Get
                Return _substitutionRequired
            End Get
            Set(value As Boolean)
                _substitutionRequired = value
            End Set
        End Property

        Public Property ObligatorySubstitutionNumber() As Integer
            Get
                Return _obligatorySubstitutionNumber
            End Get
            Set(value As Integer)
                _obligatorySubstitutionNumber = value
            End Set
        End Property

        Public Property Memo() As String
            Get
                Return _memo
            End Get
            Set(value As String)
                _memo = value
            End Set
        End Property

        ''' <summary>
        ''' Joins the names without blank checks, so a missing first name leaves a leading space.
        ''' GetFormattedName handles blanks instead.
        ''' </summary>
        Public ReadOnly Property UserFullName() As String
            Get
                Return FirstName & " " & SurName
            End Get
        End Property

        Public ReadOnly Property UserFullName2() As String
            Get
                Return SurName & " " & FirstName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A list of users that raises Changed when items are added or removed through its own Add,
    ''' Remove and RemoveAt. A user can appear more than once with different UserTypes.
    ''' </summary>
    <Serializable()> _
    Public Class UserList
        Inherits List(Of User)

        Public Sub New()
            'Do nothing
        End Sub

        ''' <summary>
        ''' Carries no arguments, so subscribers must re-read the list to learn what changed.
        ''' </summary>
        Public Delegate Sub ChangedEventHandler()
        Public Event Changed As ChangedEventHandler

        ''' <summary>
        ''' A match needs both the ID and the type. Because uType defaults to Normal, a user held
        ''' only as Control (Substitute) is not found unless that type is passed.
        ''' </summary>
        Public Overloads Function IDExists(ByVal id As ULong, Optional ByVal uType As UnitUserType = UnitUserType.Normal) As Boolean
            For Each item As User In Me
                If item.ID = id AndAlso item.UserType = uType Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The ID, OrgUnit.ID and the type must all match, which tells apart one user's memberships
        ''' in different units.
        ''' </summary>
        Public Overloads Function IDWithOrgUnitExists(ByVal id As ULong, ByVal orgUnitID As Integer, Optional ByVal uType As UnitUserType = UnitUserType.Normal) As Boolean
            For Each item As User In Me
                If item.ID = id AndAlso item.OrgUnit.ID = orgUnitID AndAlso item.UserType = uType Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Overloads hides the base method rather than overriding it. Calls made through a List(Of
        ''' User) reference, as well as AddRange, Insert and Clear, change the list without raising
        ''' Changed.
        ''' </summary>
        Public Overloads Sub Add(ByVal item As User)
            MyBase.Add(item)
            RaiseEvent Changed()
        End Sub

        Public Overloads Sub Remove(ByVal item As User)
            ' The base Remove's result is ignored, so Changed fires even when the item was not in
            ' the list.
            MyBase.Remove(item)
            RaiseEvent Changed()
        End Sub

        Public Overloads Sub RemoveAt(ByVal index As Integer)
            ' An index out of range makes the base RemoveAt throw, and in that case Changed is not
            ' raised.
            MyBase.RemoveAt(index)
            RaiseEvent Changed()
        End Sub


    End Class
End Namespace
