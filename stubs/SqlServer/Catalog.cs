// Part of a stand-in for Microsoft SQL Server: databases as SQLite files and the catalog of their tables and routines.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn
{
    public sealed class ColumnInfo
    {
        public string Name;
        public SqlType Type;
        public bool Nullable = true;
        public bool Identity;
        public long Seed = 1;
        public long Increment = 1;
        public string Default;
    }

    public sealed class TableInfo
    {
        public string Name;
        public int ObjectId;
        public string SqlName;
        public bool IsView;
        public bool IsTemp;
        public long? IdentCurrent;
        public List<ColumnInfo> Columns = new List<ColumnInfo>();

        public ColumnInfo Column(string name) => Columns.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
        public ColumnInfo IdentityColumn => Columns.FirstOrDefault(c => c.Identity);
        public List<ResultColumn> ResultColumns => Columns.Select(c => new ResultColumn(c.Name, c.Type)).ToList();
    }

    public sealed class RoutineInfo
    {
        public string Name;
        public int ObjectId;
        public string Type;
        public string Definition;
        public TSqlStatement Parsed;
    }

    /// <summary>One database: a SQLite file plus the T-SQL catalog kept in its tables __tsql_objects and __tsql_columns.</summary>
    public sealed class Database
    {
        public string Name;
        public string Path;
        public readonly Dictionary<string, TableInfo> Tables = new Dictionary<string, TableInfo>(StringComparer.OrdinalIgnoreCase);
        public readonly Dictionary<string, RoutineInfo> Routines = new Dictionary<string, RoutineInfo>(StringComparer.OrdinalIgnoreCase);
        bool loaded;

        public const string MetaSchema =
            "CREATE TABLE IF NOT EXISTS __tsql_objects(object_id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT COLLATE NOCASE, type TEXT, " +
            "definition TEXT, ident_current INTEGER, create_date TEXT, modify_date TEXT);" +
            "CREATE TABLE IF NOT EXISTS __tsql_columns(object_id INTEGER, column_id INTEGER, name TEXT COLLATE NOCASE, type_name TEXT, " +
            "is_nullable INTEGER, is_identity INTEGER, seed INTEGER, increment INTEGER, default_sql TEXT);";

        public void EnsureLoaded(SqliteConnection c)
        {
            lock (this)
            {
                if (!loaded) Reload(c);
            }
        }

        public void Reload(SqliteConnection c)
        {
            lock (this)
            {
                Tables.Clear();
                Routines.Clear();
                using (var cmd = c.CreateCommand())
                {
                    cmd.CommandText = "SELECT object_id, name, type, definition, ident_current FROM __tsql_objects";
                    using var r = cmd.ExecuteReader();
                    while (r.Read())
                    {
                        string type = r.GetString(2).Trim();
                        if (type == "U" || type == "V")
                            Tables[r.GetString(1)] = new TableInfo
                            {
                                ObjectId = r.GetInt32(0), Name = r.GetString(1), SqlName = Session.Quote(r.GetString(1)), IsView = type == "V",
                                IdentCurrent = r.IsDBNull(4) ? (long?)null : r.GetInt64(4)
                            };
                        else
                            Routines[r.GetString(1)] = new RoutineInfo { ObjectId = r.GetInt32(0), Name = r.GetString(1), Type = type, Definition = r.IsDBNull(3) ? "" : r.GetString(3) };
                    }
                }
                var byId = Tables.Values.ToDictionary(t => t.ObjectId);
                using (var cmd = c.CreateCommand())
                {
                    cmd.CommandText = "SELECT object_id, name, type_name, is_nullable, is_identity, seed, increment, default_sql FROM __tsql_columns ORDER BY object_id, column_id";
                    using var r = cmd.ExecuteReader();
                    while (r.Read())
                    {
                        if (!byId.TryGetValue(r.GetInt32(0), out var t)) continue;
                        t.Columns.Add(new ColumnInfo
                        {
                            Name = r.GetString(1), Type = SqlType.Parse(r.GetString(2)), Nullable = r.GetInt64(3) != 0, Identity = r.GetInt64(4) != 0,
                            Seed = r.GetInt64(5), Increment = r.GetInt64(6), Default = r.IsDBNull(7) ? null : r.GetString(7)
                        });
                    }
                }
                loaded = true;
            }
        }

        /// <summary>Writes a table's (or view's) catalog rows; the SQLite table itself is made by the caller.</summary>
        public void SaveTable(SqliteConnection c, TableInfo t)
        {
            lock (this)
            {
                string now = Conv.FormatDate(DateTime.Now);
                if (t.ObjectId == 0)
                {
                    Session.Exec(c, "INSERT INTO __tsql_objects(name, type, create_date, modify_date) VALUES (@n, @t, @d, @d)", ("@n", t.Name), ("@t", t.IsView ? "V" : "U"), ("@d", now));
                    t.ObjectId = (int)(long)Session.Scalar(c, "SELECT last_insert_rowid()");
                }
                Session.Exec(c, "UPDATE __tsql_objects SET ident_current = @i, modify_date = @d WHERE object_id = @o", ("@i", t.IdentCurrent), ("@d", now), ("@o", t.ObjectId));
                Session.Exec(c, "DELETE FROM __tsql_columns WHERE object_id = @o", ("@o", t.ObjectId));
                for (int i = 0; i < t.Columns.Count; i++)
                {
                    var col = t.Columns[i];
                    Session.Exec(c, "INSERT INTO __tsql_columns VALUES (@o, @i, @n, @t, @nu, @id, @s, @inc, @d)", ("@o", t.ObjectId), ("@i", i + 1), ("@n", col.Name),
                        ("@t", col.Type.ToString()), ("@nu", col.Nullable ? 1 : 0), ("@id", col.Identity ? 1 : 0), ("@s", col.Seed), ("@inc", col.Increment), ("@d", col.Default));
                }
                Tables[t.Name] = t;
            }
        }

        public void DropObject(SqliteConnection c, string name)
        {
            lock (this)
            {
                Session.Exec(c, "DELETE FROM __tsql_columns WHERE object_id IN (SELECT object_id FROM __tsql_objects WHERE name = @n)", ("@n", name));
                Session.Exec(c, "DELETE FROM __tsql_objects WHERE name = @n", ("@n", name));
                Tables.Remove(name);
                Routines.Remove(name);
            }
        }

        public void SaveRoutine(SqliteConnection c, string name, string type, string definition)
        {
            lock (this)
            {
                string now = Conv.FormatDate(DateTime.Now);
                if (Routines.TryGetValue(name, out var old))
                {
                    Session.Exec(c, "UPDATE __tsql_objects SET definition = @d, type = @t, modify_date = @m WHERE object_id = @o", ("@d", definition), ("@t", type), ("@m", now), ("@o", old.ObjectId));
                    old.Definition = definition;
                    old.Type = type;
                    old.Parsed = null;
                    return;
                }
                Session.Exec(c, "INSERT INTO __tsql_objects(name, type, definition, create_date, modify_date) VALUES (@n, @t, @d, @m, @m)", ("@n", name), ("@t", type), ("@d", definition), ("@m", now));
                int id = (int)(long)Session.Scalar(c, "SELECT last_insert_rowid()");
                Routines[name] = new RoutineInfo { Name = name, ObjectId = id, Type = type, Definition = definition };
            }
        }
    }

    /// <summary>The server: settings, the data folder and its databases.</summary>
    public sealed class Engine
    {
        /// <summary>
        /// The version is fixed: VersionText reports 11.00.7001, with the minor part padded to two
        /// digits. A real server reports its own build.
        /// </summary>
        public const byte VersionMajor = 11;
        public const byte VersionMinor = 0;
        public const ushort VersionBuild = 7001;
        public static string VersionText => VersionMajor + "." + VersionMinor.ToString("00") + "." + VersionBuild;

        public string DataDir;
        public string User = "sa";
        public string Password = "StandIn#2024";
        readonly Dictionary<string, Database> databases = new Dictionary<string, Database>(StringComparer.OrdinalIgnoreCase);
        int spid = 50;

        public Engine(string dataDir)
        {
            DataDir = System.IO.Path.GetFullPath(dataDir);
            Directory.CreateDirectory(DataDir);
            if (!DatabaseExists("master")) CreateDatabase("master");
        }

        public int NextSpid() { lock (this) return ++spid; }

        public IEnumerable<string> DatabaseNames() =>
            Directory.GetFiles(DataDir, "*.sqlite").Select(f => System.IO.Path.GetFileNameWithoutExtension(f)).OrderBy(n => n, StringComparer.OrdinalIgnoreCase);

        public bool DatabaseExists(string name) => DatabaseNames().Any(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));

        public string CanonicalName(string name) => DatabaseNames().FirstOrDefault(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)) ?? name;

        public Database Get(string name)
        {
            lock (databases)
            {
                if (!DatabaseExists(name)) throw new TsqlError(911, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
                name = CanonicalName(name);
                if (!databases.TryGetValue(name, out var db))
                {
                    db = new Database { Name = name, Path = System.IO.Path.Combine(DataDir, name + ".sqlite") };
                    databases[name] = db;
                }
                return db;
            }
        }

        public void CreateDatabase(string name)
        {
            if (name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 || name.Contains(".."))
                throw new TsqlError(15151, "The stand-in cannot use '" + name + "' as a database name.");
            if (DatabaseExists(name)) throw new TsqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
            string path = System.IO.Path.Combine(DataDir, name + ".sqlite");
            using var c = new SqliteConnection("Data Source=" + path);
            c.Open();
            Session.Exec(c, "PRAGMA journal_mode=WAL");
            Session.Exec(c, Database.MetaSchema);
        }

        public void DropDatabase(string name)
        {
            var db = Get(name);
            lock (databases) databases.Remove(db.Name);
            SqliteConnection.ClearAllPools();
            foreach (var suffix in new[] { "", "-wal", "-shm" })
                if (File.Exists(db.Path + suffix)) File.Delete(db.Path + suffix);
        }
    }

    /// <summary>The catalog views (sys.*, INFORMATION_SCHEMA.*) as SQLite temp views over the __tsql tables.</summary>
    public static class CatalogViews
    {
        static string TypeCase(string column)
        {
            var names = new[] { "bigint", "int", "smallint", "tinyint", "bit", "decimal", "numeric", "money", "smallmoney", "float", "real", "datetime",
                "datetime2", "smalldatetime", "date", "time", "datetimeoffset", "uniqueidentifier", "nvarchar", "varchar", "nchar", "char", "ntext", "text",
                "varbinary", "binary", "image", "xml", "timestamp" };
            // Types not in this list get 231, the system_type_id of nvarchar. sys.columns and
            // sys.types therefore report any other type as nvarchar, while SQL Server gives each
            // type its own id.
            return "CASE " + string.Join(" ", names.Select(n => "WHEN " + column + " = '" + n + "' OR " + column + " LIKE '" + n + "(%' THEN " + SqlType.SystemTypeId(n))) + " ELSE 231 END";
        }

        static readonly string[] ObjectColumns =
        {
            "name:nvarchar(128)", "object_id:int", "principal_id:int", "schema_id:int", "parent_object_id:int", "type:char(2)", "type_desc:nvarchar(60)",
            "create_date:datetime", "modify_date:datetime", "is_ms_shipped:bit"
        };

        public static readonly Dictionary<string, (string Sql, string[] Columns)> Views = new Dictionary<string, (string, string[])>(StringComparer.OrdinalIgnoreCase)
        {
            // These views do less than SQL Server's. sys.schemas has only dbo. sys.indexes is
            // always empty (WHERE 0), though SQL Server gives each table at least one row.
            // sys.columns reports is_computed 0 and default_object_id 0 even where a default is
            // stored. sys.databases shows every database as ONLINE with SIMPLE recovery, and
            // sys.sysdatabases gives an empty filename.
            ["sys.objects"] = (ObjectsSql("1=1"), ObjectColumns),
            ["sys.all_objects"] = (ObjectsSql("1=1"), ObjectColumns),
            ["sys.tables"] = (ObjectsSql("type = 'U'"), ObjectColumns),
            ["sys.views"] = (ObjectsSql("type = 'V'"), ObjectColumns),
            ["sys.procedures"] = (ObjectsSql("type = 'P'"), ObjectColumns),
            ["sys.sysobjects"] = ("SELECT name, object_id AS id, CASE type WHEN 'U' THEN 'U ' WHEN 'V' THEN 'V ' WHEN 'P' THEN 'P ' ELSE type END AS xtype, " +
                "CASE type WHEN 'U' THEN 'U ' WHEN 'V' THEN 'V ' WHEN 'P' THEN 'P ' ELSE type END AS type, 1 AS uid, create_date AS crdate FROM __tsql_objects",
                new[] { "name:nvarchar(128)", "id:int", "xtype:char(2)", "type:char(2)", "uid:smallint", "crdate:datetime" }),
            ["sys.schemas"] = ("SELECT 'dbo' AS name, 1 AS schema_id, 1 AS principal_id", new[] { "name:nvarchar(128)", "schema_id:int", "principal_id:int" }),
            ["sys.columns"] = ("SELECT c.object_id, c.name, c.column_id, " + TypeCase("c.type_name") + " AS system_type_id, " + TypeCase("c.type_name") +
                " AS user_type_id, tsql_max_length(c.type_name) AS max_length, tsql_type_part(c.type_name, 'precision') AS precision, " +
                "tsql_type_part(c.type_name, 'scale') AS scale, c.is_nullable, c.is_identity, 0 AS is_computed, 0 AS default_object_id FROM __tsql_columns c",
                new[] { "object_id:int", "name:nvarchar(128)", "column_id:int", "system_type_id:tinyint", "user_type_id:int", "max_length:smallint",
                    "precision:tinyint", "scale:tinyint", "is_nullable:bit", "is_identity:bit", "is_computed:bit", "default_object_id:int" }),
            ["sys.types"] = ("SELECT DISTINCT tsql_type_part(type_name, 'name') AS name, " + TypeCase("type_name") + " AS system_type_id, " + TypeCase("type_name") +
                " AS user_type_id FROM __tsql_columns", new[] { "name:nvarchar(128)", "system_type_id:tinyint", "user_type_id:int" }),
            ["sys.indexes"] = ("SELECT object_id, NULL AS name, 0 AS index_id, 0 AS type, 0 AS is_primary_key, 0 AS is_unique FROM __tsql_objects WHERE 0",
                new[] { "object_id:int", "name:nvarchar(128)", "index_id:int", "type:tinyint", "is_primary_key:bit", "is_unique:bit" }),
            ["INFORMATION_SCHEMA.TABLES"] = ("SELECT tsql_db_name() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, " +
                "CASE type WHEN 'V' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM __tsql_objects WHERE type IN ('U', 'V')",
                new[] { "TABLE_CATALOG:nvarchar(128)", "TABLE_SCHEMA:nvarchar(128)", "TABLE_NAME:nvarchar(128)", "TABLE_TYPE:varchar(10)" }),
            ["INFORMATION_SCHEMA.COLUMNS"] = ("SELECT tsql_db_name() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, o.name AS TABLE_NAME, c.name AS COLUMN_NAME, " +
                "c.column_id AS ORDINAL_POSITION, c.default_sql AS COLUMN_DEFAULT, CASE WHEN c.is_nullable THEN 'YES' ELSE 'NO' END AS IS_NULLABLE, " +
                "tsql_type_part(c.type_name, 'name') AS DATA_TYPE, tsql_type_part(c.type_name, 'length') AS CHARACTER_MAXIMUM_LENGTH, " +
                "tsql_type_part(c.type_name, 'precision') AS NUMERIC_PRECISION, tsql_type_part(c.type_name, 'scale') AS NUMERIC_SCALE " +
                "FROM __tsql_columns c JOIN __tsql_objects o ON o.object_id = c.object_id",
                new[] { "TABLE_CATALOG:nvarchar(128)", "TABLE_SCHEMA:nvarchar(128)", "TABLE_NAME:nvarchar(128)", "COLUMN_NAME:nvarchar(128)",
                    "ORDINAL_POSITION:int", "COLUMN_DEFAULT:nvarchar(4000)", "IS_NULLABLE:varchar(3)", "DATA_TYPE:nvarchar(128)",
                    "CHARACTER_MAXIMUM_LENGTH:int", "NUMERIC_PRECISION:tinyint", "NUMERIC_SCALE:int" }),
            ["INFORMATION_SCHEMA.ROUTINES"] = ("SELECT tsql_db_name() AS ROUTINE_CATALOG, 'dbo' AS ROUTINE_SCHEMA, name AS ROUTINE_NAME, " +
                "CASE type WHEN 'P' THEN 'PROCEDURE' ELSE 'FUNCTION' END AS ROUTINE_TYPE, definition AS ROUTINE_DEFINITION FROM __tsql_objects WHERE type IN ('P', 'FN', 'IF', 'TF')",
                new[] { "ROUTINE_CATALOG:nvarchar(128)", "ROUTINE_SCHEMA:nvarchar(128)", "ROUTINE_NAME:nvarchar(128)", "ROUTINE_TYPE:nvarchar(20)", "ROUTINE_DEFINITION:nvarchar(max)" }),
            ["sys.databases"] = ("SELECT name, database_id, create_date, 0 AS state, 'ONLINE' AS state_desc, 'SIMPLE' AS recovery_model_desc FROM temp.__databases",
                new[] { "name:nvarchar(128)", "database_id:int", "create_date:datetime", "state:tinyint", "state_desc:nvarchar(60)", "recovery_model_desc:nvarchar(60)" }),
            ["sys.sysdatabases"] = ("SELECT name, database_id AS dbid, create_date AS crdate, '' AS filename FROM temp.__databases",
                new[] { "name:nvarchar(128)", "dbid:smallint", "crdate:datetime", "filename:nvarchar(260)" }),
        };

        static string ObjectsSql(string where) =>
            "SELECT name, object_id, NULL AS principal_id, 1 AS schema_id, 0 AS parent_object_id, type, CASE type WHEN 'U' THEN 'USER_TABLE' " +
            "WHEN 'V' THEN 'VIEW' WHEN 'P' THEN 'SQL_STORED_PROCEDURE' WHEN 'FN' THEN 'SQL_SCALAR_FUNCTION' WHEN 'IF' THEN 'SQL_INLINE_TABLE_VALUED_FUNCTION' " +
            "ELSE 'SQL_TABLE_VALUED_FUNCTION' END AS type_desc, create_date, modify_date, 0 AS is_ms_shipped FROM __tsql_objects WHERE " + where;

        public static string SqlName(string key) => Session.Quote("catalog_" + key.Replace('.', '_').ToLowerInvariant());

        public static List<ResultColumn> Columns(string key) =>
            Views[key].Columns.Select(c => new ResultColumn(c.Split(':')[0], SqlType.Parse(c.Split(':')[1]))).ToList();

        public static void Create(SqliteConnection c)
        {
            Session.Exec(c, "CREATE TEMP TABLE IF NOT EXISTS __databases(name TEXT COLLATE NOCASE, database_id INTEGER, create_date TEXT)");
            foreach (var kv in Views) Session.Exec(c, "CREATE TEMP VIEW IF NOT EXISTS " + SqlName(kv.Key) + " AS " + kv.Value.Sql);
        }

        public static void RefreshDatabases(SqliteConnection c, Engine engine)
        {
            Session.Exec(c, "DELETE FROM temp.__databases");
            // database_id is numbered from 1 in name order each time the list is refreshed. The
            // ids therefore shift when a database is created or dropped, and master need not be 1,
            // unlike SQL Server's fixed ids. create_date is the creation time of the database's
            // file.
            int id = 1;
            foreach (var name in engine.DatabaseNames())
            {
                var created = File.GetCreationTime(System.IO.Path.Combine(engine.DataDir, name + ".sqlite"));
                Session.Exec(c, "INSERT INTO temp.__databases VALUES (@n, @i, @d)", ("@n", name), ("@i", id++), ("@d", Conv.FormatDate(created)));
            }
        }
    }
}
