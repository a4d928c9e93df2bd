using System.Data;

namespace EvroLor.DataManagement
{
    /// <summary>
    /// A connection string with the engine it is meant for, and the commands the managers send
    /// through it. A transaction, once begun, is shared by the commands that do not skip it until
    /// CloseTransaction.
    /// </summary>
    public abstract class DatabaseConnection
    {
        private readonly DbEngine _engine;
        private readonly string _connectionString;

        protected DatabaseConnection(DbEngine engine, string connectionString)
        {
            _engine = engine;
            _connectionString = connectionString;
        }

        public DbEngine Engine
        {
            get { return _engine; }
        }

        public string ConnectionString
        {
            get { return _connectionString; }
        }

        /// <summary>
        /// Runs the command and returns its first result set (an empty table when it has none).
        /// With skipTransaction (the default) it runs on a connection of its own, outside the
        /// transaction another thread has open, so concurrent callers don't share state; with false
        /// it runs inside the transaction begun by BeginTransaction, or on its own when none is
        /// open.
        /// </summary>
        public abstract DataTable ThreadSafeQueryCommand(string command, bool skipTransaction = true);

        /// <summary>
        /// Runs a command that changes data and returns the rows affected. It runs inside the open
        /// transaction, if there is one. Errors are thrown to the caller.
        /// </summary>
        public abstract int ChangeCommand(string command);

        /// <summary>
        /// Begins the shared transaction. Calls nest: only the outermost CloseTransaction ends it.
        /// </summary>
        public abstract bool BeginTransaction();

        /// <summary>
        /// Ends one BeginTransaction; the outermost one commits. There is no separate rollback:
        /// the commands already sent stay. False when the commit failed (the transaction is then
        /// rolled back) or when no transaction was open.
        /// </summary>
        public abstract bool CloseTransaction();
    }
}
