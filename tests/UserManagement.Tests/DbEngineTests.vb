Public Class DbEngineTests

    ' Visual Basic binds every casing to the one declared member; the values decide the branch.
    <Fact>
    Public Sub EverySqlServerSpellingReachesTheSqlServerBranch()
        For Each engine As DbEngine In {DbEngine.MsSql2012, DbEngine.MsSql, DbEngine.Mssql, DbEngine.MS_SQL,
                                        DbEngine.MSSQLServer, DbEngine.Sqlserver, DbEngine.SQL}
            Assert.Equal(DbEngine.MSSQL, engine)
        Next
        Assert.NotEqual(DbEngine.MSSQL, DbEngine.OLE_SQL)
        Assert.NotEqual(DbEngine.MSSQL, DbEngine.None)
    End Sub

    <Fact>
    Public Sub MySqlConnectionIsCreatedButRefusesCommands()
        Dim connection As DatabaseConnection = New MySqlDatabaseConnection("Server=127.0.0.1")

        Assert.Equal(DbEngine.MYSQL, connection.Engine)
        Assert.Throws(Of NotSupportedException)(Function() connection.ThreadSafeQueryCommand("SELECT 1"))
    End Sub

End Class
