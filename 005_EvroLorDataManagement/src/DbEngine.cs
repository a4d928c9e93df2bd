namespace EvroLor.DataManagement
{
    /// <summary>
    /// Database engine of a DatabaseConnection. The callers test the engine with every spelling
    /// below; all SQL Server spellings share one value (1), so any of them reaches the SQL Server
    /// branch, and every other engine has a value of its own (None is 0).
    /// Visual Basic ignores case, so each name is declared once here: DbEngine.MsSql, MSSql or
    /// Mssql in VB all mean MSSQL, MYSQL means MySQL, ORACLE means Oracle, ACCESS means Access.
    /// C# code must use the casing declared here. Two members that differ only in case would be
    /// ambiguous in VB unless they had the same value.
    /// </summary>
    public enum DbEngine
    {
        Unknown = -1,
        None = 0,

        MSSQL = 1,
        MS_SQL = MSSQL,
        MSSQLServer = MSSQL,
        SQLServer = MSSQL,
        SQL = MSSQL,
        MsSql2012 = MSSQL,

        MySQL = 2,
        Oracle = 3,
        Access = 4,
        PERVASIVE = 5,
        PostgreSql = 6,
        Sqlite = 7,
        /// <summary>
        /// SQL Server through OLE DB: a value of its own, since the callers list it as an
        /// unsupported branch before the SQL Server one.
        /// </summary>
        OLE_SQL = 8,
        OLE = 9,
        OLEDB = OLE,
        M4Net = 10,
    }
}
