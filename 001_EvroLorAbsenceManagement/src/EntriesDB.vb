' Reads and writes the StartNachmittag and EndVormittag flags of calendar entries, and turns
' entries that are both marked with correction code 11 and not 'ALL_DAY' into all-day entries. The
' first two methods send built SQL through a passed DatabaseConnection. The others open and
' dispose their own SqlConnection from a connection string on every call. UpdateEntriesAllday
' expects the lists from GetAllEntriesWithCorrection11 and GetAllEntriesWithHalfDays, then calls
' GetDayTimeIDOfHalfDay and ChangeEntryToAllday for each entry. Every method only logs exceptions,
' so callers get an empty list, an empty string or an unchanged entry instead of an error.
Imports EvroLor.DataManagement
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports System.Data
Imports System.Data.SqlClient


Public Class EntriesDB

    ''' <summary>
    ''' Stores both flags as 0 or 1 on the row with the entry's ID. skipTrans is passed on unchanged
    ''' to ThreadSafeQueryCommand.
    ''' </summary>
    Public Shared Sub ChangeEntryZusammenhaengendeTageInfos(ByRef Entry As CalendarEntry, ByVal Cnn As DatabaseConnection, Optional skipTrans As Boolean = True)
        Try
            Dim startNachmittag As Integer = 0
            ' For example, StartNachmittag True and EndVormittag False give "SET StartNachmittag =
            ' 1, EndVormittag = 0". Only these integers and the ID enter the SQL text.
            If Entry.StartNachmittag = True Then startNachmittag = 1

            Dim endeVormittag As Integer = 0
            If Entry.EndVormittag = True Then endeVormittag = 1

            Dim sSql As String = "UPDATE CalendarEntry SET StartNachmittag = " & startNachmittag & ", EndVormittag = " & endeVormittag & " WHERE calendarEntryID = " & Entry.ID
            Cnn.ThreadSafeQueryCommand(sSql, skipTrans)
        Catch ex As Exception
            AppLogManager.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the flags on the passed entry and returns that same object. With no matching row, or on
    ''' an error, the flags stay as they were.
    ''' </summary>
    Public Shared Function GetEntryZusammenhaengendeTageInfos(ByRef Entry As CalendarEntry, ByVal Cnn As DatabaseConnection) As CalendarEntry

        Dim sSql As String = "SELECT StartNachmittag, EndVormittag FROM CalendarEntry WHERE calendarEntryID = " & Entry.ID

        Try
            Dim dR As DataTableReader = Cnn.ThreadSafeQueryCommand(sSql, True).CreateDataReader
            If dR.HasRows = True Then

                Do While dR.Read

                    Dim StartNachmittag As Integer = dR("StartNachmittag")
                    Dim EndeVormittag As Integer = dR("EndVormittag")

                    ' This is a comparison, not a second assignment. A stored 1 gives True, and
                    ' any other number, such as 0 or 2, gives False. With several rows, the last
                    ' one read wins.
                    Entry.StartNachmittag = StartNachmittag = 1
                    Entry.EndVormittag = EndeVormittag = 1

                Loop
            End If

        Catch ex As Exception
            AppLogManager.Error(ex)
        End Try

        Return Entry
    End Function

    ''' <summary>
    ''' Collects the calendarEntryID of every Calculation row whose CorrectionInfo is 11. An entry
    ''' with several such rows appears several times. The list stays empty when there are no rows or
    ''' the query fails.
    ''' </summary>
    Public Shared Function GetAllEntriesWithCorrection11(connStr As String) As List(Of ULong)
        Dim eintraegeErgebnis As New List(Of ULong)
        Dim _conn = New SqlConnection(connStr)
        Dim dr As SqlDataReader
        Dim SqlQuery As String = "SELECT calendarEntryID FROM Calculation " &
                                 "WHERE CorrectionInfo = 11"
        Dim eid As ULong = 0

        Try
            Dim cmd As New SqlClient.SqlCommand(SqlQuery, _conn)
            cmd.CommandTimeout = 300 ' 5 minutes - SQL server default is 30 seconds
            _conn.Open()
            dr = cmd.ExecuteReader
            If dr.HasRows Then

                Do While dr.Read

                    eid = dr("calendarEntryID")

                    eintraegeErgebnis.Add(eid)
                Loop
            End If
            dr.Close()
        Catch ex As Exception
            AppLogManager.Error(ex)
        Finally
            _conn.Close()
            _conn.Dispose()
        End Try

        Return eintraegeErgebnis

    End Function

    Public Shared Function GetAllEntriesWithHalfDays(connStr As String) As List(Of ULong)
        Dim eintraegeErgebnis As New List(Of ULong)
        Dim _conn = New SqlConnection(connStr)
        Dim dr As SqlDataReader
        Dim SqlQuery As String = "SELECT calendarEntryID FROM CalendarEntry " &
                                 "WHERE calendarEntryDayTimeID <> 'ALL_DAY'"
        Dim eid As ULong = 0

        Try
            Dim cmd As New SqlClient.SqlCommand(SqlQuery, _conn)
            cmd.CommandTimeout = 300 ' 5 minutes - SQL server default is 30 seconds
            _conn.Open()
            dr = cmd.ExecuteReader
            If dr.HasRows Then

                Do While dr.Read

                    eid = dr("calendarEntryID")

                    eintraegeErgebnis.Add(eid)
                Loop
            End If
            dr.Close()
        Catch ex As Exception
            AppLogManager.Error(ex)
        Finally
            _conn.Close()
            _conn.Dispose()
        End Try

        Return eintraegeErgebnis

    End Function

    ''' <summary>
    ''' Returns the calendarEntryDayTimeID of the first row for the ID. It returns an empty string
    ''' when no row exists or the query fails.
    ''' </summary>
    Public Shared Function GetDayTimeIDOfHalfDay(entryId As ULong, connStr As String) As String
        Dim timeID As String = String.Empty
        Dim _conn = New SqlConnection(connStr)
        Dim dr As SqlDataReader
        Dim SqlQuery As String = "SELECT calendarEntryDayTimeID FROM CalendarEntry " &
                                 "WHERE calendarEntryID = @ENTRY_ID"

        Try
            Dim cmd As New SqlClient.SqlCommand(SqlQuery, _conn)
            cmd.CommandTimeout = 300 ' 5 minutes - SQL server default is 30 seconds
            cmd.Parameters.Add("@ENTRY_ID", SqlDbType.BigInt).Value = entryId
            _conn.Open()
            dr = cmd.ExecuteReader
            If dr.HasRows Then

                Do While dr.Read
                    timeID = dr.Item("calendarEntryDayTimeID")
                    Exit Do
                Loop
            End If
            dr.Close()
        Catch ex As Exception
            AppLogManager.Error(ex)
        Finally
            _conn.Close()
            _conn.Dispose()
        End Try

        Return timeID
    End Function

    ''' <summary>
    ''' Only IDs present in both lists are updated; for example, {5, 7, 9} and {7, 9, 12} update 7
    ''' and 9. The daytime ID has to be read before the update, because ChangeEntryToAllday
    ''' overwrites it with 'ALL_DAY'.
    ''' </summary>
    Public Shared Sub UpdateEntriesAllday(entries11 As List(Of ULong), entriesHalbtag As List(Of ULong), connectionString As String)
        Dim entriesForUpdate As New List(Of ULong)

        'intersection
        For Each id In entries11
            ' Contains scans the whole second list for each ID, and a duplicate ID in entries11 is
            ' added and updated twice.
            If entriesHalbtag.Contains(id) Then entriesForUpdate.Add(id)
        Next

        ' Each entry uses two separate connections with no shared transaction. A failure is only
        ' logged, so the loop continues and earlier updates stay.
        For Each item In entriesForUpdate
            Dim timeId = EntriesDB.GetDayTimeIDOfHalfDay(item, connectionString)
            EntriesDB.ChangeEntryToAllday(item, timeId, connectionString)
        Next

    End Sub

    Private Shared Sub ChangeEntryToAllday(entryId As ULong, timeId As String, connStr As String)

        Dim _conn = New SqlConnection(connStr)
        Dim SqlQueryUpdate As String = "UPDATE CalendarEntry " &
                                 "SET calendarEntryDayTimeID = 'ALL_DAY', CorrectionInfo = @CORR_INFO " &
                                 "WHERE calendarEntryID = @ENTRY_ID"
        Try
            Dim cmdUpDate As New SqlClient.SqlCommand(SqlQueryUpdate, _conn)
            cmdUpDate.CommandTimeout = 300
            cmdUpDate.Parameters.Add("@ENTRY_ID", SqlDbType.BigInt).Value = entryId

            ' MORNING maps to 12 and AFTERNOON to 13. Any other timeId, including an empty string
            ' from a failed lookup, adds no @CORR_INFO parameter. ExecuteNonQuery then throws, the
            ' error is logged and the row stays unchanged.
            If timeId = "MORNING" Then
                cmdUpDate.Parameters.Add("@CORR_INFO", SqlDbType.Int).Value = 12 'vormittag
            ElseIf timeId = "AFTERNOON" Then
                cmdUpDate.Parameters.Add("@CORR_INFO", SqlDbType.Int).Value = 13 'nachmittag
            End If

            _conn.Open()
            cmdUpDate.ExecuteNonQuery()

        Catch ex As Exception
            AppLogManager.Error(ex)
        Finally
            _conn.Close()
            _conn.Dispose()
        End Try

        Return

    End Sub

End Class
