using System;
using System.Data;
using System.Data.SqlClient;

namespace EvroLor.Utils.Data.DAL
{
    /// <summary>
    /// The shared database context of the Utils managers: the connection string the program set
    /// at start (or after a connection change) and the two-letter UI language. Every call opens
    /// its own connection and closes it again.
    /// </summary>
    public static class Contect
    {
        public static string ConnectionString { get; set; }

        /// <summary>
        /// Two-letter language, e.g. "de"; set by the AbsenceManager.
        /// </summary>
        public static string Language { get; set; }

        /// <summary>
        /// Runs the query and returns all rows read; callers go on with CreateDataReader().
        /// </summary>
        public static DataTable OpenCommand(string sql)
        {
            var table = new DataTable();

            using (var connection = new SqlConnection(ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            using (var adapter = new SqlDataAdapter(command))
            {
                adapter.Fill(table);
            }

            return table;
        }

        /// <summary>
        /// True when the query returns at least one row, e.g. "SELECT TOP 1 userID FROM [User]".
        /// </summary>
        public static bool TableHasRows(string sql)
        {
            using (var connection = new SqlConnection(ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                connection.Open();
                using (var reader = command.ExecuteReader())
                {
                    return reader.Read();
                }
            }
        }

        /// <summary>
        /// True when a table of this name exists in the current database.
        /// </summary>
        public static bool ExistTable(string tableName)
        {
            return Count("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @table",
                new SqlParameter("@table", SqlDbType.NVarChar, 128) { Value = tableName }) > 0;
        }

        /// <summary>
        /// True when the table exists and has a column of this name.
        /// </summary>
        public static bool ExistColumn(string tableName, string columnName)
        {
            return Count("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @table AND COLUMN_NAME = @column",
                new SqlParameter("@table", SqlDbType.NVarChar, 128) { Value = tableName },
                new SqlParameter("@column", SqlDbType.NVarChar, 128) { Value = columnName }) > 0;
        }

        private static int Count(string sql, params SqlParameter[] parameters)
        {
            using (var connection = new SqlConnection(ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddRange(parameters);
                connection.Open();
                return System.Convert.ToInt32(command.ExecuteScalar());
            }
        }
    }
}
