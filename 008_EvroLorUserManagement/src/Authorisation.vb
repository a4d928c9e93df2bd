Namespace EvroLor.UserManagement

    ''' <summary>
    ''' One right, by its ID (for example "UM_ENTRY_CHANGE_ALL"). A right counts as granted only
    ''' while Allowed is True; AuthorisationList.AuthorisationExists reads it that way.
    ''' </summary>
    <Serializable()> _
    Public Class Authorisation

        'IDs of the rights the absence management tests by name
        Public Const UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES As String = "UM_TA_CAN_CREATE_AND_APPROVE_ENTRIES"
        Public Const UM_TA_CAN_CREATE_APPLICATIONS As String = "UM_TA_CAN_CREATE_APPLICATIONS"
        Public Const UM_TA_CAN_ALLOWED_ALL As String = "UM_TA_CAN_ALLOWED_ALL"
        Public Const UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF As String = "UM_TA_CAN_CANCEL_ENTRIES_CR_BY_HIMSELF"
        Public Const UM_TA_CAN_CREATE_SICKNESS As String = "UM_TA_CAN_CREATE_SICKNESS"
        Public Const UM_ENTRY_CHANGE_ALL As String = "UM_ENTRY_CHANGE_ALL"
        Public Const UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES As String = "UM_ENTRY_EDIT_OTHER_UNIT_ENTRIES"

        Private _id As String
        Private _name As String
        Private _allowed As Boolean

        ''' <summary>
        ''' Without an allowed value the right is granted: rights read for an org unit are only
        ''' the ones the unit holds, and they are created this way.
        ''' </summary>
        Public Sub New(ByVal id As String, ByVal name As String)
            _id = id
            _name = name
            _allowed = True
        End Sub

        ''' <summary>
        ''' Used for lists that hold every right with its own flag, such as the user's rights or
        ''' the full list of rights with False.
        ''' </summary>
        Public Sub New(ByVal id As String, ByVal name As String, ByVal allowed As Boolean)
            _id = id
            _name = name
            _allowed = allowed
        End Sub

        Public Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal value As String)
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

        Public Property Allowed() As Boolean
            Get
                Return _allowed
            End Get
            Set(ByVal value As Boolean)
                _allowed = value
            End Set
        End Property
    End Class

    <Serializable()> _
    Public Class AuthorisationList
        Inherits List(Of Authorisation)

        Public Sub New()
            'Do nothing
        End Sub

        ''' <summary>
        ''' True when an entry with exactly this ID (case-sensitive) is in the list and Allowed.
        ''' An entry held with Allowed = False does not grant the right; the same ID may appear more
        ''' than once (inherited unit rights are appended), and any allowed entry is enough.
        ''' </summary>
        Public Function AuthorisationExists(ByVal authorisationID As String) As Boolean
            For Each item As Authorisation In Me
                If item IsNot Nothing AndAlso item.ID = authorisationID AndAlso item.Allowed Then Return True
            Next
            Return False
        End Function

    End Class
End Namespace
