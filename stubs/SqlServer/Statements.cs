// Part of a stand-in for Microsoft SQL Server: runs T-SQL statements (control flow, DML, DDL, procedures, functions).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn
{
    public sealed class ProcArg
    {
        public string Name;
        public object Value;
        public bool Output;
        public SqlType Type;
    }

    public sealed partial class Session
    {
        static string Q(string name) => Quote(name);

        static string Script(TSqlFragment f)
        {
            new Sql160ScriptGenerator().GenerateScript(f, out string text);
            return text;
        }

        Flow ExecList(IList<TSqlStatement> statements)
        {
            foreach (var st in statements)
            {
                CheckCancel();
                Flow f;
                try
                {
                    f = Exec(st);
                    LastErrorNumber = 0;
                }
                catch (SqliteException e)
                {
                    var mapped = Map(e);
                    LastErrorNumber = mapped.Number;
                    throw mapped;
                }
                catch (TsqlError e)
                {
                    LastErrorNumber = e.Number;
                    throw;
                }
                catch (Exception e) when (e is not OutOfMemoryException)
                {
                    Console.Error.WriteLine("internal error: " + e);
                    LastErrorNumber = 50000;
                    throw new TsqlError(50000, "The SQL Server stand-in failed on a " + st.GetType().Name + ": " + e.Message);
                }
                if (f != Flow.Normal) return f;
            }
            return Flow.Normal;
        }

        Flow Exec(TSqlStatement st)
        {
            if (fmtOnly && st is not SelectStatement && st is not PredicateSetStatement) return Flow.Normal;
            switch (st)
            {
                case SelectStatement sel: DoSelect(sel); break;
                case InsertStatement ins: DoInsert(ins); break;
                case UpdateStatement upd: DoUpdate(upd); break;
                case DeleteStatement del: DoDelete(del); break;
                case DeclareVariableStatement dv:
                    foreach (var d in dv.Declarations)
                    {
                        var type = SqlType.From(d.DataType);
                        frame.Vars[d.VariableName.Value] = new Variable { Type = type, Value = d.Value != null ? Eval(d.Value, type) : null };
                    }
                    break;
                case DeclareTableVariableStatement dt:
                    CreateTableVariable(dt.Body.VariableName.Value, dt.Body.Definition, frame);
                    break;
                case SetVariableStatement sv:
                    if (sv.Expression == null) throw Translator.NotSupported("this SET form");
                    Assign(sv.Variable.Name, Eval(sv.Expression), sv.AssignmentKind);
                    break;
                case IfStatement ifs:
                    if (EvalBool(ifs.Predicate)) return Exec(ifs.ThenStatement);
                    if (ifs.ElseStatement != null) return Exec(ifs.ElseStatement);
                    break;
                case WhileStatement ws:
                    while (EvalBool(ws.Predicate))
                    {
                        CheckCancel();
                        var f = Exec(ws.Statement);
                        if (f == Flow.Break) break;
                        if (f == Flow.Return) return f;
                    }
                    break;
                case BeginEndBlockStatement be: return ExecList(be.StatementList.Statements);
                case BreakStatement _: return Flow.Break;
                case ContinueStatement _: return Flow.Continue;
                case ReturnStatement rs:
                    frame.ReturnValue = rs.Expression != null ? Eval(rs.Expression) : null;
                    return Flow.Return;
                case PrintStatement ps:
                    sink.Message(0, Conv.ToText(Eval(ps.Expression)) ?? "");
                    break;
                case ExecuteStatement ex: DoExecute(ex.ExecuteSpecification, sink); break;
                case CreateTableStatement ct:
                    Atomic(() => CreateTable(ct.SchemaObjectName.BaseIdentifier.Value, ct.Definition));
                    break;
                case AlterTableAddTableElementStatement add: Atomic(() => AddElements(add)); break;
                case AlterTableDropTableElementStatement drop: Atomic(() => DropElements(drop)); break;
                case AlterTableAlterColumnStatement alter: Atomic(() => AlterColumn(alter)); break;
                // ALTER TABLE with CHECK or NOCHECK CONSTRAINT, and ALTER TABLE SET, are accepted
                // but do nothing in this stub. SQL Server enables or disables the named
                // constraints and applies the table option.
                case AlterTableConstraintModificationStatement _: break;
                case AlterTableSetStatement _: break;
                case DropTableStatement dt:
                    Atomic(() =>
                    {
                        foreach (var o in dt.Objects) DropTable(o.BaseIdentifier.Value, dt.IsIfExists);
                    });
                    break;
                case CreateIndexStatement ci: Atomic(() => CreateIndex(ci)); break;
                // DROP INDEX does nothing in this stub. SQL Server removes the index and raises an
                // error when it does not exist.
                case DropIndexStatement _: break;
                case ProcedureStatementBody proc:
                    if (proc is AlterProcedureStatement && Routine(proc.ProcedureReference.Name.BaseIdentifier.Value) == null)
                        throw new TsqlError(208, "Invalid object name '" + proc.ProcedureReference.Name.BaseIdentifier.Value + "'.");
                    SaveRoutine(proc.ProcedureReference.Name.BaseIdentifier.Value, "P", proc, proc is CreateProcedureStatement);
                    break;
                case FunctionStatementBody fn:
                {
                    string type = fn.ReturnType switch { ScalarFunctionReturnType _ => "FN", SelectFunctionReturnType _ => "IF", _ => "TF" };
                    SaveRoutine(fn.Name.BaseIdentifier.Value, type, fn, fn is CreateFunctionStatement);
                    break;
                }
                case ViewStatementBody view: Atomic(() => CreateView(view)); break;
                case DropObjectsStatement dobj:
                    Atomic(() =>
                    {
                        foreach (var o in dobj.Objects)
                        {
                            string n = o.BaseIdentifier.Value;
                            if (dobj is DropViewStatement && Table(n) is TableInfo v && v.IsView) { Exec("DROP VIEW IF EXISTS " + v.SqlName); Db.DropObject(Connection, n); }
                            else if (Routine(n) != null) Db.DropObject(Connection, n);
                            else if (!dobj.IsIfExists) throw new TsqlError(3701, "Cannot drop the object '" + n + "', because it does not exist or you do not have permission.", 11);
                        }
                    });
                    break;
                case UseStatement use: Use(use.DatabaseName.Value); break;
                case BeginTransactionStatement _: BeginTransaction(sink); break;
                case CommitTransactionStatement _: Commit(sink); break;
                case RollbackTransactionStatement _: Rollback(sink); break;
                // SAVE TRANSACTION records no savepoint in this stub. In SQL Server, a ROLLBACK
                // TRANSACTION that names the savepoint undoes only the work done after it.
                case SaveTransactionStatement _: break;
                case PredicateSetStatement pss:
                    // Only NOCOUNT and FMTONLY take effect; other options set by the same kind of
                    // statement, such as XACT_ABORT or ANSI_NULLS, are ignored here. In SQL
                    // Server, XACT_ABORT ON makes a run-time error roll back the whole
                    // transaction.
                    if ((pss.Options & SetOptions.NoCount) != 0) noCount = pss.IsOn;
                    if ((pss.Options & SetOptions.FmtOnly) != 0) fmtOnly = pss.IsOn;
                    break;
                // SET ROWCOUNT, SET TRANSACTION ISOLATION LEVEL and SET IDENTITY_INSERT are
                // accepted with no effect in this stub. In SQL Server, ROWCOUNT caps the rows a
                // statement processes, the isolation level governs locking, and IDENTITY_INSERT
                // must be ON before an explicit identity value can be inserted.
                case SetCommandStatement _: case SetTransactionIsolationLevelStatement _: case SetIdentityInsertStatement _:
                case SetRowCountStatement _: case SetOnOffStatement _: case SetErrorLevelStatement _: case SetTextSizeStatement _:
                    break;
                case BackupDatabaseStatement bk: Backup(bk); break;
                case CreateDatabaseStatement cd:
                    Engine.CreateDatabase(cd.DatabaseName.Value);
                    break;
                case DropDatabaseStatement dd:
                    foreach (var d in dd.Databases)
                    {
                        if (string.Equals(d.Value, Db.Name, StringComparison.OrdinalIgnoreCase))
                            throw new TsqlError(3702, "Cannot drop database \"" + d.Value + "\" because it is currently in use.");
                        if (Engine.DatabaseExists(d.Value)) Engine.DropDatabase(d.Value);
                        else if (!dd.IsIfExists) throw new TsqlError(3701, "Cannot drop the database '" + d.Value + "', because it does not exist or you do not have permission.", 11);
                    }
                    break;
                case TruncateTableStatement tt:
                    Atomic(() =>
                    {
                        var t = ResolveTarget(tt.TableName);
                        Exec("DELETE FROM " + t.SqlName);
                        if (t.IdentityColumn != null) { t.IdentCurrent = null; SaveIdentity(t); }
                    });
                    break;
                case TryCatchStatement tc:
                    try
                    {
                        return ExecList(tc.TryStatements.Statements);
                    }
                    catch (TsqlError e) when (e.Severity < 20)
                    {
                        var saved = CaughtError;
                        CaughtError = e;
                        try { return ExecList(tc.CatchStatements.Statements); }
                        finally { CaughtError = saved; }
                    }
                case RaiseErrorStatement re: RaiseError(re); break;
                case ThrowStatement th:
                    if (th.ErrorNumber == null) throw CaughtError ?? new TsqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block.");
                    throw new TsqlError((int)Conv.ToLong(Eval(th.ErrorNumber), SqlType.Int), Conv.ToText(Eval(th.Message)), 16, (byte)Conv.ToLong(Eval(th.State), SqlType.Int));
                // Only WAITFOR DELAY is handled; WAITFOR TIME falls through to the default branch
                // and is reported as unsupported. SQL Server waits until the given clock time.
                case WaitForStatement wf when wf.WaitForOption == WaitForOption.Delay:
                {
                    var delay = Conv.ToDateTime(Eval(wf.Parameter)).TimeOfDay;
                    var until = DateTime.UtcNow + delay;
                    while (DateTime.UtcNow < until)
                    {
                        CheckCancel();
                        System.Threading.Thread.Sleep(50);
                    }
                    break;
                }
                // GRANT, DENY, REVOKE, CREATE SCHEMA and CHECKPOINT are accepted and ignored in
                // this stub. SQL Server changes permissions, creates the schema, or flushes dirty
                // pages to disk.
                case GrantStatement _: case DenyStatement _: case RevokeStatement _: case CreateSchemaStatement _: case CheckpointStatement _:
                    break;
                default:
                    throw Translator.NotSupported("the statement " + st.GetType().Name.Replace("Statement", "").ToUpperInvariant());
            }
            return Flow.Normal;
        }

        void RaiseError(RaiseErrorStatement re)
        {
            object first = Eval(re.FirstParameter);
            string message = Conv.ToText(first);
            var args = re.OptionalParameters.Select(p => Eval(p)).ToList();
            int k = 0;
            // Each format specifier is replaced by the plain text of the next argument, and its
            // flags, width and precision are dropped, so %5d or %x gives the bare value. SQL
            // Server applies them printf-style, for example padding to the width or writing %x in
            // hexadecimal.
            message = System.Text.RegularExpressions.Regex.Replace(message ?? "", "%[-+ 0#]*\\d*(\\.\\d+)?[sdiuxXo]", m => k < args.Count ? Conv.ToText(args[k++]) ?? "(null)" : m.Value);
            int severity = (int)Conv.ToLong(Eval(re.SecondParameter), SqlType.Int);
            int state = (int)Conv.ToLong(Eval(re.ThirdParameter), SqlType.Int);
            // When the first argument is a number, its own text becomes the message here. SQL
            // Server looks that number up in sys.messages and raises an error if it is not defined
            // there.
            int number = first is long l ? (int)l : 50000;
            if (severity <= 10) { sink.Message(number, message); return; }
            throw new TsqlError(number, message, (byte)Math.Min(severity, 25), (byte)state);
        }

        void Use(string name)
        {
            if (!Engine.DatabaseExists(name)) throw new TsqlError(911, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
            string old = Db.Name;
            if (string.Equals(old, name, StringComparison.OrdinalIgnoreCase)) return;
            // USE inside an open transaction is refused by this stub. SQL Server allows changing
            // the database context within a transaction.
            if (TranCount > 0) throw Translator.NotSupported("USE inside a transaction");
            Open(name);
            sink.DatabaseChanged(old, Db.Name);
            sink.Message(5701, "Changed database context to '" + Db.Name + "'.");
        }

        // ---------------- SELECT ----------------

        void DoSelect(SelectStatement st)
        {
            var tr = NewTranslator();
            string sql = tr.Select(st, out var cols);
            var setVars = (st.QueryExpression as QuerySpecification)?.SelectElements.OfType<SelectSetVariable>().ToList();
            if (setVars != null && setVars.Count > 0)
            {
                var rows = Query(sql, tr.Params);
                foreach (var row in rows)
                    for (int i = 0; i < setVars.Count; i++) Assign(setVars[i].Variable.Name, row[i], setVars[i].AssignmentKind);
                RowCount = rows.Count;
                return;
            }
            var rs = RunQuery(fmtOnly ? "SELECT * FROM (" + sql + ") WHERE 0" : sql, tr.Params, cols);
            if (st.Into != null)
            {
                Atomic(() =>
                {
                    string name = st.Into.BaseIdentifier.Value;
                    var t = NewTable(name, rs.Columns.Select(c => new ColumnInfo { Name = c.Name, Type = c.Type }).ToList(), name.StartsWith("#"));
                    foreach (var row in rs.Rows) InsertRow(t, t.Columns, row);
                    SaveIdentity(t);
                });
                Done(rs.Rows.Count);
                return;
            }
            Output(rs, true);
        }

        // ---------------- INSERT / UPDATE / DELETE ----------------

        TableInfo ResolveTarget(SchemaObjectName name)
        {
            string n = name.BaseIdentifier.Value;
            var t = n.StartsWith("#") ? TempTable(n) : Table(n);
            if (t == null) throw new TsqlError(208, "Invalid object name '" + n + "'.");
            // Changing rows through a view is refused here. SQL Server allows INSERT, UPDATE and
            // DELETE through an updatable view whose change affects a single base table.
            if (t.IsView) throw Translator.NotSupported("changing rows through a view");
            return t;
        }

        TableInfo ResolveTarget(TableReference target) => target switch
        {
            NamedTableReference n => ResolveTarget(n.SchemaObject),
            VariableTableReference v => TableVariable(v.Variable.Name),
            _ => throw Translator.NotSupported("this DML target")
        };

        void DoInsert(InsertStatement st)
        {
            var spec = st.InsertSpecification;
            var target = ResolveTarget(spec.Target);
            var columns = spec.Columns.Count > 0
                ? spec.Columns.Select(c =>
                {
                    string cn = c.MultiPartIdentifier.Identifiers.Last().Value;
                    return target.Column(cn) ?? throw new TsqlError(207, "Invalid column name '" + cn + "'.");
                }).ToList()
                : target.Columns.Where(c => !c.Identity).ToList();
            List<object[]> rows;
            switch (spec.InsertSource)
            {
                case ValuesInsertSource v when v.IsDefaultValues:
                    columns = new List<ColumnInfo>();
                    rows = new List<object[]> { new object[0] };
                    break;
                case ValuesInsertSource v:
                    rows = v.RowValues.Select(r => EvalRow(r.ColumnValues)).ToList();
                    break;
                case SelectInsertSource sis:
                {
                    var tr = NewTranslator();
                    string sql = tr.With(st.WithCtesAndXmlNamespaces) + tr.Query(sis.Select, out _);
                    rows = Query(sql, tr.Params);
                    break;
                }
                case ExecuteInsertSource eis:
                {
                    var capture = new CaptureSink();
                    DoExecute(eis.Execute, capture);
                    rows = capture.Sets.SelectMany(s => s.Rows).ToList();
                    break;
                }
                default:
                    throw Translator.NotSupported("this INSERT source");
            }
            foreach (var row in rows)
                if (row.Length != columns.Count)
                    throw new TsqlError(row.Length > columns.Count ? 110 : 109, "There are " + (row.Length > columns.Count ? "fewer" : "more") +
                        " columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");
            var inserted = Atomic(() =>
            {
                var list = rows.Select(row => InsertRow(target, columns, row)).ToList();
                SaveIdentity(target);
                return list;
            });
            Affected(spec.OutputClause, spec.OutputIntoClause, target, inserted, null, inserted.Count);
        }

        object[] EvalRow(IList<ScalarExpression> values)
        {
            var tr = NewTranslator();
            var items = values.Select(v => v is DefaultLiteral ? "NULL" : tr.Expr(v, out _)).ToList();
            var row = Query("SELECT " + string.Join(", ", items), tr.Params)[0];
            for (int i = 0; i < values.Count; i++) if (values[i] is DefaultLiteral) row[i] = DefaultMarker;
            return row;
        }

        object EvalDefault(string text)
        {
            var parser = new TSql160Parser(true);
            var e = parser.ParseExpression(new StringReader(text), out var errors);
            if (errors.Count > 0) throw new TsqlError(102, "Incorrect default '" + text + "'.");
            return Eval(e);
        }

        object[] InsertRow(TableInfo t, List<ColumnInfo> columns, object[] values)
        {
            var full = new object[t.Columns.Count];
            var given = new bool[t.Columns.Count];
            for (int i = 0; i < columns.Count; i++)
            {
                if (values[i] == DefaultMarker) continue;
                int at = t.Columns.IndexOf(columns[i]);
                full[at] = Conv.ToStore(values[i], columns[i].Type);
                given[at] = true;
            }
            for (int j = 0; j < t.Columns.Count; j++)
            {
                var c = t.Columns[j];
                if (c.Identity)
                {
                    // An explicit value given for an identity column is stored unchecked. SQL
                    // Server rejects it with error 544 unless SET IDENTITY_INSERT is ON for that
                    // table.
                    if (!given[j])
                    {
                        long next = t.IdentCurrent.HasValue ? t.IdentCurrent.Value + c.Increment : c.Seed;
                        full[j] = next;
                    }
                    long id = (long)full[j];
                    if (!t.IdentCurrent.HasValue || (c.Increment > 0 ? id > t.IdentCurrent : id < t.IdentCurrent)) t.IdentCurrent = id;
                    frame.ScopeIdentity = id;
                    LastIdentity = id;
                }
                else if (!given[j] && c.Default != null) full[j] = Conv.ToStore(EvalDefault(c.Default), c.Type);
                if (full[j] == null && !c.Nullable)
                    throw new TsqlError(515, "Cannot insert the value NULL into column '" + c.Name + "', table '" + Db.Name + ".dbo." + t.Name + "'; column does not allow nulls. INSERT fails.");
            }
            using var cmd = Connection.CreateCommand();
            cmd.CommandText = "INSERT INTO " + t.SqlName + " (" + string.Join(", ", t.Columns.Select(c => Q(c.Name))) + ") VALUES (" +
                string.Join(", ", t.Columns.Select((c, i) => "@v" + i)) + ")";
            for (int i = 0; i < full.Length; i++) cmd.Parameters.AddWithValue("@v" + i, full[i] ?? DBNull.Value);
            cmd.ExecuteNonQuery();
            return full;
        }

        void SaveIdentity(TableInfo t)
        {
            if (t.IsTemp || t.IdentityColumn == null) return;
            Exec(Connection, "UPDATE __tsql_objects SET ident_current = @i WHERE object_id = @o", ("@i", t.IdentCurrent), ("@o", t.ObjectId));
        }

        /// <summary>The FROM part of UPDATE/DELETE, and the alias under which the target's rows are found.</summary>
        (string From, string Alias) TargetFrom(Translator tr, TableReference target, FromClause from, TableInfo table)
        {
            string targetName = target is NamedTableReference n ? n.SchemaObject.BaseIdentifier.Value : ((VariableTableReference)target).Variable.Name;
            if (from == null)
            {
                string sql = tr.TableRef(target);
                return (sql, target is NamedTableReference nt && nt.Alias != null ? nt.Alias.Value : targetName);
            }
            string fromSql = string.Join(", ", from.TableReferences.Select(tr.TableRef));
            string alias = FindAlias(from.TableReferences, targetName, table);
            if (alias == null)
            {
                fromSql = tr.TableRef(target) + ", " + fromSql;
                alias = targetName;
            }
            return (fromSql, alias);
        }

        string FindAlias(IEnumerable<TableReference> refs, string name, TableInfo table)
        {
            foreach (var r in refs)
            {
                switch (r)
                {
                    case NamedTableReference n:
                    {
                        string alias = n.Alias?.Value ?? n.SchemaObject.BaseIdentifier.Value;
                        if (string.Equals(alias, name, StringComparison.OrdinalIgnoreCase)) return alias;
                        if (n.Alias == null && string.Equals(n.SchemaObject.BaseIdentifier.Value, table.Name, StringComparison.OrdinalIgnoreCase)) return alias;
                        break;
                    }
                    case VariableTableReference v:
                    {
                        string alias = v.Alias?.Value ?? v.Variable.Name;
                        if (string.Equals(alias, name, StringComparison.OrdinalIgnoreCase)) return alias;
                        break;
                    }
                    case JoinTableReference j:
                    {
                        var a = FindAlias(new[] { j.FirstTableReference, j.SecondTableReference }, name, table);
                        if (a != null) return a;
                        break;
                    }
                    case JoinParenthesisTableReference p:
                    {
                        var a = FindAlias(new[] { p.Join }, name, table);
                        if (a != null) return a;
                        break;
                    }
                }
            }
            return null;
        }

        TableInfo UpdateTarget(TableReference target, FromClause from)
        {
            if (from != null && target is NamedTableReference n && n.SchemaObject.SchemaIdentifier == null)
            {
                // the target may name an alias of the FROM clause
                var found = FindTable(from.TableReferences, n.SchemaObject.BaseIdentifier.Value);
                if (found != null) return ResolveTarget(found);
            }
            return ResolveTarget(target);
        }

        static TableReference FindTable(IEnumerable<TableReference> refs, string alias)
        {
            foreach (var r in refs)
            {
                if (r is NamedTableReference n && n.Alias != null && string.Equals(n.Alias.Value, alias, StringComparison.OrdinalIgnoreCase)) return n;
                if (r is VariableTableReference v && v.Alias != null && string.Equals(v.Alias.Value, alias, StringComparison.OrdinalIgnoreCase)) return v;
                if (r is JoinTableReference j)
                {
                    var f = FindTable(new[] { j.FirstTableReference, j.SecondTableReference }, alias);
                    if (f != null) return f;
                }
                if (r is JoinParenthesisTableReference p)
                {
                    var f = FindTable(new[] { p.Join }, alias);
                    if (f != null) return f;
                }
            }
            return null;
        }

        object[] ReadRow(TableInfo t, long rowid) =>
            Query("SELECT " + string.Join(", ", t.Columns.Select(c => Q(c.Name))) + " FROM " + t.SqlName + " WHERE rowid = @r",
                new Dictionary<string, object> { ["@r"] = rowid })[0];

        void DoUpdate(UpdateStatement st)
        {
            var spec = st.UpdateSpecification;
            var target = UpdateTarget(spec.Target, spec.FromClause);
            var tr = NewTranslator();
            string with = tr.With(st.WithCtesAndXmlNamespaces);
            var (from, alias) = TargetFrom(tr, spec.Target, spec.FromClause, target);
            var setCols = new List<ColumnInfo>();
            var items = new List<string>();
            var setVars = new List<(string Name, int Index, AssignmentKind Kind)>();
            foreach (var clause in spec.SetClauses)
            {
                if (clause is not AssignmentSetClause a) throw Translator.NotSupported("this SET clause");
                string value = tr.Expr(a.NewValue, out _);
                if (a.Column != null)
                {
                    string cn = a.Column.MultiPartIdentifier.Identifiers.Last().Value;
                    var col = target.Column(cn) ?? throw new TsqlError(207, "Invalid column name '" + cn + "'.");
                    string current = Q(alias) + "." + Q(col.Name);
                    value = a.AssignmentKind switch
                    {
                        AssignmentKind.Equals => value,
                        AssignmentKind.AddEquals => "tsql_add(" + current + ", " + value + ")",
                        AssignmentKind.SubtractEquals => "(" + current + " - " + value + ")",
                        AssignmentKind.MultiplyEquals => "(" + current + " * " + value + ")",
                        AssignmentKind.DivideEquals => "(" + current + " / " + value + ")",
                        _ => throw Translator.NotSupported("this compound assignment")
                    };
                    setCols.Add(col);
                    items.Add(value);
                    if (a.Variable != null) setVars.Add((a.Variable.Name, items.Count - 1, AssignmentKind.Equals));
                }
                else if (a.Variable != null)
                {
                    items.Add(value);
                    setVars.Add((a.Variable.Name, items.Count - 1, a.AssignmentKind));
                }
            }
            string sql = with + "SELECT " + Q(alias) + ".rowid" + string.Concat(items.Select(i => ", " + i)) + " FROM " + from +
                (spec.WhereClause != null ? " WHERE " + tr.Bool(spec.WhereClause.SearchCondition) : "") +
                (spec.TopRowFilter != null ? " LIMIT " + tr.Expr(spec.TopRowFilter.Expression, out _) : "");
            var rows = Query(sql, tr.Params);
            var seen = new HashSet<long>();
            rows = rows.Where(r => seen.Add((long)r[0])).ToList();
            bool wantOutput = spec.OutputClause != null || spec.OutputIntoClause != null;
            var before = new List<object[]>();
            var after = new List<object[]>();
            Atomic(() =>
            {
                foreach (var row in rows)
                {
                    long rowid = (long)row[0];
                    if (wantOutput) before.Add(ReadRow(target, rowid));
                    if (setCols.Count > 0)
                    {
                        using var cmd = Connection.CreateCommand();
                        // When a column is assigned more than once in the SET list, the last
                        // assignment silently wins here. SQL Server rejects the statement with
                        // error 264.
                        var distinct = setCols.Select((c, i) => (c, i)).GroupBy(x => x.c).Select(g => g.Last()).ToList();
                        cmd.CommandText = "UPDATE " + target.SqlName + " SET " + string.Join(", ", distinct.Select(x => Q(x.c.Name) + " = @v" + x.i)) + " WHERE rowid = @r";
                        foreach (var (c, i) in distinct)
                        {
                            object v = Conv.ToStore(row[i + 1], c.Type);
                            if (v == null && !c.Nullable)
                                throw new TsqlError(515, "Cannot insert the value NULL into column '" + c.Name + "', table '" + Db.Name + ".dbo." + target.Name + "'; column does not allow nulls. UPDATE fails.");
                            cmd.Parameters.AddWithValue("@v" + i, v ?? DBNull.Value);
                        }
                        cmd.Parameters.AddWithValue("@r", rowid);
                        cmd.ExecuteNonQuery();
                    }
                    if (wantOutput) after.Add(ReadRow(target, rowid));
                }
            });
            foreach (var row in rows)
                foreach (var (name, index, kind) in setVars) Assign(name, row[index + 1], kind);
            Affected(spec.OutputClause, spec.OutputIntoClause, target, after, before, rows.Count);
        }

        void DoDelete(DeleteStatement st)
        {
            var spec = st.DeleteSpecification;
            var target = UpdateTarget(spec.Target, spec.FromClause);
            var tr = NewTranslator();
            string with = tr.With(st.WithCtesAndXmlNamespaces);
            var (from, alias) = TargetFrom(tr, spec.Target, spec.FromClause, target);
            string sql = with + "SELECT DISTINCT " + Q(alias) + ".rowid FROM " + from +
                (spec.WhereClause != null ? " WHERE " + tr.Bool(spec.WhereClause.SearchCondition) : "") +
                (spec.TopRowFilter != null ? " LIMIT " + tr.Expr(spec.TopRowFilter.Expression, out _) : "");
            var ids = Query(sql, tr.Params).Select(r => (long)r[0]).ToList();
            bool wantOutput = spec.OutputClause != null || spec.OutputIntoClause != null;
            var before = new List<object[]>();
            Atomic(() =>
            {
                foreach (var id in ids)
                {
                    if (wantOutput) before.Add(ReadRow(target, id));
                    Exec(Connection, "DELETE FROM " + target.SqlName + " WHERE rowid = @r", ("@r", id));
                }
            });
            Affected(spec.OutputClause, spec.OutputIntoClause, target, null, before, ids.Count);
        }

        /// <summary>Row count, and the OUTPUT clause with INSERTED/DELETED rows.</summary>
        void Affected(OutputClause output, OutputIntoClause into, TableInfo t, List<object[]> inserted, List<object[]> deleted, int count)
        {
            RowCount = count;
            var elements = output?.SelectColumns ?? into?.SelectColumns;
            if (elements == null) { Done(count); return; }
            var rs = new ResultSet();
            for (int k = 0; k < count; k++)
            {
                int row = k;
                var tr = NewTranslator();
                tr.ColumnHook = c =>
                {
                    var ids = c.MultiPartIdentifier?.Identifiers;
                    if (ids == null || ids.Count < 2) return null;
                    string q = ids[ids.Count - 2].Value.ToUpperInvariant();
                    var source = q == "INSERTED" ? inserted : q == "DELETED" ? deleted : null;
                    if (source == null) return null;
                    var col = t.Column(ids.Last().Value) ?? throw new TsqlError(207, "Invalid column name '" + ids.Last().Value + "'.");
                    return (tr.Param(source[row][t.Columns.IndexOf(col)]), col.Type);
                };
                var items = new List<string>();
                var cols = new List<ResultColumn>();
                foreach (var el in elements)
                {
                    if (el is SelectStarExpression star)
                    {
                        string q = star.Qualifier?.Identifiers.Last().Value.ToUpperInvariant();
                        var source = q == "DELETED" ? deleted : inserted ?? deleted;
                        for (int i = 0; i < t.Columns.Count; i++) { items.Add(tr.Param(source[row][i])); cols.Add(new ResultColumn(t.Columns[i].Name, t.Columns[i].Type)); }
                    }
                    else if (el is SelectScalarExpression se)
                    {
                        items.Add(tr.Expr(se.Expression, out var type));
                        cols.Add(new ResultColumn(se.ColumnName?.Value ?? (se.Expression as ColumnReferenceExpression)?.MultiPartIdentifier.Identifiers.Last().Value ?? "", type));
                    }
                    else throw Translator.NotSupported("this OUTPUT element");
                }
                var values = Query("SELECT " + string.Join(", ", items), tr.Params)[0];
                if (k == 0) rs.Columns = cols;
                rs.Rows.Add(values);
            }
            if (into != null)
            {
                var target = ResolveTarget(into.IntoTable);
                var columns = into.IntoTableColumns.Count > 0
                    ? into.IntoTableColumns.Select(c => target.Column(c.MultiPartIdentifier.Identifiers.Last().Value)).ToList()
                    : target.Columns.Where(c => !c.Identity).ToList();
                Atomic(() => { foreach (var row in rs.Rows) InsertRow(target, columns, row); });
                Done(count);
                return;
            }
            foreach (var c in rs.Columns) c.Type ??= SqlType.NVarCharMax;
            sink.Rows(rs);
            sink.Done(noCount ? (long?)null : count, false);
        }

        // ---------------- EXEC, procedures, functions ----------------

        void DoExecute(ExecuteSpecification spec, IResultSink output)
        {
            var saved = sink;
            sink = output;
            try
            {
                switch (spec.ExecutableEntity)
                {
                    case ExecutableProcedureReference pr:
                    {
                        string name = pr.ProcedureReference.ProcedureReference != null
                            ? pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value
                            : Conv.ToText(Variable(pr.ProcedureReference.ProcedureVariable.Name).Value);
                        var args = pr.Parameters.Select(p => new ProcArg
                        {
                            Name = p.Variable?.Name,
                            Value = p.ParameterValue is DefaultLiteral ? DefaultMarker : Eval(p.ParameterValue),
                            Output = p.IsOutput
                        }).ToList();
                        int status = CallProcedure(PlainName(name), args);
                        for (int i = 0; i < args.Count; i++)
                            if (args[i].Output && pr.Parameters[i].ParameterValue is VariableReference vr) Assign(vr.Name, args[i].Value);
                        if (spec.Variable != null) Assign(spec.Variable.Name, (long)status);
                        break;
                    }
                    case ExecutableStringList sl:
                    {
                        string sql = string.Concat(sl.Strings.Select(x => Conv.ToText(Eval(x))));
                        RunInFrame(new Frame(), Parse(sql));
                        break;
                    }
                    default:
                        throw Translator.NotSupported("this EXEC form");
                }
            }
            finally
            {
                sink = saved;
            }
        }

        int CallProcedure(string name, List<ProcArg> args)
        {
            if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)) return ExecuteSql(args);
            // sp_rename prints no caution message here. SQL Server warns that changing any part of
            // an object name could break scripts and stored procedures.
            if (name.Equals("sp_rename", StringComparison.OrdinalIgnoreCase)) { Atomic(() => Rename(args)); return 0; }
            var routine = Routine(name);
            if (routine == null || routine.Type != "P") throw new TsqlError(2812, "Could not find stored procedure '" + name + "'.");
            var body = (ProcedureStatementBody)Parsed(routine);
            var f = new Frame();
            var outputs = new List<(ProcArg Arg, string Var)>();
            for (int i = 0; i < body.Parameters.Count; i++)
            {
                var p = body.Parameters[i];
                string pn = p.VariableName.Value;
                var type = SqlType.From(p.DataType);
                var arg = args.FirstOrDefault(a => string.Equals(a.Name, pn, StringComparison.OrdinalIgnoreCase)) ??
                          (i < args.Count && args[i].Name == null ? args[i] : null);
                object value;
                if (arg != null && arg.Value != DefaultMarker) value = Conv.ToStore(arg.Value, type);
                else if (p.Value != null) value = Eval(p.Value, type);
                else throw new TsqlError(201, "Procedure or function '" + name + "' expects parameter '" + pn + "', which was not supplied.");
                f.Vars[pn] = new Variable { Type = type, Value = value };
                if (arg != null && arg.Output) outputs.Add((arg, pn));
            }
            foreach (var a in args.Where(a => a.Name != null))
                if (!body.Parameters.Any(p => string.Equals(p.VariableName.Value, a.Name, StringComparison.OrdinalIgnoreCase)))
                    throw new TsqlError(8145, a.Name + " is not a parameter for procedure " + name + ".");
            if (args.Count(a => a.Name == null) > body.Parameters.Count)
                throw new TsqlError(8144, "Procedure or function " + name + " has too many arguments specified.");
            if (NestLevel >= 32) throw new TsqlError(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).");
            RunInFrame(f, body.StatementList?.Statements ?? new List<TSqlStatement>());
            foreach (var (arg, v) in outputs) { arg.Value = f.Vars[v].Value; arg.Type = f.Vars[v].Type; }
            return f.ReturnValue == null ? 0 : (int)Conv.ToLong(f.ReturnValue, SqlType.Int);
        }

        int ExecuteSql(List<ProcArg> args)
        {
            if (args.Count == 0) throw new TsqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.");
            var f = new Frame();
            var outputs = new List<(ProcArg, string)>();
            if (args.Count > 1 && !string.IsNullOrWhiteSpace(Conv.ToText(args[1].Value)))
            {
                var decl = (ProcedureStatementBody)Parse("CREATE PROCEDURE __p " + Conv.ToText(args[1].Value) + " AS RETURN")[0];
                var rest = args.Skip(2).ToList();
                for (int i = 0; i < decl.Parameters.Count; i++)
                {
                    var p = decl.Parameters[i];
                    var type = SqlType.From(p.DataType);
                    var arg = rest.FirstOrDefault(a => string.Equals(a.Name, p.VariableName.Value, StringComparison.OrdinalIgnoreCase)) ??
                              (i < rest.Count && rest[i].Name == null ? rest[i] : null);
                    if (arg != null && arg.Value == DefaultMarker)
                    {
                        // Sent as "default" (a parameter whose Value is null): not supplied.
                        if (p.Value == null)
                            throw new TsqlError(8178, "The parameterized query '(" + Conv.ToText(args[1].Value) + ")" + Conv.ToText(args[0].Value) +
                                "' expects the parameter '" + p.VariableName.Value + "', which was not supplied.");
                        arg = null;
                    }
                    f.Vars[p.VariableName.Value] = new Variable { Type = type, Value = arg != null ? Conv.ToStore(arg.Value, type) : p.Value != null ? Eval(p.Value, type) : null };
                    if (arg != null && arg.Output) outputs.Add((arg, p.VariableName.Value));
                }
            }
            RunInFrame(f, Parse(Conv.ToText(args[0].Value) ?? ""));
            foreach (var (arg, v) in outputs) arg.Value = f.Vars[v].Value;
            return 0;
        }

        void Rename(List<ProcArg> args)
        {
            string from = Conv.ToText(args[0].Value), to = Conv.ToText(args[1].Value);
            string kind = args.Count > 2 ? Conv.ToText(args[2].Value)?.ToUpperInvariant() : null;
            // Only COLUMN is handled specially; any other @objtype is treated as a table rename.
            // SQL Server also renames indexes, statistics and other kinds of object.
            if (kind == "COLUMN")
            {
                var parts = from.Split('.');
                var t = Table(PlainName(parts[parts.Length - 2])) ?? throw new TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (COLUMN) is wrong.", 11);
                var c = t.Column(parts.Last().Trim('[', ']')) ?? throw new TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (COLUMN) is wrong.", 11);
                Exec("ALTER TABLE " + t.SqlName + " RENAME COLUMN " + Q(c.Name) + " TO " + Q(to));
                c.Name = to;
                Db.SaveTable(Connection, t);
                return;
            }
            var table = Table(PlainName(from)) ?? throw new TsqlError(15225, "No item by the name of '" + from + "' could be found in the current database '" + Db.Name + "'.", 11);
            Exec("ALTER TABLE " + table.SqlName + " RENAME TO " + Q(to));
            Exec(Connection, "UPDATE __tsql_objects SET name = @n WHERE object_id = @o", ("@n", to), ("@o", table.ObjectId));
            Db.Reload(Connection);
        }

        /// <summary>Called by SQLite (tsql_udf) to run a scalar user-defined function.</summary>
        public object CallFunction(string name, object[] args)
        {
            var routine = Routine(name) ?? throw new TsqlError(4121, "Cannot find the user-defined function '" + name + "'.");
            var body = (FunctionStatementBody)Parsed(routine);
            var f = BindFunction(body, name, args);
            var savedSink = sink;
            sink = new CaptureSink();
            try
            {
                RunInFrame(f, body.StatementList.Statements);
            }
            finally
            {
                sink = savedSink;
            }
            return Conv.ToStore(f.ReturnValue, SqlType.From(((ScalarFunctionReturnType)body.ReturnType).DataType));
        }

        Frame BindFunction(FunctionStatementBody body, string name, object[] args)
        {
            // Too many arguments also raise error 313 in this stub. SQL Server reports too many
            // arguments with error 8144 instead.
            if (args.Length != body.Parameters.Count)
                throw new TsqlError(313, "An insufficient number of arguments were supplied for the procedure or function " + name + ".");
            var f = new Frame();
            for (int i = 0; i < args.Length; i++)
            {
                var type = SqlType.From(body.Parameters[i].DataType);
                // DEFAULT given as an argument becomes NULL here rather than the parameter's
                // declared default. SQL Server substitutes the declared default value.
                f.Vars[body.Parameters[i].VariableName.Value] = new Variable { Type = type, Value = args[i] == DefaultMarker ? null : Conv.ToStore(args[i], type) };
            }
            return f;
        }

        /// <summary>A table-valued function in FROM: inline ones become a subquery, multi-statement ones a filled temp table.</summary>
        public (string Sql, List<ResultColumn> Cols) FunctionTable(Translator tr, string name, IList<ScalarExpression> args)
        {
            var routine = Routine(name);
            if (routine == null || (routine.Type != "IF" && routine.Type != "TF")) throw new TsqlError(208, "Invalid object name '" + name + "'.");
            var body = (FunctionStatementBody)Parsed(routine);
            if (body.ReturnType is SelectFunctionReturnType sel)
            {
                var subs = new Dictionary<string, (string, SqlType)>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < body.Parameters.Count; i++)
                {
                    var type = SqlType.From(body.Parameters[i].DataType);
                    // A missing argument to an inline table-valued function becomes NULL here. SQL
                    // Server rejects the call with error 313.
                    string arg = i < args.Count ? tr.Expr(args[i], out _) : "NULL";
                    subs[body.Parameters[i].VariableName.Value] = ("tsql_cast(" + arg + ", " + Translator.Literal(type.ToString()) + ", NULL, 0)", type);
                }
                var saved = tr.Substitutions;
                tr.Substitutions = subs;
                try
                {
                    string sql = tr.Select(sel.SelectStatement, out var cols);
                    return ("(" + sql + ")", cols);
                }
                finally
                {
                    tr.Substitutions = saved;
                }
            }
            var tv = (TableValuedFunctionReturnType)body.ReturnType;
            var values = args.Select(a => a is DefaultLiteral ? DefaultMarker : Eval(a)).ToArray();
            var f = BindFunction(body, name, values);
            var table = CreateTableVariable(tv.DeclareTableVariableBody.VariableName.Value, tv.DeclareTableVariableBody.Definition, f);
            f.OwnedTables.Remove(table);
            statementTables.Add(table);
            var savedSink = sink;
            sink = new CaptureSink();
            try
            {
                RunInFrame(f, body.StatementList.Statements);
            }
            finally
            {
                sink = savedSink;
            }
            return (table.SqlName, table.ResultColumns);
        }

        void SaveRoutine(string name, string type, TSqlFragment definition, bool create)
        {
            var existing = Routine(name);
            if (create && (existing != null || Table(name) != null))
                throw new TsqlError(2714, "There is already an object named '" + name + "' in the database.");
            string text = Script(definition);
            int at = text.IndexOf("ALTER ", StringComparison.OrdinalIgnoreCase);
            if (!create && at >= 0 && at < 10) text = "CREATE " + text.Substring(at + 6);
            if (text.StartsWith("CREATE OR ALTER ", StringComparison.OrdinalIgnoreCase)) text = "CREATE " + text.Substring(16);
            Atomic(() => Db.SaveRoutine(Connection, name, type, text));
        }
    }
}
