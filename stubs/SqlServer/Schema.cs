// Part of a stand-in for Microsoft SQL Server: DDL (tables, columns, indexes, views, table variables) and BACKUP DATABASE.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn
{
    public sealed partial class Session
    {
        ColumnInfo ColumnFrom(ColumnDefinition cd)
        {
            // SQL Server supports computed columns, but here they are refused with a not-supported
            // error.
            if (cd.ComputedColumnExpression != null) throw Translator.NotSupported("computed columns");
            var c = new ColumnInfo { Name = cd.ColumnIdentifier.Value, Type = SqlType.From(cd.DataType) };
            if (cd.IdentityOptions != null)
            {
                c.Identity = true;
                c.Nullable = false;
                if (cd.IdentityOptions.IdentitySeed != null) c.Seed = Conv.ToLong(Eval(cd.IdentityOptions.IdentitySeed), SqlType.BigInt);
                if (cd.IdentityOptions.IdentityIncrement != null) c.Increment = Conv.ToLong(Eval(cd.IdentityOptions.IdentityIncrement), SqlType.BigInt);
            }
            if (cd.DefaultConstraint != null) c.Default = Script(cd.DefaultConstraint.Expression);
            foreach (var k in cd.Constraints)
            {
                if (k is NullableConstraintDefinition n) c.Nullable = n.Nullable;
                else if (k is UniqueConstraintDefinition u && u.IsPrimaryKey) c.Nullable = false;
                else if (k is DefaultConstraintDefinition d) c.Default = Script(d.Expression);
            }
            return c;
        }

        static string ColumnSql(ColumnInfo c) => Q(c.Name) + " " + c.Type.SqliteDecl;

        /// <summary>Makes the SQLite table and (for permanent tables) its catalog rows.</summary>
        TableInfo NewTable(string name, List<ColumnInfo> columns, bool temp, string sqlName = null)
        {
            if (temp ? TempTable(name) != null && sqlName == null : Table(name) != null || Routine(name) != null)
                throw new TsqlError(2714, "There is already an object named '" + name + "' in the database.");
            var dup = columns.GroupBy(c => c.Name, StringComparer.OrdinalIgnoreCase).FirstOrDefault(g => g.Count() > 1);
            if (dup != null) throw new TsqlError(2705, "Column names in each table must be unique. Column name '" + dup.Key + "' in table '" + name + "' is specified more than once.");
            var t = new TableInfo { Name = name, Columns = columns, IsTemp = temp, SqlName = temp ? "temp." + Q(sqlName ?? name) : Q(name) };
            Exec("CREATE " + (temp ? "TEMP " : "") + "TABLE " + t.SqlName + " (" + string.Join(", ", columns.Select(ColumnSql)) + ")");
            if (temp)
            {
                if (sqlName == null)
                {
                    temps[name] = t;
                    if (NestLevel > 0) frame.OwnedTables.Add(t);
                }
            }
            else Db.SaveTable(Connection, t);
            return t;
        }

        void CreateTable(string name, TableDefinition def)
        {
            var columns = def.ColumnDefinitions.Select(ColumnFrom).ToList();
            // Every name that starts with # goes into this session's own temp list. A ## global
            // temporary table is therefore not visible to other sessions, as it would be on SQL
            // Server.
            var t = NewTable(name, columns, name.StartsWith("#"));
            ApplyConstraints(t, def.TableConstraints);
            // A column-level PRIMARY KEY only gets a plain, non-unique SQLite index here, where
            // SQL Server builds a unique one.
            foreach (var cd in def.ColumnDefinitions)
                if (cd.Constraints.Any(k => k is UniqueConstraintDefinition u && u.IsPrimaryKey))
                    Exec("CREATE INDEX IF NOT EXISTS " + Q("pk_" + name + "_" + cd.ColumnIdentifier.Value) + " ON " + t.SqlName + " (" + Q(cd.ColumnIdentifier.Value) + ")");
        }

        void ApplyConstraints(TableInfo t, IList<ConstraintDefinition> constraints)
        {
            bool changed = false;
            foreach (var k in constraints)
            {
                // A table-level PRIMARY KEY only marks its columns not null here and creates no
                // index. UNIQUE, CHECK and FOREIGN KEY constraints match neither branch and are
                // ignored, where SQL Server enforces them.
                if (k is UniqueConstraintDefinition u && u.IsPrimaryKey)
                {
                    foreach (var col in u.Columns)
                    {
                        var c = t.Column(col.Column.MultiPartIdentifier.Identifiers.Last().Value);
                        if (c != null) { c.Nullable = false; changed = true; }
                    }
                }
                else if (k is DefaultConstraintDefinition d && d.Column != null)
                {
                    var c = t.Column(d.Column.Value) ?? throw new TsqlError(1752, "Column '" + d.Column.Value + "' in table '" + t.Name + "' is invalid for creating a default constraint.");
                    c.Default = Script(d.Expression);
                    changed = true;
                }
            }
            if (changed && !t.IsTemp) Db.SaveTable(Connection, t);
        }

        TableInfo CreateTableVariable(string name, TableDefinition def, Frame owner)
        {
            var columns = def.ColumnDefinitions.Select(ColumnFrom).ToList();
            var t = NewTable(name, columns, true, "tv" + (++tempCounter) + "_" + name.TrimStart('@'));
            owner.Vars[name] = new Variable { Table = t };
            owner.OwnedTables.Add(t);
            return t;
        }

        void DropSqliteTable(TableInfo t)
        {
            try { Exec("DROP TABLE IF EXISTS " + t.SqlName); } catch (SqliteException) { }
            if (t.IsTemp && temps.TryGetValue(t.Name, out var known) && known == t) temps.Remove(t.Name);
        }

        void DropTable(string name, bool ifExists)
        {
            var t = name.StartsWith("#") ? TempTable(name) : Table(name);
            if (t == null || t.IsView)
            {
                if (ifExists) return;
                throw new TsqlError(3701, "Cannot drop the table '" + name + "', because it does not exist or you do not have permission.", 11);
            }
            Exec("DROP TABLE " + t.SqlName);
            if (t.IsTemp) temps.Remove(name);
            else Db.DropObject(Connection, t.Name);
        }

        void AddElements(AlterTableAddTableElementStatement st)
        {
            var t = ResolveTarget(st.SchemaObjectName);
            foreach (var cd in st.Definition.ColumnDefinitions)
            {
                var c = ColumnFrom(cd);
                if (t.Column(c.Name) != null)
                    throw new TsqlError(2705, "Column names in each table must be unique. Column name '" + c.Name + "' in table '" + t.Name + "' is specified more than once.");
                Exec("ALTER TABLE " + t.SqlName + " ADD COLUMN " + ColumnSql(c));
                t.Columns.Add(c);
                var ids = Query("SELECT rowid FROM " + t.SqlName + " ORDER BY rowid", new Dictionary<string, object>()).Select(r => (long)r[0]).ToList();
                if (c.Identity)
                {
                    foreach (var id in ids)
                    {
                        long next = t.IdentCurrent.HasValue ? t.IdentCurrent.Value + c.Increment : c.Seed;
                        t.IdentCurrent = next;
                        Exec(Connection, "UPDATE " + t.SqlName + " SET " + Q(c.Name) + " = @v WHERE rowid = @r", ("@v", next), ("@r", id));
                    }
                }
                else if (c.Default != null && (!c.Nullable || cd.DefaultConstraint?.WithValues == true) && ids.Count > 0)
                {
                    Exec(Connection, "UPDATE " + t.SqlName + " SET " + Q(c.Name) + " = @v", ("@v", Conv.ToStore(EvalDefault(c.Default), c.Type)));
                }
                else if (!c.Nullable && ids.Count > 0)
                    throw new TsqlError(4901, "ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified, " +
                        "or the column being added is an identity or timestamp column, or alternatively if none of the previous conditions are satisfied " +
                        "the table must be empty to allow addition of this column. Column '" + c.Name + "' cannot be added to non-empty table '" + t.Name + "' because it does not satisfy these conditions.");
            }
            if (!t.IsTemp) Db.SaveTable(Connection, t);
            ApplyConstraints(t, st.Definition.TableConstraints);
        }

        /// <summary>Copies a table into a new layout (SQLite cannot change column types in place).</summary>
        void Rebuild(TableInfo t, List<ColumnInfo> columns, Func<ColumnInfo, string> source)
        {
            string tmp = Q("__rebuild_" + t.Name);
            Exec("CREATE TABLE " + tmp + " (" + string.Join(", ", columns.Select(ColumnSql)) + ")");
            Exec("INSERT INTO " + tmp + " SELECT " + string.Join(", ", columns.Select(source)) + " FROM " + t.SqlName);
            Exec("DROP TABLE " + t.SqlName);
            Exec("ALTER TABLE " + tmp + " RENAME TO " + t.SqlName);
            t.Columns = columns;
            Db.SaveTable(Connection, t);
        }

        void DropElements(AlterTableDropTableElementStatement st)
        {
            var t = ResolveTarget(st.SchemaObjectName);
            var drop = new List<string>();
            foreach (var e in st.AlterTableDropTableElements)
            {
                if (e.TableElementType != TableElementType.Column) continue;
                var c = t.Column(e.Name.Value);
                if (c == null)
                {
                    if (e.IsIfExists) continue;
                    throw new TsqlError(4924, "ALTER TABLE DROP COLUMN failed because column '" + e.Name.Value + "' does not exist in table '" + t.Name + "'.");
                }
                drop.Add(c.Name);
            }
            if (drop.Count == 0) return;
            if (t.IsTemp) throw Translator.NotSupported("dropping columns of temporary tables");
            Rebuild(t, t.Columns.Where(c => !drop.Contains(c.Name)).ToList(), c => Q(c.Name));
        }

        void AlterColumn(AlterTableAlterColumnStatement st)
        {
            var t = ResolveTarget(st.SchemaObjectName);
            var c = t.Column(st.ColumnIdentifier.Value) ?? throw new TsqlError(4902, "Cannot find the object \"" + t.Name + "\" because it does not exist or you do not have permissions.");
            if (st.DataType == null) return;
            if (t.IsTemp) throw Translator.NotSupported("altering columns of temporary tables");
            var type = SqlType.From(st.DataType);
            var columns = t.Columns.Select(x => x == c ? new ColumnInfo
            {
                Name = c.Name, Type = type, Nullable = st.AlterTableAlterColumnOption != AlterTableAlterColumnOption.NotNull, Identity = c.Identity,
                Seed = c.Seed, Increment = c.Increment, Default = c.Default
            } : x).ToList();
            Rebuild(t, columns, x => x.Name == c.Name ? "tsql_cast(" + Q(x.Name) + ", " + Translator.Literal(type.ToString()) + ", NULL, 0)" : Q(x.Name));
        }

        /// <summary>
        /// The index is always created non-unique, even for CREATE UNIQUE INDEX, so SQL Server's
        /// duplicate-key check on such an index does not happen here.
        /// </summary>
        void CreateIndex(CreateIndexStatement ci)
        {
            var t = ResolveTarget(ci.OnName);
            var cols = ci.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList();
            foreach (var cn in cols)
                if (t.Column(cn) == null) throw new TsqlError(1911, "Column name '" + cn + "' does not exist in the target table or view.");
            string indexName = (t.IsTemp ? "" : "") + "ix_" + t.Name + "_" + ci.Name.Value;
            Exec("CREATE INDEX IF NOT EXISTS " + (t.IsTemp ? "temp." : "") + Q(indexName) + " ON " + (t.IsTemp ? t.SqlName.Substring(5) : t.SqlName) +
                 " (" + string.Join(", ", cols.Select(Q)) + ")");
        }

        void CreateView(ViewStatementBody view)
        {
            string name = view.SchemaObjectName.BaseIdentifier.Value;
            var existing = Table(name);
            bool create = view is CreateViewStatement;
            if (create && (existing != null || Routine(name) != null)) throw new TsqlError(2714, "There is already an object named '" + name + "' in the database.");
            if (view is AlterViewStatement && existing == null) throw new TsqlError(208, "Invalid object name '" + name + "'.");
            var tr = NewTranslator();
            string sql = tr.Select(view.SelectStatement, out var cols);
            if (tr.Params.Count > 0) throw new TsqlError(4401, "A view cannot use variables.");
            if (view.Columns.Count > 0) cols = cols.Select((c, i) => new ResultColumn(view.Columns[i].Value, c.Type)).ToList();
            if (existing != null && existing.IsView)
            {
                Exec("DROP VIEW IF EXISTS " + existing.SqlName);
                Db.DropObject(Connection, name);
            }
            Exec("CREATE VIEW " + Q(name) + " (" + string.Join(", ", cols.Select(c => Q(c.Name))) + ") AS " + sql);
            var t = new TableInfo
            {
                Name = name, SqlName = Q(name), IsView = true,
                Columns = cols.Select(c => new ColumnInfo { Name = c.Name, Type = c.Type ?? SqlType.NVarCharMax }).ToList()
            };
            Db.SaveTable(Connection, t);
            Exec(Connection, "UPDATE __tsql_objects SET definition = @d WHERE object_id = @o", ("@d", Script(view)), ("@o", t.ObjectId));
        }

        void Backup(BackupDatabaseStatement bk)
        {
            string dbName = bk.DatabaseName.Identifier?.Value ?? Conv.ToText(Eval(bk.DatabaseName.ValueExpression));
            var db = Engine.Get(dbName);
            var device = bk.Devices.FirstOrDefault() ?? throw Translator.NotSupported("BACKUP without a device");
            if (device.DeviceType != DeviceType.Disk && device.DeviceType != DeviceType.None) throw Translator.NotSupported("BACKUP to tape or URL");
            string path = device.PhysicalDevice != null ? Conv.ToText(Eval(device.PhysicalDevice)) : device.LogicalDevice?.Identifier?.Value;
            if (string.IsNullOrEmpty(path)) throw Translator.NotSupported("BACKUP to a logical device");
            // As SQL Server does, a bare file name goes into the default backup folder (here the data folder).
            path = System.IO.Path.Combine(Engine.DataDir, path);
            try
            {
                string dir = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path));
                if (!Directory.Exists(dir)) throw new DirectoryNotFoundException();
                if (File.Exists(path)) File.Delete(path);
                using var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = db.Path, Pooling = false }.ToString());
                c.Open();
                // VACUUM INTO writes a SQLite database file, not a SQL Server backup set, so a
                // real SQL Server RESTORE cannot read the result.
                Exec(c, "VACUUM INTO @p", ("@p", path));
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is SqliteException)
            {
                // Every I/O, permission or SQLite failure is reported as operating system error 3.
                // SQL Server reports the actual system error instead, such as 5 for access denied.
                throw new TsqlError(3201, "Cannot open backup device '" + path + "'. Operating system error 3(The system cannot find the path specified.).");
            }
            // The page count comes from the size of the copy. For example, a 40960-byte file gives
            // 40960 / 8192 + 1 = 6 pages.
            long pages = new FileInfo(path).Length / 8192 + 1;
            // SQL Server also sends a similar line for the log file, but only the data-file line
            // is sent here.
            sink.Message(4035, "Processed " + pages + " pages for database '" + db.Name + "', file '" + db.Name + "' on file 1.");
            sink.Message(3014, "BACKUP DATABASE successfully processed " + pages + " pages.");
        }
    }
}
