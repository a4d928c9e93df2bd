''' <summary>
''' Serializable value type; its Dim fields are public in a Structure, alongside three string
''' constants equal to their names.
''' </summary>
<Serializable()>
Public Structure CustomFieldClass
    Dim displayName As String
    Dim name As String
    Dim value As String
    Dim dataType As String

    Public Const TEXT As String = "TEXT"
    Public Const NUMERIC As String = "NUMERIC"
    Public Const LISTVALUE As String = "LISTVALUE"
End Structure
