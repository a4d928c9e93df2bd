using System;
using System.Data;

namespace EvroLor.DataManagement
{
    /// <summary>
    /// Holds a MySQL connection string only: the program ships no MySQL client, so every command
    /// throws NotSupportedException. Creating one does not touch any database.
    /// </summary>
    public class MySqlDatabaseConnection : DatabaseConnection
    {
        public MySqlDatabaseConnection(string connectionString)
            : base(DbEngine.MySQL, connectionString)
        {
        }

        public override DataTable ThreadSafeQueryCommand(string command, bool skipTransaction = true)
        {
            throw NotSupported();
        }

        public override int ChangeCommand(string command)
        {
            throw NotSupported();
        }

        public override bool BeginTransaction()
        {
            throw NotSupported();
        }

        public override bool CloseTransaction()
        {
            throw NotSupported();
        }

        private static NotSupportedException NotSupported()
        {
            return new NotSupportedException("MySQL is not supported: no MySQL client is part of this program.");
        }
    }
}
