/*
 * Sends SQL text to SQL Server and opens a short-lived connection for each command unless a shared
 * transaction is open. BeginTransaction opens one connection and transaction under
 * _transactionLock and counts nested calls. Change commands always join an open transaction.
 * Queries join it when they don't skip it, or when they come from the thread that began it. The
 * outermost CloseTransaction commits, rolls back if the commit fails, and disposes the connection
 * and transaction. Each command gets the 300-second timeout through CreateCommand.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading;

namespace EvroLor.DataManagement
{
    /// <summary>
    /// DatabaseConnection to SQL Server through System.Data.SqlClient.
    /// </summary>
    public class MsSqlDatabaseConnection : DatabaseConnection
    {
        /// <summary>
        /// Seconds; the managers send update scripts and large reads that outlast the default 30.
        /// </summary>
        private const int CommandTimeoutSeconds = 300;

        /// <summary>
        /// Guards the four fields below; every read and write of them happens inside a lock on this
        /// object.
        /// </summary>
        private readonly object _transactionLock = new object();
        private SqlConnection _transactionConnection;
        private SqlTransaction _transaction;
        private int _transactionDepth;
        private int _transactionThreadId;

        public MsSqlDatabaseConnection(string connectionString)
            : base(DbEngine.MSSQL, connectionString)
        {
        }

        /// <summary>
        /// The thread that began the open transaction runs even its skipTransaction commands inside
        /// it: on a connection of their own they would wait for the rows the transaction holds.
        /// </summary>
        public override DataTable ThreadSafeQueryCommand(string command, bool skipTransaction = true)
        {
            // A transactional command runs while the lock is still held, so no two commands ever
            // use the shared connection at once.
            lock (_transactionLock)
            {
                if (_transaction != null && (!skipTransaction || _transactionThreadId == Thread.CurrentThread.ManagedThreadId))
                    return Fill(CreateCommand(command, _transactionConnection, _transaction));
            }

            // Without a transaction to join, the command gets a new connection that is disposed
            // once the table is filled.
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            {
                connection.Open();
                return Fill(CreateCommand(command, connection, null));
            }
        }

        public override int ChangeCommand(string command)
        {
            lock (_transactionLock)
            {
                if (_transaction != null)
                    return CreateCommand(command, _transactionConnection, _transaction).ExecuteNonQuery();
            }

            using (SqlConnection connection = new SqlConnection(ConnectionString))
            {
                connection.Open();
                return CreateCommand(command, connection, null).ExecuteNonQuery();
            }
        }

        public override bool BeginTransaction()
        {
            lock (_transactionLock)
            {
                // Only the first of nested calls opens a connection. For example, Begin, Begin,
                // Close leaves the transaction open at depth 1.
                if (_transaction == null)
                {
                    SqlConnection connection = new SqlConnection(ConnectionString);
                    try
                    {
                        connection.Open();
                        _transaction = connection.BeginTransaction();
                    }
                    catch
                    {
                        // If opening or beginning fails, the connection is disposed and no field
                        // has been set yet, so there is still no open transaction.
                        connection.Dispose();
                        throw;
                    }
                    _transactionConnection = connection;
                    _transactionThreadId = Thread.CurrentThread.ManagedThreadId;
                    // This resets the depth so that the increment below starts a new transaction
                    // at 1.
                    _transactionDepth = 0;
                }
                _transactionDepth++;
                return true;
            }
        }

        public override bool CloseTransaction()
        {
            lock (_transactionLock)
            {
                if (_transaction == null)
                    return false;

                // For example, depth 2 becomes 1, and the method returns true without committing.
                _transactionDepth--;
                if (_transactionDepth > 0)
                    return true;

                bool committed;
                try
                {
                    _transaction.Commit();
                    committed = true;
                }
                catch (Exception)
                {
                    committed = false;
                    try
                    {
                        _transaction.Rollback();
                    }
                    catch (Exception)
                    {
                        // The server has already ended the transaction.
                    }
                }
                finally
                {
                    // The fields are cleared whether or not the commit succeeded, so the next
                    // BeginTransaction starts a new transaction.
                    _transaction.Dispose();
                    _transactionConnection.Dispose();
                    _transaction = null;
                    _transactionConnection = null;
                    _transactionDepth = 0;
                }
                return committed;
            }
        }

        private static SqlCommand CreateCommand(string command, SqlConnection connection, SqlTransaction transaction)
        {
            SqlCommand sqlCommand = new SqlCommand(command, connection, transaction);
            sqlCommand.CommandTimeout = CommandTimeoutSeconds;
            return sqlCommand;
        }

        /// <summary>
        /// The command and the adapter are disposed here; the connection is left to the caller.
        /// </summary>
        private static DataTable Fill(SqlCommand command)
        {
            using (command)
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                DataTable table = new DataTable();
                adapter.Fill(table);
                return table;
            }
        }
    }
}
