// Part of a stand-in for Microsoft SQL Server: one login's session, which runs T-SQL batches, procedures and transactions.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn
{
    public sealed class Variable
    {
        public SqlType Type;
        public object Value;
        public TableInfo Table;
    }

    public sealed class Frame
    {
        public readonly Dictionary<string, Variable> Vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
        public readonly List<TableInfo> OwnedTables = new List<TableInfo>();
        public object ReturnValue;
        public object ScopeIdentity;
    }

    public enum Flow { Normal, Break, Continue, Return }

    /// <summary>Collects result sets instead of sending them (INSERT ... EXEC, functions).</summary>
    public sealed class CaptureSink : IResultSink
    {
        public readonly List<ResultSet> Sets = new List<ResultSet>();
        public void Rows(ResultSet rs) => Sets.Add(rs);
        public void Done(long? count, bool select) { }
        public void Message(int number, string text) { }
        public void DatabaseChanged(string oldName, string newName) { }
        public void TransactionChanged(byte kind, long id) { }
    }

    public sealed partial class Session : IDisposable
    {
        public readonly Engine Engine;
        public Database Db;
        public SqliteConnection Connection;
        public readonly string User;
        public readonly string AppName;
        public readonly int Spid;
        readonly string loginDb;
        Frame frame = new Frame();
        IResultSink sink;
        public int NestLevel;
        public object LastIdentity;
        public long RowCount;
        public int TranCount;
        public int LastErrorNumber;
        public TsqlError CaughtError;
        bool noCount;
        bool fmtOnly;
        bool sqliteTransaction;
        bool userTransaction;
        long transactionId;
        int savepoints;
        int tempCounter;
        readonly Dictionary<string, TableInfo> temps = new Dictionary<string, TableInfo>(StringComparer.OrdinalIgnoreCase);
        readonly List<TableInfo> statementTables = new List<TableInfo>();
        static readonly object DefaultMarker = new object();

        public Session(Engine engine, string user, string database, string appName)
        {
            Engine = engine;
            User = user;
            AppName = appName;
            Spid = engine.NextSpid();
            loginDb = database;
            Open(database);
        }

        public object ScopeIdentity => frame.ScopeIdentity;

        volatile bool cancelled;

        /// <summary>Attention from the client: stop the running batch at the next statement.</summary>
        public void Cancel()
        {
            cancelled = true;
            try { var h = Connection?.Handle; if (h != null) SQLitePCL.raw.sqlite3_interrupt(h); } catch (Exception) { }
        }

        public void ClearCancel() => cancelled = false;

        void CheckCancel()
        {
            if (cancelled) throw new TsqlError(3617, "The batch was cancelled by the client (attention).", 11);
        }

        public static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

        public static void Exec(SqliteConnection c, string sql, params (string, object)[] ps)
        {
            using var cmd = c.CreateCommand();
            cmd.CommandText = sql;
            foreach (var (n, v) in ps) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
            cmd.ExecuteNonQuery();
        }

        public static object Scalar(SqliteConnection c, string sql, params (string, object)[] ps)
        {
            using var cmd = c.CreateCommand();
            cmd.CommandText = sql;
            foreach (var (n, v) in ps) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
            var r = cmd.ExecuteScalar();
            return r is DBNull ? null : r;
        }

        void Exec(string sql) => Exec(Connection, sql);

        void Open(string database)
        {
            var db = Engine.Get(database);
            var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = db.Path, DefaultTimeout = 60, Pooling = false }.ToString());
            c.Open();
            Exec(c, "PRAGMA journal_mode=WAL; PRAGMA synchronous=NORMAL; PRAGMA busy_timeout=60000;");
            Exec(c, Database.MetaSchema);
            Functions.Register(c, this);
            CatalogViews.Create(c);
            db.EnsureLoaded(c);
            Connection?.Dispose();
            Connection = c;
            Db = db;
            temps.Clear();
        }

        public void Dispose()
        {
            try { Connection?.Dispose(); } catch (Exception) { }
        }

        /// <summary>Connection-pool reuse (sp_reset_connection): back to the login's state.</summary>
        public void Reset()
        {
            if (sqliteTransaction) { try { Exec("ROLLBACK"); } catch (SqliteException) { } Db.Reload(Connection); }
            sqliteTransaction = userTransaction = false;
            TranCount = 0;
            noCount = false;
            fmtOnly = false;
            foreach (var t in temps.Values.ToList()) DropSqliteTable(t);
            temps.Clear();
            frame = new Frame();
            if (!string.Equals(Db.Name, loginDb, StringComparison.OrdinalIgnoreCase)) Open(loginDb);
        }

        // ---------------- entry points ----------------

        public static IList<TSqlStatement> Parse(string sql)
        {
            // Batches are always parsed with quoted identifiers on. SET QUOTED_IDENTIFIER OFF,
            // which SQL Server honours, does not change how double-quoted text is read here.
            var parser = new TSql160Parser(true);
            var fragment = parser.Parse(new StringReader(sql), out IList<ParseError> errors);
            if (errors.Count > 0)
                throw new TsqlError(102, errors[0].Message + " (line " + errors[0].Line + ")", 15);
            // The parser splits on GO and all batches are flattened into one list, so text
            // containing GO runs as one batch here. SQL Server itself rejects GO as a syntax
            // error.
            return ((TSqlScript)fragment).Batches.SelectMany(b => b.Statements).ToList();
        }

        public void ExecuteBatch(string sql, IResultSink output)
        {
            sink = output;
            var statements = Parse(sql);
            try
            {
                Run(statements);
            }
            finally
            {
                EndStatement();
            }
        }

        public int ExecuteRpc(string name, List<RpcParam> ps, IResultSink output)
        {
            sink = output;
            try
            {
                string plain = PlainName(name);
                // A parameter sent as "default" counts as not supplied: the procedure's default applies, and
                // without one the call fails with error 201, as on SQL Server.
                var all = ps.Select(p => new ProcArg { Name = string.IsNullOrEmpty(p.Name) ? null : p.Name, Value = p.Default && !p.Output ? DefaultMarker : Conv.Normalize(p.Value), Output = p.Output }).ToList();
                switch (plain.ToLowerInvariant())
                {
                    case "sp_executesql":
                        ExecuteSql(all);
                        CopyOutputs(ps, all);
                        return 0;
                    case "sp_prepexec": case "sp_prepare":
                    {
                        if (ps.Count < 3) throw new TsqlError(8144, "Procedure or function " + plain + " has too few arguments specified.");
                        int handle = ++prepareCounter;
                        prepared[handle] = (Conv.ToText(all[2].Value), Conv.ToText(all[1].Value));
                        ps[0].Value = (long)handle;
                        if (plain.Equals("sp_prepexec", StringComparison.OrdinalIgnoreCase))
                        {
                            var args = new List<ProcArg> { all[2], all[1] };
                            args.AddRange(all.Skip(3));
                            ExecuteSql(args);
                            CopyOutputs(ps, all, 1);
                        }
                        return 0;
                    }
                    case "sp_execute":
                    {
                        int handle = (int)Conv.ToLong(all[0].Value, SqlType.Int);
                        if (!prepared.TryGetValue(handle, out var stmt)) throw new TsqlError(8179, "Could not find prepared statement with handle " + handle + ".");
                        var args = new List<ProcArg> { new ProcArg { Value = stmt.Sql }, new ProcArg { Value = stmt.Declaration } };
                        args.AddRange(all.Skip(1));
                        ExecuteSql(args);
                        CopyOutputs(ps, all, 1);
                        return 0;
                    }
                    case "sp_unprepare":
                        prepared.Remove((int)Conv.ToLong(all[0].Value, SqlType.Int));
                        return 0;
                }
                int status = CallProcedure(plain, all);
                CopyOutputs(ps, all);
                return status;
            }
            finally
            {
                EndStatement();
            }
        }

        readonly Dictionary<int, (string Sql, string Declaration)> prepared = new Dictionary<int, (string, string)>();
        int prepareCounter;

        static void CopyOutputs(List<RpcParam> ps, List<ProcArg> args, int from = 0)
        {
            for (int i = from; i < ps.Count; i++) if (ps[i].Output) ps[i].Value = args[i].Value;
        }

        void EndStatement()
        {
            foreach (var t in statementTables) DropSqliteTable(t);
            statementTables.Clear();
        }

        void Run(IList<TSqlStatement> statements)
        {
            var flow = ExecList(statements);
            // A stray CONTINUE also gets number 135 and the BREAK text here, where SQL Server
            // reports CONTINUE as its own error, 136.
            if (flow == Flow.Break || flow == Flow.Continue) throw new TsqlError(135, "Cannot use a BREAK statement outside the scope of a WHILE statement.");
        }

        Flow RunInFrame(Frame f, IList<TSqlStatement> statements)
        {
            var saved = frame;
            bool savedNoCount = noCount;
            frame = f;
            NestLevel++;
            try
            {
                return ExecList(statements);
            }
            finally
            {
                NestLevel--;
                foreach (var t in f.OwnedTables) DropSqliteTable(t);
                frame = saved;
                noCount = savedNoCount;
            }
        }

        // ---------------- transactions ----------------

        public void BeginTransaction(IResultSink output)
        {
            if (TranCount == 0)
            {
                if (!sqliteTransaction)
                {
                    // BEGIN IMMEDIATE takes SQLite's single write lock for the whole database
                    // file. Any other session's write therefore waits until this transaction ends,
                    // unlike SQL Server's row and page locks.
                    Exec("BEGIN IMMEDIATE");
                    sqliteTransaction = true;
                    userTransaction = true;
                }
                transactionId++;
                output.TransactionChanged(8, transactionId);
            }
            TranCount++;
        }

        public void Commit(IResultSink output)
        {
            if (TranCount == 0) throw new TsqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            TranCount--;
            if (TranCount == 0)
            {
                if (userTransaction)
                {
                    Exec("COMMIT");
                    sqliteTransaction = userTransaction = false;
                }
                output.TransactionChanged(9, transactionId);
            }
        }

        public void Rollback(IResultSink output)
        {
            if (TranCount == 0) throw new TsqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            TranCount = 0;
            if (userTransaction)
            {
                Exec("ROLLBACK");
                sqliteTransaction = userTransaction = false;
                Db.Reload(Connection);
            }
            output.TransactionChanged(10, transactionId);
        }

        /// <summary>Runs one statement's changes all or nothing.</summary>
        T Atomic<T>(Func<T> body)
        {
            if (sqliteTransaction)
            {
                string sp = "sp" + (++savepoints);
                Exec("SAVEPOINT " + sp);
                try
                {
                    var r = body();
                    Exec("RELEASE " + sp);
                    return r;
                }
                catch
                {
                    Exec("ROLLBACK TO " + sp);
                    Exec("RELEASE " + sp);
                    Db.Reload(Connection);
                    throw;
                }
            }
            Exec("BEGIN IMMEDIATE");
            sqliteTransaction = true;
            try
            {
                var r = body();
                if (userTransaction) return r;
                Exec("COMMIT");
                sqliteTransaction = false;
                return r;
            }
            catch
            {
                if (!userTransaction)
                {
                    Exec("ROLLBACK");
                    sqliteTransaction = false;
                    Db.Reload(Connection);
                }
                throw;
            }
        }

        void Atomic(Action body) => Atomic(() => { body(); return 0; });

        // ---------------- names and objects ----------------

        public static string PlainName(string name)
        {
            // Server, database and schema parts are dropped, so dbo.T and other.T resolve to the
            // same name here, where SQL Server keeps schemas apart.
            string n = name.Trim();
            int dot = n.LastIndexOf('.');
            if (dot >= 0) n = n.Substring(dot + 1);
            return n.Trim('[', ']', '"');
        }

        public TableInfo Table(string name)
        {
            lock (Db) return Db.Tables.TryGetValue(name, out var t) ? t : null;
        }

        public TableInfo TempTable(string name) => temps.TryGetValue(name, out var t) ? t : null;

        public RoutineInfo Routine(string name)
        {
            lock (Db) return Db.Routines.TryGetValue(PlainName(name), out var r) ? r : null;
        }

        public TSqlStatement Parsed(RoutineInfo r)
        {
            if (r.Parsed == null)
            {
                var list = Parse(r.Definition);
                r.Parsed = list.FirstOrDefault();
            }
            return r.Parsed;
        }

        public Variable Variable(string name)
        {
            if (frame.Vars.TryGetValue(name, out var v) && v.Table == null) return v;
            throw new TsqlError(137, "Must declare the scalar variable \"" + name + "\".");
        }

        public TableInfo TableVariable(string name)
        {
            if (frame.Vars.TryGetValue(name, out var v) && v.Table != null) return v.Table;
            throw new TsqlError(1087, "Must declare the table variable \"" + name + "\".");
        }

        public Translator NewTranslator() => new Translator(this) { Scope = new Scope() };

        // ---------------- evaluation ----------------

        public List<object[]> Query(string sql, Dictionary<string, object> ps, List<string> names = null)
        {
            try
            {
                using var cmd = Connection.CreateCommand();
                cmd.CommandText = sql;
                foreach (var kv in ps) cmd.Parameters.AddWithValue(kv.Key, kv.Value ?? DBNull.Value);
                using var r = cmd.ExecuteReader();
                if (names != null) for (int i = 0; i < r.FieldCount; i++) names.Add(r.GetName(i));
                var rows = new List<object[]>();
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    r.GetValues(row);
                    for (int i = 0; i < row.Length; i++) if (row[i] is DBNull) row[i] = null;
                    rows.Add(row);
                }
                return rows;
            }
            catch (SqliteException e)
            {
                throw Map(e);
            }
        }

        public static TsqlError Map(SqliteException e)
        {
            string m = e.Message;
            int at = m.IndexOf("[tsql:", StringComparison.Ordinal);
            if (at >= 0)
            {
                int end = m.IndexOf(']', at);
                int number = int.Parse(m.Substring(at + 6, end - at - 6));
                string text = m.Substring(end + 1).Trim().TrimEnd('\'', '.');
                return new TsqlError(number, text.EndsWith(".") ? text : text + ".");
            }
            string detail = m.Contains('\'') ? m.Substring(m.IndexOf('\'') + 1).TrimEnd('.', '\'') : m;
            int hint = detail.IndexOf(" - should this be", StringComparison.Ordinal);
            if (hint > 0) detail = detail.Substring(0, hint);
            detail = detail.Replace("\"", "");
            if (detail.StartsWith("no such table: ")) return new TsqlError(208, "Invalid object name '" + detail.Substring(15) + "'.");
            if (detail.StartsWith("no such column: ")) return new TsqlError(207, "Invalid column name '" + detail.Substring(16) + "'.");
            if (detail.StartsWith("ambiguous column name: ")) return new TsqlError(209, "Ambiguous column name '" + detail.Substring(23) + "'.");
            if (detail.Contains("UNIQUE constraint failed")) return new TsqlError(2627, "Violation of a unique constraint: " + detail + ".", 14);
            // SQLite busy and locked errors, which arrive after the 60-second busy timeout, are
            // reported as deadlock 1205. SQL Server uses 1205 only for real deadlocks and 1222 for
            // lock timeouts.
            if (e.SqliteErrorCode == 5 || e.SqliteErrorCode == 6) return new TsqlError(1205, "Transaction was deadlocked on lock resources with another process (" + detail + "). Rerun the transaction.", 13);
            return new TsqlError(50000, "The SQL Server stand-in failed to run a statement: " + detail);
        }

        /// <summary>Evaluates one expression in the current frame.</summary>
        public object Eval(ScalarExpression e, SqlType type = null)
        {
            var tr = NewTranslator();
            string sql = "SELECT " + tr.Expr(e, out _);
            var rows = Query(sql, tr.Params);
            return Conv.ToStore(rows[0][0], type);
        }

        public bool EvalBool(BooleanExpression b)
        {
            var tr = NewTranslator();
            string sql = "SELECT CASE WHEN " + tr.Bool(b) + " THEN 1 ELSE 0 END";
            return (long)Query(sql, tr.Params)[0][0] == 1;
        }

        /// <summary>Runs a query and fills in result column types that nothing declared from the values.</summary>
        ResultSet RunQuery(string sql, Dictionary<string, object> ps, List<ResultColumn> cols)
        {
            var names = new List<string>();
            var rows = Query(sql, ps, names);
            var rs = new ResultSet { Rows = rows };
            for (int i = 0; i < names.Count; i++)
            {
                var c = cols != null && cols.Count == names.Count ? cols[i] : new ResultColumn(names[i].StartsWith("__c") ? "" : names[i], null);
                var type = c.Type;
                if (type == null)
                {
                    var values = rows.Select(r => r[i]).Where(v => v != null).ToList();
                    // Undeclared column types are guessed from the returned values, where SQL
                    // Server reports the declared type. A column with only NULLs becomes int, and
                    // text becomes nvarchar(4000), or nvarchar(max) once any value is longer than
                    // 4000 characters, for example 5000 characters.
                    if (values.Count == 0) type = SqlType.Int;
                    else if (values.Any(v => v is string)) type = new SqlType("nvarchar", Math.Max(1, values.Max(v => Conv.ToText(v).Length)) > 4000 ? -1 : 4000);
                    else if (values.Any(v => v is double)) type = SqlType.Float;
                    else if (values.Any(v => v is byte[])) type = new SqlType("varbinary", -1);
                    else type = values.All(v => (long)v >= int.MinValue && (long)v <= int.MaxValue) ? SqlType.Int : SqlType.BigInt;
                }
                rs.Columns.Add(new ResultColumn(c.Name, type));
            }
            return rs;
        }

        void Assign(string name, object value, AssignmentKind kind = AssignmentKind.Equals)
        {
            var v = Variable(name);
            if (kind != AssignmentKind.Equals)
            {
                object old = v.Value;
                value = kind switch
                {
                    AssignmentKind.AddEquals => Functions.Add(old, value),
                    AssignmentKind.SubtractEquals => Functions.Sub(old, value),
                    AssignmentKind.MultiplyEquals => old == null || value == null ? null : (object)(Conv.ToDouble(old) * Conv.ToDouble(value)),
                    AssignmentKind.DivideEquals => old == null || value == null ? null : (object)(Conv.ToDouble(old) / Conv.ToDouble(value)),
                    _ => throw Translator.NotSupported("this compound assignment")
                };
            }
            v.Value = Conv.ToStore(value, v.Type);
        }

        public void Output(ResultSet rs, bool select)
        {
            sink.Rows(rs);
            RowCount = rs.Rows.Count;
            sink.Done(noCount ? (long?)null : rs.Rows.Count, select);
        }

        void Done(long count)
        {
            RowCount = count;
            sink.Done(noCount ? (long?)null : count, false);
        }
    }
}
