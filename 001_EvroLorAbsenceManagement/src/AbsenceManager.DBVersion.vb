' Keeps a schema version number in a DBVersion table, creating the table on first use.
' CheckDBVersion creates the table seeded with version 1, or reads the stored version, optionally
' resets it to 0, and inserts a 0 row when the table is empty. SetDBVersion only issues an UPDATE,
' so it changes nothing until CheckDBVersion has made sure a row exists.
Imports EvroLor.Utils
Imports EvroLor.Utils.Data.BL
Imports EvroLor.DataManagement
Partial Public Class AbsenceManager

#Region "Privatvariablen"

#End Region

    Public Function CheckDBVersion(resetversion As Boolean) As Integer
        Dim sSelect As String = ""
        Dim sInsert As String = ""
        Dim DBVersionReader As DataTableReader
        Dim dbVersion As Integer


        If DatabaseTableExists("DBVersion") = False Then
            sInsert = "CREATE TABLE [dbo].[DBVersion](
	                [Version] [int] NOT NULL,
	                [Datum] [datetime] NOT NULL
                ) ON [PRIMARY]"
            _connection.ThreadSafeQueryCommand(sInsert, True)
            sInsert = String.Format("Insert Into DBVersion (Version, Datum) Values ( {0},  GETDATE())", 1)
            _connection.ThreadSafeQueryCommand(sInsert, True)

            ' A freshly created table reports version 1, matching the seeded row.
            Return 1
        Else
            sSelect = "SELECT * From DBVersion"
            DBVersionReader = _connection.ThreadSafeQueryCommand(sSelect, True).CreateDataReader

            If DBVersionReader.HasRows Then
                ' With several rows, the last row read wins; a missing or NULL Version yields 0.
                While DBVersionReader.Read
                    dbVersion = SafeReaders.GetValueAsIntegerOrDefault(DBVersionReader, "Version", 0)
                End While
                If resetversion Then
                    ' No WHERE clause, so every row is set to 0.
                    sSelect = "UpDate DBVersion set Version=0"
                    DBVersionReader = _connection.ThreadSafeQueryCommand(sSelect, True).CreateDataReader
                    dbVersion = 0
                    AppLogManager.Info("Die Datenbank-Version wurde auf 0 gesetzt", LogAppModul.Core)
                End If
            Else
                ' On an empty table a 0 row is inserted, and the unset dbVersion returns 0.
                sInsert = String.Format("Insert Into DBVersion (Version, Datum) Values ( {0},  GETDATE())", 0)
                _connection.ThreadSafeQueryCommand(sInsert, True)
            End If

            Return dbVersion
        End If
    End Function

    Public Function SetDBVersion(version As Integer) As Boolean
        Dim DBVersionReader As DataTableReader
        Dim sSelect As String = ""
        Dim sInsert As String = ""
        Dim dbVersion As Integer
        Dim NeedUpdate As Boolean

        NeedUpdate = True
        sSelect = "SELECT * From DBVersion"
        DBVersionReader = _connection.ThreadSafeQueryCommand(sSelect, True).CreateDataReader

        If DBVersionReader.HasRows Then
            While DBVersionReader.Read
                dbVersion = SafeReaders.GetValueAsIntegerOrDefault(DBVersionReader, "Version", 0)
            End While
        End If

        ' With no rows, dbVersion stays 0, so a version of 0 skips the update.
        If dbVersion <> version Then
            sInsert = String.Format("UPDATE DBVersion SET Version = {0}, Datum = GETDATE()", version)
            _connection.ThreadSafeQueryCommand(sInsert, True)
            NeedUpdate = False
        End If

        ' Returns True when the stored version already matched and False after updating; for
        ' example, stored 3 and requested 5 updates and returns False.
        Return NeedUpdate
    End Function

End Class
