Namespace EvroLor.UserManagement
''' <summary>
''' DataType starts as "string", Locked and Visible as True; neither constructor changes them.
''' </summary>
<Serializable()> _
Public Class UserAttribute
    Private _id As Integer
    Private _name As String
    Private _label As String
    Private _value As String
    Private _possibleValues As UserAttributePredefinedValueList
    Private _dataType As String = "string"
    Private _locked As Boolean = True
    Private _visible As Boolean = True

    ''' <summary>
    ''' Every string field starts as String.Empty rather than Nothing, so a default-built attribute
    ''' has Name "" and is found by GetAttributeValue("") or GetAttributeValue(Nothing).
    ''' </summary>
    Public Sub New()
        _id = 0
        _name = String.Empty
        _label = String.Empty
        _value = String.Empty
        ' PossibleValues always starts as an empty list, but its setter accepts Nothing.
        _possibleValues = New UserAttributePredefinedValueList
    End Sub

    ''' <summary>
    ''' Name, label and value are stored exactly as passed, so unlike the parameterless constructor
    ''' they can hold Nothing.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal label As String, ByVal value As String)
        _id = id
        _name = name
        _label = label
        _value = value
        _possibleValues = New UserAttributePredefinedValueList
    End Sub

    ''' <summary>
    ''' Nothing here keeps ID unique, and the list looks attributes up by Name, not by ID.
    ''' </summary>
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

    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Public Property PossibleValues() As UserAttributePredefinedValueList
        Get
            Return _possibleValues
        End Get
        Set(ByVal value As UserAttributePredefinedValueList)
            _possibleValues = value
        End Set
    End Property

    Public Property DataType() As String
        Get
            Return _dataType
        End Get
        Set(ByVal value As String)
            _dataType = value
        End Set
    End Property

    ''' <summary>
    ''' No setter in this class checks Locked, so a locked attribute's Value can still be changed
    ''' through its property.
    ''' </summary>
    Public Property Locked() As Boolean
        Get
            Return _locked
        End Get
        Set(ByVal value As Boolean)
            _locked = value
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
End Class

''' <summary>
''' The list accepts duplicate names, because it adds no checks to List(Of UserAttribute).
''' </summary>
<Serializable()> _
Public Class UserAttributeList
    Inherits List(Of UserAttribute)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the value of the first attribute whose Name equals attName. With no match the result
    ''' is String.Empty, the same as for an attribute whose value is empty.
    ''' </summary>
    Public Function GetAttributeValue(ByVal attName As String) As String
        Dim retVal As String = String.Empty
        ' The scan runs in list order, so if two attributes are both named "email", the one added
        ' first wins.
        For Each uAtt As UserAttribute In Me
            ' VB's = on strings treats Nothing and "" as equal, so a Nothing attName matches an
            ' attribute whose Name is String.Empty.
            If uAtt.Name = attName Then
                ' Value is returned as stored, so the result is Nothing when the matching
                ' attribute's Value was set to Nothing.
                Return uAtt.Value
            End If
        Next
        Return retVal
    End Function

End Class
End Namespace
