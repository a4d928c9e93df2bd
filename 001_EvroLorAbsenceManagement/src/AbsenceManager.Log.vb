Imports System.Data.SqlClient

''' <summary>
''' Context of a TimeLog row: the application itself or one absence entry (kontextID = its entry ID).
''' </summary>
Public Enum LogKontextTyp
    APP = 0
    ABSENCE = 1
End Enum

''' <summary>
''' Category of a TimeLog row.
''' </summary>
Public Enum LogKategorie
    INFO = 0
    [ERROR] = 1
    BACKUP = 2
End Enum

Partial Public Class AbsenceManager

    ''' <summary>
    ''' Writes one row into TimeLog with SQL_INSERT_LOG, stamped with the logged user and the current time.
    ''' </summary>
    Public Sub AddLog(ByVal content As String, ByVal kontextID As ULong, ByVal kontextTyp As LogKontextTyp, ByVal kategorie As LogKategorie)
        Using dbConnect As New SqlConnection(_connection.ConnectionString)
            dbConnect.Open()
            Using dbcmd As New SqlCommand(SQL_INSERT_LOG, dbConnect)
                dbcmd.Parameters.Add("@kontextID", SqlDbType.BigInt).Value = kontextID
                dbcmd.Parameters.Add("@kontextTypID", SqlDbType.BigInt).Value = CLng(kontextTyp)
                dbcmd.Parameters.Add("@kategorieID", SqlDbType.Int).Value = CInt(kategorie)
                dbcmd.Parameters.Add("@content", SqlDbType.NVarChar).Value = content
                dbcmd.Parameters.Add("@erstelltUserID", SqlDbType.BigInt).Value = If(LoggedUser Is Nothing, CObj(DBNull.Value), CObj(LoggedUser.ID))
                dbcmd.Parameters.Add("@erstelltAm", SqlDbType.DateTime).Value = Date.Now
                dbcmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' True when none of the user's timespans in the list touches a day from dateFrom to dateTo,
    ''' i.e. the user is present on those days; a user without timespans is present.
    ''' </summary>
    Public Function CheckTimespanOverlapWithUserList(ByVal u As EvroLor.UserManagement.User, ByVal dateFrom As Date, ByVal dateTo As Date,
                                                     ByVal userTimespans As Dictionary(Of ULong, List(Of Tuple(Of DateTime, DateTime)))) As Boolean
        If Not userTimespans.ContainsKey(u.ID) Then Return True
        Return Not userTimespans(u.ID).Exists(Function(span) span.Item1.Date <= dateTo.Date AndAlso span.Item2.Date >= dateFrom.Date)
    End Function

End Class
