''' <summary>
''' Serializable ID and name pair, initialised to 0 and an empty string.
''' </summary>
<Serializable()>
Public Class OrganisationalUnitDetails

    Public ID As Integer
    Public Name As String

    Public Sub New()
        Me.ID = 0
        Me.Name = String.Empty
    End Sub
End Class
