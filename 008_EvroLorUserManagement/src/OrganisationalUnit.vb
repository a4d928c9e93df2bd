Namespace EvroLor.UserManagement

    ''' <summary>
    ''' One unit of the organisation tree. OrganisationalUnits holds the loaded children, Parent
    ''' the unit above (Nothing until it is loaded). A bare unit built from an ID and a name, as
    ''' the callers do while climbing the tree, has no children, an empty right list and the
    ''' default colours and limits.
    ''' </summary>
    <Serializable()> _
    Public Class OrganisationalUnit

        Protected _id As Integer
        Protected _name As String
        Protected _parent As OrganisationalUnit = Nothing
        Protected _organisationalUnits As OrganisationalUnitList = New OrganisationalUnitList
        Protected _authorisations As AuthorisationList = New AuthorisationList
        Protected _exchangeCalendar As String = String.Empty
        ''' <summary>
        ''' Same colours the unit loaders use when the database holds none.
        ''' </summary>
        Protected _foreColor As Color = Color.Black
        Protected _backColor As Color = Color.LightBlue
        ''' <summary>
        ''' 0 head counts and the extreme overtime bounds stand for "no limit", as the loaders
        ''' store them for null columns.
        ''' </summary>
        Protected _minPresentPersons As Integer = 0
        Protected _maxAbsentPersons As Integer = 0
        Protected _minAllowedOvertimeMinutes As Integer = Integer.MinValue
        Protected _maxAllowedOvertimeMinutes As Integer = Integer.MaxValue

        Public Sub New()
            _id = 0
            _name = String.Empty
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            _id = id
            _name = name
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("ID: {0} Name: {1}", Me.ID, Me.Name)
        End Function

        ''' <summary>
        ''' A copy of this unit that shares its parent, its children and its right list; a list or
        ''' colour set on the copy leaves this unit as it is.
        ''' </summary>
        Public Function ShallowClone() As OrganisationalUnit
            Return CType(Me.MemberwiseClone(), OrganisationalUnit)
        End Function

        ''' <summary>
        ''' Names from the topmost loaded ancestor down to this unit, joined by " / ". Ancestors with
        ''' a negative ID (the virtual root above the tree) are left out; a unit without a loaded
        ''' Parent gives its own name only.
        ''' </summary>
        Public Function GetFullOrgUnitPath() As String
            Dim path As String = Me.Name
            Dim current As OrganisationalUnit = Me.Parent
            While current IsNot Nothing AndAlso current.ID >= 0
                path = current.Name & " / " & path
                current = current.Parent
            End While
            Return path
        End Function

        Public Property ID() As Integer
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                _id = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public Property Parent() As OrganisationalUnit
            Get
                Return _parent
            End Get
            Set(ByVal value As OrganisationalUnit)
                _parent = value
            End Set
        End Property

        Public Property OrganisationalUnits() As OrganisationalUnitList
            Get
                Return _organisationalUnits
            End Get
            Set(ByVal value As OrganisationalUnitList)
                _organisationalUnits = value
            End Set
        End Property

        ''' <summary>
        ''' Rights the unit grants its members; User.HasUnitAuthorisation reads this list, so it
        ''' must not be set to Nothing.
        ''' </summary>
        Public Property Authorisations() As AuthorisationList
            Get
                Return _authorisations
            End Get
            Set(ByVal value As AuthorisationList)
                _authorisations = value
            End Set
        End Property

        Public Property ExchangeCalendar() As String
            Get
                Return _exchangeCalendar
            End Get
            Set(ByVal value As String)
                _exchangeCalendar = value
            End Set
        End Property

        Public Property ForeColor() As Color
            Get
                Return _foreColor
            End Get
            Set(ByVal value As Color)
                _foreColor = value
            End Set
        End Property

        Public Property BackColor() As Color
            Get
                Return _backColor
            End Get
            Set(ByVal value As Color)
                _backColor = value
            End Set
        End Property

        Public Property MinPresentPersons() As Integer
            Get
                Return _minPresentPersons
            End Get
            Set(ByVal value As Integer)
                _minPresentPersons = value
            End Set
        End Property

        Public Property MaxAbsentPersons() As Integer
            Get
                Return _maxAbsentPersons
            End Get
            Set(ByVal value As Integer)
                _maxAbsentPersons = value
            End Set
        End Property

        Public Property MinAllowedOvertimeMinutes() As Integer
            Get
                Return _minAllowedOvertimeMinutes
            End Get
            Set(ByVal value As Integer)
                _minAllowedOvertimeMinutes = value
            End Set
        End Property

        Public Property MaxAllowedOvertimeMinutes() As Integer
            Get
                Return _maxAllowedOvertimeMinutes
            End Get
            Set(ByVal value As Integer)
                _maxAllowedOvertimeMinutes = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A list of trees: each item is the top of a tree whose children sit in its
    ''' OrganisationalUnits. The *InTrees functions and FlattenTree walk every tree depth first,
    ''' a unit before its children and the items in list order; a child list that is Nothing is
    ''' treated as empty.
    ''' </summary>
    <Serializable()> _
    Public Class OrganisationalUnitList
        Inherits List(Of OrganisationalUnit)

        Public Sub New()
            'Do nothing
        End Sub

        ''' <summary>
        ''' The first unit with this ID in the walk order, or Nothing when no tree holds it.
        ''' </summary>
        Public Function GetOrganisationalUnitByIDInTrees(ByVal id As Integer) As OrganisationalUnit
            For Each item As OrganisationalUnit In Me
                If item Is Nothing Then Continue For
                If item.ID = id Then Return item
                If item.OrganisationalUnits IsNot Nothing Then
                    Dim found As OrganisationalUnit = item.OrganisationalUnits.GetOrganisationalUnitByIDInTrees(id)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        Public Function IDExistsInTrees(ByVal id As Integer) As Boolean
            Return GetOrganisationalUnitByIDInTrees(id) IsNot Nothing
        End Function

        ''' <summary>
        ''' Every unit of every tree in walk order, as a new flat list; the units themselves are
        ''' not copied. A unit held in two trees appears twice.
        ''' </summary>
        Public Function FlattenTree() As List(Of OrganisationalUnit)
            Dim result As New List(Of OrganisationalUnit)
            For Each item As OrganisationalUnit In Me
                If item Is Nothing Then Continue For
                result.Add(item)
                If item.OrganisationalUnits IsNot Nothing Then
                    result.AddRange(item.OrganisationalUnits.FlattenTree())
                End If
            Next
            Return result
        End Function

    End Class
End Namespace
