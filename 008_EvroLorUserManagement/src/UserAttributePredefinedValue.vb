' Plain serializable records pairing an ID and a stored value with translated display text, and a
' list type that holds them.
Namespace EvroLor.UserManagement
<Serializable()>
Public Structure UserAttributePredefinedValue
    Public ID As Integer
    Public Value As String
    Public TranslatedValue As String
End Structure

<Serializable()>
Public Class UserAttributePredefinedValueList
    Inherits Generic.List(Of UserAttributePredefinedValue)

End Class
End Namespace
