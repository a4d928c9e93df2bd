' Reads and removes a user's NORMAL-type rows in OrganisationalUnit_has_User.
' HatAuchZuweisungZuFirma builds on the id list from GetAbteilungIdsDesBenutzers, and the delete
' targets the FIRMA_ABT_ID row. Both rely on the module-wide FIRMA_ABT_ID, whose current value
' decides which unit counts as the firm unit. Each query opens and closes its own connection, and
' errors are logged rather than thrown.
Imports System.Data.SqlClient
Imports EvroLor.Utils.Data.BL

Public Class BenutzerAbteilungDB

    Public Shared Function GetAbteilungIdsDesBenutzers(userId As ULong, connStr As String) As List(Of Integer)

        Dim abtIds As New List(Of Integer)

        Dim conn As New SqlConnection(connStr)
        Dim myReader As SqlClient.SqlDataReader

        ' Only NORMAL memberships are read, and the delete below uses the same filter, so both act
        ' on the same set of rows.
        Dim sqlStr As String = "SELECT organisationalUnitID FROM OrganisationalUnit_has_User" & _
                        " WHERE userID = @USER_ID AND unitUserTypeID = 'NORMAL'"


        Dim hl_Id As Integer = 0

        Try

            Dim command As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sqlStr, conn)
            command.CommandTimeout = 300

            command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId

            conn.Open()
            myReader = command.ExecuteReader()

            If myReader.HasRows = True Then

                While myReader.Read()
                    hl_Id = CType(myReader("organisationalUnitID"), Integer)
                    abtIds.Add(hl_Id)

                End While

            End If

            myReader.Close()

        Catch myException As Exception
            AppLogManager.Error(myException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
        ' After an error the list holds only the ids read before it, so a failed query can also
        ' yield an empty list.
        Return abtIds
    End Function

    Public Shared Function HatAuchZuweisungZuFirma(userId As ULong, connStr As String) As Boolean
        Dim hatAuch As Boolean = False
        Dim abtIds As List(Of Integer) = GetAbteilungIdsDesBenutzers(userId, connStr)
        ' Requires the firm unit plus at least one other row, e.g. {FIRMA_ABT_ID} gives False,
        ' while {FIRMA_ABT_ID, 7} gives True.
        If abtIds.Count > 1 AndAlso abtIds.Contains(FIRMA_ABT_ID) Then
            hatAuch = True
        End If
        Return hatAuch
    End Function

    Public Shared Function ZuweisungDesBenutzersZuFirmenabteilungEntfernen(userId As ULong, connStr As String) As Boolean

        Dim geloescht = False
        Dim conn As New SqlConnection(connStr)

        Dim sqlStr As String = "DELETE FROM OrganisationalUnit_has_User" & _
                        " WHERE organisationalUnitID = @ORG_UNIT_ID AND userId = @USER_ID" & _
                        " AND unitUserTypeID = 'NORMAL'"

        Try

            Dim command As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sqlStr, conn)
            command.CommandTimeout = 300

            command.Parameters.Add("@ORG_UNIT_ID", SqlDbType.Int).Value = FIRMA_ABT_ID
            command.Parameters.Add("@USER_ID", SqlDbType.BigInt).Value = userId

            conn.Open()
            command.ExecuteNonQuery()
            ' True only means the statement ran without an exception, and it is also True when no
            ' row matched.
            geloescht = True

        Catch myException As Exception
            AppLogManager.Error(myException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
        Return geloescht
    End Function

End Class
