using System.Data;
using System.Data.SqlClient;
using EvroLor.Utils.Data.DAL;

namespace EvroLor.Utils.Data.BL
{
    /// <summary>
    /// Parameterised access to the database of Contect.ConnectionString; each call opens and closes
    /// its own connection.
    /// </summary>
    internal static class Db
    {
        public static SqlParameter Param(string name, SqlDbType type, object value)
        {
            return new SqlParameter(name, type) { Value = value ?? System.DBNull.Value };
        }

        /// <summary>Runs a query (or a stored procedure) and returns all rows read.</summary>
        public static DataTable Query(string sql, CommandType commandType, params SqlParameter[] parameters)
        {
            var table = new DataTable();
            using (var connection = new SqlConnection(Contect.ConnectionString))
            using (var command = new SqlCommand(sql, connection) { CommandType = commandType })
            using (var adapter = new SqlDataAdapter(command))
            {
                command.Parameters.AddRange(parameters);
                adapter.Fill(table);
            }
            return table;
        }

        public static DataTable Query(string sql, params SqlParameter[] parameters)
        {
            return Query(sql, CommandType.Text, parameters);
        }

        public static DataTable Procedure(string name, params SqlParameter[] parameters)
        {
            return Query(name, CommandType.StoredProcedure, parameters);
        }

        /// <summary>Runs a statement and returns the number of rows it changed.</summary>
        public static int Execute(string sql, params SqlParameter[] parameters)
        {
            using (var connection = new SqlConnection(Contect.ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddRange(parameters);
                connection.Open();
                return command.ExecuteNonQuery();
            }
        }
    }
}
