// Stand-in for the SQL Server management objects (SMO): the served package takes only Microsoft.Data.SqlClient
// connections, the code passes a System.Data.SqlClient one. Backups are sent as BACKUP DATABASE through it.
using System.Collections.Generic;
using System.Data.SqlClient;
using Microsoft.SqlServer.Management.Common;

namespace Microsoft.SqlServer.Management.Common
{
    public class ServerConnection
    {
        public ServerConnection(SqlConnection connection)
        {
            SqlConnectionObject = connection;
        }

        public SqlConnection SqlConnectionObject { get; private set; }

        public void Disconnect()
        {
            SqlConnectionObject.Close();
        }

        internal object ExecuteScalar(string sql, string name = null, object value = null)
        {
            bool wasClosed = SqlConnectionObject.State != System.Data.ConnectionState.Open;
            if (wasClosed) SqlConnectionObject.Open();
            try
            {
                using (var cmd = new SqlCommand(sql, SqlConnectionObject))
                {
                    if (name != null) cmd.Parameters.AddWithValue(name, value);
                    return cmd.ExecuteScalar();
                }
            }
            finally
            {
                if (wasClosed) SqlConnectionObject.Close();
            }
        }
    }
}

namespace Microsoft.SqlServer.Management.Smo
{
    public enum BackupActionType { Database, Files, Log }

    public enum BackupTruncateLogType { TruncateOnly, NoTruncate, Truncate }

    public enum DeviceType { LogicalDevice, Tape, File, Pipe, VirtualDevice, Url }

    public enum RecoveryModel { Full = 1, BulkLogged = 2, Simple = 3 }

    public class Server
    {
        private readonly ServerConnection connection;

        public Server(ServerConnection connection)
        {
            this.connection = connection;
            Databases = new DatabaseCollection(this);
        }

        internal ServerConnection ConnectionContext { get { return connection; } }

        public DatabaseCollection Databases { get; private set; }

        /// <summary>The server's default backup folder: a bare backup file name is written there.</summary>
        public string BackupDirectory
        {
            get { return connection.ExecuteScalar("SELECT CAST(SERVERPROPERTY('InstanceDefaultBackupPath') AS nvarchar(4000))") as string ?? ""; }
        }
    }

    public class DatabaseCollection
    {
        private readonly Server server;

        internal DatabaseCollection(Server server)
        {
            this.server = server;
        }

        /// <summary>The database of that name, or null when the server has none.</summary>
        public Database this[string name]
        {
            get
            {
                object found = server.ConnectionContext.ExecuteScalar("SELECT name FROM sys.databases WHERE name = @name", "@name", name);
                return found == null ? null : new Database { Name = (string)found };
            }
        }
    }

    public class Database
    {
        public string Name { get; set; }

        public DatabaseOptions DatabaseOptions { get; } = new DatabaseOptions();
    }

    public class DatabaseOptions
    {
        /// <summary>
        /// This is always Simple here, whatever the database is set to. SMO reads the database's
        /// actual recovery model from the server.
        /// </summary>
        public RecoveryModel RecoveryModel { get; set; } = RecoveryModel.Simple;
    }

    public class BackupDeviceItem
    {
        public BackupDeviceItem(string name, DeviceType deviceType)
        {
            Name = name;
            DeviceType = deviceType;
        }

        public string Name { get; private set; }

        public DeviceType DeviceType { get; private set; }
    }

    public class Backup
    {
        public BackupActionType Action { get; set; }
        public string Database { get; set; }
        public string BackupSetDescription { get; set; }
        public string BackupSetName { get; set; }
        public List<BackupDeviceItem> Devices { get; } = new List<BackupDeviceItem>();
        public bool Incremental { get; set; }
        public bool Initialize { get; set; }
        public int RetainDays { get; set; }
        public BackupTruncateLogType LogTruncation { get; set; }

        /// <summary>Writes a full backup of Database to each file device through the server's connection.</summary>
        public void SqlBackup(Server srv)
        {
            // Every device gets a full BACKUP DATABASE to disk. Action, Incremental, RetainDays,
            // LogTruncation, the set name and description and the device type are all ignored,
            // where SMO would make a log or differential backup and apply those settings.
            // Initialize only adds WITH INIT.
            foreach (BackupDeviceItem device in Devices)
            {
                srv.ConnectionContext.ExecuteScalar("BACKUP DATABASE [" + Database.Replace("]", "]]") + "] TO DISK = @path"
                    + (Initialize ? " WITH INIT" : ""), "@path", device.Name);
            }
        }
    }
}
