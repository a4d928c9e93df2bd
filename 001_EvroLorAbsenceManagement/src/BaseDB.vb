' Holds FIRMA_ABT_ID, the firm department id (0 until set), and CheckNull, which swaps a database
' null for a caller-supplied fallback.
Imports EvroLor.Utils.Data.BL
Imports System.Data.SqlClient

Module BaseDB

#Region "Declarations"

    Public FIRMA_ABT_ID As Integer = 0

#End Region


    Function CheckNull(ByVal Value As Object, ByVal NullCaseValue As Object) As Object

        If IsDBNull(Value) Then
            Return NullCaseValue
        Else
            Return Value
        End If


    End Function

End Module
