Imports System.Data.SqlClient
Imports EvroLor.UserManagement

''' <summary>
''' Answers what the manager's database holds (AbsenceManager._dbinfo).
''' </summary>
Public Class DbInfo

    Private ReadOnly _manager As AbsenceManager

    Public Sub New(manager As AbsenceManager)
        _manager = manager
    End Sub

    ''' <summary>
    ''' True when the user has a VacationLimit row for the year. With a transaction the row is read
    ''' inside it (it sees rows the transaction wrote); Nothing reads on a connection of its own.
    ''' </summary>
    Public Function VacationLimitExists(usr As User, year As Integer, transaction As SqlTransaction) As Boolean
        Const sql As String = "SELECT COUNT(*) FROM VacationLimit WHERE userID = @userID AND vacationYear = @vacationYear"
        If transaction IsNot Nothing Then Return CountRows(New SqlCommand(sql, transaction.Connection, transaction), usr, year) > 0
        Using con As New SqlConnection(_manager.Connection.ConnectionString)
            con.Open()
            Return CountRows(New SqlCommand(sql, con), usr, year) > 0
        End Using
    End Function

    Private Shared Function CountRows(cmd As SqlCommand, usr As User, year As Integer) As Integer
        Using cmd
            cmd.Parameters.Add("@userID", SqlDbType.BigInt).Value = CLng(usr.ID)
            cmd.Parameters.Add("@vacationYear", SqlDbType.Int).Value = year
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

End Class

Partial Public Class AbsenceManager

    Private ReadOnly _dbinfo As New DbInfo(Me)

End Class
