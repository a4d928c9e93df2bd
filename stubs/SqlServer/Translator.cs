// Part of a stand-in for Microsoft SQL Server: turns T-SQL queries and expressions (ScriptDom trees) into SQLite SQL.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn
{
    public sealed class Source
    {
        public string Alias;
        public List<ResultColumn> Columns;
    }

    public sealed class Scope
    {
        public Scope Parent;
        public List<Source> Sources = new List<Source>();
    }

    /// <summary>
    /// Translates one statement's queries and expressions. Variables become SQLite parameters; column types are followed
    /// through the FROM sources so that result columns get the declared T-SQL types.
    /// </summary>
    public sealed class Translator
    {
        readonly Session s;
        public readonly Dictionary<string, object> Params = new Dictionary<string, object>();
        public Scope Scope;
        readonly Dictionary<string, List<ResultColumn>> ctes = new Dictionary<string, List<ResultColumn>>(StringComparer.OrdinalIgnoreCase);
        public Dictionary<string, (string Sql, SqlType Type)> Substitutions;
        public Func<ColumnReferenceExpression, (string Sql, SqlType Type)?> ColumnHook;
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        public Translator(Session session) { s = session; }

        public static TsqlError NotSupported(string what) => new TsqlError(50000, "The SQL Server stand-in does not support " + what + ".");

        static string Q(string name) => Session.Quote(name);

        public string Param(object value)
        {
            string name = "@p" + Params.Count;
            Params[name] = value;
            return name;
        }

        public static string Literal(object v) => v switch
        {
            null => "NULL",
            long l => l.ToString(Inv),
            double d => d.ToString("R", Inv).Contains('.') || d.ToString("R", Inv).Contains('E') ? d.ToString("R", Inv) : d.ToString("R", Inv) + ".0",
            string str => "'" + str.Replace("'", "''") + "'",
            byte[] b => "X'" + Convert.ToHexString(b) + "'",
            _ => "'" + Conv.ToText(v).Replace("'", "''") + "'"
        };

        public void AddSource(string alias, List<ResultColumn> columns) => Scope.Sources.Add(new Source { Alias = alias, Columns = columns });

        // ---------------- queries ----------------

        public string Select(SelectStatement st, out List<ResultColumn> cols) => With(st.WithCtesAndXmlNamespaces) + Query(st.QueryExpression, out cols);

        public string With(WithCtesAndXmlNamespaces w)
        {
            if (w == null || w.CommonTableExpressions.Count == 0) return "";
            var parts = new List<string>();
            foreach (var cte in w.CommonTableExpressions)
            {
                string name = cte.ExpressionName.Value;
                QueryExpression anchor = cte.QueryExpression;
                while (true)
                {
                    if (anchor is BinaryQueryExpression b) anchor = b.FirstQueryExpression;
                    else if (anchor is QueryParenthesisExpression p) anchor = p.QueryExpression;
                    else break;
                }
                Query(anchor, out var cols);
                if (cte.Columns.Count > 0)
                    cols = cte.Columns.Select((c, i) => new ResultColumn(c.Value, i < cols.Count ? cols[i].Type : null)).ToList();
                ctes[name] = cols;
                string sql = Query(cte.QueryExpression, out _);
                parts.Add(Q(name) + "(" + string.Join(", ", cols.Select((c, i) => Q(SqlAlias(c, i)))) + ") AS (" + sql + ")");
            }
            return "WITH RECURSIVE " + string.Join(", ", parts) + " ";
        }

        static string SqlAlias(ResultColumn c, int index) => string.IsNullOrEmpty(c.Name) ? "__c" + index : c.Name;

        public string Query(QueryExpression q, out List<ResultColumn> cols)
        {
            switch (q)
            {
                case QuerySpecification spec:
                    return Spec(spec, out cols, null);
                case QueryParenthesisExpression p:
                {
                    string inner = Query(p.QueryExpression, out cols);
                    if (p.OrderByClause == null && p.OffsetClause == null) return inner;
                    return "SELECT * FROM (" + inner + ")" + OrderAndLimit(p.OrderByClause, p.OffsetClause, null, true);
                }
                case BinaryQueryExpression b:
                {
                    string left = Member(b.FirstQueryExpression, out cols);
                    string right = Member(b.SecondQueryExpression, out var rcols);
                    for (int i = 0; i < cols.Count && i < rcols.Count; i++)
                        cols[i] = new ResultColumn(cols[i].Name, cols[i].Type == null || rcols[i].Type == null ? null : SqlType.Higher(cols[i].Type, rcols[i].Type));
                    string op = b.BinaryQueryExpressionType switch
                    {
                        BinaryQueryExpressionType.Union => b.All ? "UNION ALL" : "UNION",
                        BinaryQueryExpressionType.Except => "EXCEPT",
                        _ => "INTERSECT"
                    };
                    return left + " " + op + " " + right + OrderAndLimit(b.OrderByClause, b.OffsetClause, null, true);
                }
                default:
                    throw NotSupported("the query form " + q.GetType().Name);
            }
        }

        string Member(QueryExpression q, out List<ResultColumn> cols)
        {
            string sql = Query(q, out cols);
            bool plain = q is QuerySpecification qs ? qs.OrderByClause == null && qs.TopRowFilter == null && qs.OffsetClause == null
                : q is BinaryQueryExpression bq && bq.OrderByClause == null && bq.OffsetClause == null;
            return plain ? sql : "SELECT * FROM (" + sql + ")";
        }

        public string Spec(QuerySpecification q, out List<ResultColumn> cols, string selectOverride)
        {
            var saved = Scope;
            Scope = new Scope { Parent = saved };
            try
            {
                var sb = new StringBuilder("SELECT ");
                if (q.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
                string from = q.FromClause != null ? string.Join(", ", q.FromClause.TableReferences.Select(TableRef)) : null;
                cols = new List<ResultColumn>();
                var items = new List<string>();
                if (selectOverride != null) items.Add(selectOverride);
                else
                {
                    foreach (var el in q.SelectElements)
                    {
                        switch (el)
                        {
                            case SelectStarExpression star:
                            {
                                string qual = star.Qualifier?.Identifiers.Last().Value;
                                var sources = Scope.Sources.Where(src => qual == null || string.Equals(src.Alias, qual, StringComparison.OrdinalIgnoreCase)).ToList();
                                // A bare * with no FROM source also ends up here and reports error
                                // 107 with an empty prefix, whereas SQL Server reports that a
                                // table must be specified to select from.
                                if (sources.Count == 0)
                                    throw new TsqlError(107, "The column prefix '" + qual + "' does not match with a table name or alias name used in the query.");
                                foreach (var src in sources)
                                    foreach (var c in src.Columns)
                                    {
                                        items.Add(Q(src.Alias) + "." + Q(c.Name) + " AS " + Q(c.Name));
                                        cols.Add(c);
                                    }
                                break;
                            }
                            case SelectScalarExpression se:
                            {
                                string e = Expr(se.Expression, out var t);
                                string name = se.ColumnName?.Value ?? (se.Expression is ColumnReferenceExpression cr && cr.ColumnType == ColumnType.Regular
                                    ? cr.MultiPartIdentifier.Identifiers.Last().Value : "");
                                var rc = new ResultColumn(name, t);
                                items.Add(e + " AS " + Q(SqlAlias(rc, cols.Count)));
                                cols.Add(rc);
                                break;
                            }
                            case SelectSetVariable sv:
                            {
                                string e = Expr(sv.Expression, out var t);
                                var rc = new ResultColumn("", t);
                                items.Add(e + " AS " + Q(SqlAlias(rc, cols.Count)));
                                cols.Add(rc);
                                break;
                            }
                            default:
                                throw NotSupported("the select element " + el.GetType().Name);
                        }
                    }
                }
                sb.Append(string.Join(", ", items));
                if (from != null) sb.Append(" FROM ").Append(from);
                if (q.WhereClause != null)
                {
                    if (q.WhereClause.Cursor != null) throw NotSupported("cursors");
                    sb.Append(" WHERE ").Append(Bool(q.WhereClause.SearchCondition));
                }
                if (q.GroupByClause != null)
                {
                    sb.Append(" GROUP BY ").Append(string.Join(", ", q.GroupByClause.GroupingSpecifications.Select(g =>
                        g is ExpressionGroupingSpecification eg ? Expr(eg.Expression, out _) : throw NotSupported("GROUP BY " + g.GetType().Name))));
                }
                if (q.HavingClause != null) sb.Append(" HAVING ").Append(Bool(q.HavingClause.SearchCondition));
                var savedAliases = orderByAliases;
                orderByAliases = new HashSet<string>(cols.Select(c => c.Name), StringComparer.OrdinalIgnoreCase);
                try
                {
                    sb.Append(OrderAndLimit(q.OrderByClause, q.OffsetClause, q.TopRowFilter, false));
                }
                finally
                {
                    orderByAliases = savedAliases;
                }
                return sb.ToString();
            }
            finally
            {
                Scope = saved;
            }
        }

        public string OrderAndLimit(OrderByClause order, OffsetClause offset, TopRowFilter top, bool compound)
        {
            var sb = new StringBuilder();
            if (order != null)
            {
                bool saved = inOrderBy;
                inOrderBy = true;
                try
                {
                    sb.Append(" ORDER BY ").Append(string.Join(", ", order.OrderByElements.Select(e =>
                    {
                        string x = compound && e.Expression is ColumnReferenceExpression c ? Q(c.MultiPartIdentifier.Identifiers.Last().Value) : Expr(e.Expression, out _);
                        return x + (e.SortOrder == SortOrder.Descending ? " DESC" : "");
                    })));
                }
                finally
                {
                    inOrderBy = saved;
                }
            }
            if (top != null)
            {
                if (top.Percent) throw NotSupported("TOP ... PERCENT");
                // TOP becomes a plain LIMIT, and WITH TIES is not read, so tied rows past the
                // limit are dropped, unlike SQL Server, which returns them.
                sb.Append(" LIMIT ").Append(Expr(top.Expression, out _));
            }
            else if (offset != null)
            {
                sb.Append(" LIMIT ").Append(offset.FetchExpression != null ? Expr(offset.FetchExpression, out _) : "-1");
                sb.Append(" OFFSET ").Append(Expr(offset.OffsetExpression, out _));
            }
            return sb.ToString();
        }

        // ---------------- table sources ----------------

        public (string Sql, List<ResultColumn> Cols, TableInfo Table) ResolveTable(SchemaObjectName o)
        {
            string name = o.BaseIdentifier.Value;
            string schema = o.SchemaIdentifier?.Value;
            string db = o.DatabaseIdentifier?.Value;
            string key = (schema ?? "sys") + "." + name;
            if (string.Equals(schema, "dbo", StringComparison.OrdinalIgnoreCase) || schema == null)
            {
                if (name.Equals("sysobjects", StringComparison.OrdinalIgnoreCase)) key = "sys.sysobjects";
                if (name.Equals("sysdatabases", StringComparison.OrdinalIgnoreCase)) key = "sys.sysdatabases";
            }
            if ((schema != null || key.StartsWith("sys.sys", StringComparison.OrdinalIgnoreCase)) && CatalogViews.Views.ContainsKey(key))
            {
                if (key.Contains("databases", StringComparison.OrdinalIgnoreCase)) CatalogViews.RefreshDatabases(s.Connection, s.Engine);
                return (CatalogViews.SqlName(key), CatalogViews.Columns(key), null);
            }
            if (schema == null && ctes.TryGetValue(name, out var cteCols)) return (Q(name), cteCols, null);
            if (name.StartsWith("#"))
            {
                var temp = s.TempTable(name) ?? throw new TsqlError(208, "Invalid object name '" + name + "'.");
                return (temp.SqlName, temp.ResultColumns, temp);
            }
            if (db != null && !string.Equals(db, s.Db.Name, StringComparison.OrdinalIgnoreCase) && !string.Equals(db, "tempdb", StringComparison.OrdinalIgnoreCase))
                throw NotSupported("names in another database ('" + db + "')");
            // The schema takes no part in the lookup, so sales.Orders and dbo.Orders resolve to
            // the same table, unlike SQL Server, which resolves names per schema; the schema only
            // appears in the error message.
            var table = s.Table(name) ?? throw new TsqlError(208, "Invalid object name '" + (schema != null ? schema + "." : "") + name + "'.");
            return (table.SqlName, table.ResultColumns, table);
        }

        public string TableRef(TableReference t)
        {
            switch (t)
            {
                case NamedTableReference n:
                {
                    var (sql, cols, _) = ResolveTable(n.SchemaObject);
                    string alias = n.Alias?.Value ?? n.SchemaObject.BaseIdentifier.Value;
                    AddSource(alias, cols);
                    // Table hints on the reference, such as NOLOCK, are not read and have no
                    // effect here.
                    return sql + " AS " + Q(alias);
                }
                case VariableTableReference v:
                {
                    var table = s.TableVariable(v.Variable.Name);
                    string alias = v.Alias?.Value ?? v.Variable.Name;
                    AddSource(alias, table.ResultColumns);
                    return table.SqlName + " AS " + Q(alias);
                }
                case QueryDerivedTable d:
                {
                    string sql = Query(d.QueryExpression, out var cols);
                    if (d.Columns.Count > 0)
                    {
                        sql = "SELECT " + string.Join(", ", cols.Select((c, i) => Q(SqlAlias(c, i)) + " AS " + Q(d.Columns[i].Value))) + " FROM (" + sql + ")";
                        cols = cols.Select((c, i) => new ResultColumn(d.Columns[i].Value, c.Type)).ToList();
                    }
                    AddSource(d.Alias.Value, cols);
                    return "(" + sql + ") AS " + Q(d.Alias.Value);
                }
                case QualifiedJoin j:
                {
                    string left = TableRef(j.FirstTableReference);
                    string right = TableRef(j.SecondTableReference);
                    string kind = j.QualifiedJoinType switch
                    {
                        QualifiedJoinType.LeftOuter => "LEFT JOIN",
                        QualifiedJoinType.RightOuter => "RIGHT JOIN",
                        QualifiedJoinType.FullOuter => "FULL JOIN",
                        _ => "JOIN"
                    };
                    return left + " " + kind + " " + right + " ON " + Bool(j.SearchCondition);
                }
                case UnqualifiedJoin u:
                {
                    string left = TableRef(u.FirstTableReference);
                    if (u.UnqualifiedJoinType == UnqualifiedJoinType.CrossJoin) return left + " CROSS JOIN " + TableRef(u.SecondTableReference);
                    return left + Apply(u.SecondTableReference, u.UnqualifiedJoinType == UnqualifiedJoinType.OuterApply);
                }
                case JoinParenthesisTableReference p:
                    return "(" + TableRef(p.Join) + ")";
                case SchemaObjectFunctionTableReference f:
                {
                    var (sql, cols) = s.FunctionTable(this, f.SchemaObject.BaseIdentifier.Value, f.Parameters);
                    string alias = f.Alias?.Value ?? f.SchemaObject.BaseIdentifier.Value;
                    AddSource(alias, cols);
                    return sql + " AS " + Q(alias);
                }
                case InlineDerivedTable v:
                {
                    var rows = v.RowValues.Select(r => "(" + string.Join(", ", r.ColumnValues.Select(e => Expr(e, out _))) + ")");
                    var types = v.RowValues[0].ColumnValues.Select(e => { Expr(e, out var ty); return ty; }).ToList();
                    var cols = v.Columns.Select((c, i) => new ResultColumn(c.Value, types[i])).ToList();
                    string sql = "SELECT " + string.Join(", ", cols.Select((c, i) => "column" + (i + 1) + " AS " + Q(c.Name))) + " FROM (VALUES " + string.Join(", ", rows) + ")";
                    AddSource(v.Alias.Value, cols);
                    return "(" + sql + ") AS " + Q(v.Alias.Value);
                }
                default:
                    throw NotSupported("the table source " + t.GetType().Name);
            }
        }

        /// <summary>CROSS/OUTER APPLY over a query on one table: joins that table on the row ids the correlated query picks.</summary>
        string Apply(TableReference r, bool outer)
        {
            if (r is QueryDerivedTable d && d.QueryExpression is QuerySpecification q && q.FromClause?.TableReferences.Count == 1 &&
                q.FromClause.TableReferences[0] is NamedTableReference inner && q.GroupByClause == null)
            {
                var (sql, tableCols, table) = ResolveTable(inner.SchemaObject);
                if (table == null || table.IsView) throw NotSupported("APPLY over this source");
                string innerAlias = inner.Alias?.Value ?? inner.SchemaObject.BaseIdentifier.Value;
                var cols = new List<ResultColumn>();
                foreach (var el in q.SelectElements)
                {
                    if (el is SelectStarExpression) cols.AddRange(tableCols);
                    else if (el is SelectScalarExpression se && se.Expression is ColumnReferenceExpression cr && cr.ColumnType == ColumnType.Regular &&
                             (se.ColumnName == null || se.ColumnName.Value.Equals(cr.MultiPartIdentifier.Identifiers.Last().Value, StringComparison.OrdinalIgnoreCase)))
                    {
                        string cn = cr.MultiPartIdentifier.Identifiers.Last().Value;
                        cols.Add(tableCols.FirstOrDefault(c => c.Name.Equals(cn, StringComparison.OrdinalIgnoreCase)) ?? new ResultColumn(cn, null));
                    }
                    else throw NotSupported("APPLY whose query computes columns");
                }
                string sub = Spec(q, out _, Q(innerAlias) + ".rowid");
                string alias = d.Alias.Value;
                AddSource(alias, cols);
                return (outer ? " LEFT JOIN " : " JOIN ") + sql + " AS " + Q(alias) + " ON " + Q(alias) + ".rowid IN (" + sub + ")";
            }
            throw NotSupported("this form of CROSS/OUTER APPLY");
        }

        // ---------------- expressions ----------------

        /// <summary>Finds a column in the nearest scope that has it; alias is set when exactly one source there has it.</summary>
        public SqlType LookupColumn(string qualifier, string column, out string alias)
        {
            alias = null;
            for (var sc = Scope; sc != null; sc = sc.Parent)
            {
                SqlType found = null;
                int hits = 0;
                foreach (var src in sc.Sources)
                {
                    if (qualifier != null && !string.Equals(src.Alias, qualifier, StringComparison.OrdinalIgnoreCase)) continue;
                    var c = src.Columns.FirstOrDefault(x => string.Equals(x.Name, column, StringComparison.OrdinalIgnoreCase));
                    if (c == null) continue;
                    if (hits++ == 0) { found = c.Type; alias = src.Alias; }
                }
                if (hits > 0)
                {
                    if (hits > 1) alias = null;
                    return found;
                }
            }
            return null;
        }

        bool inOrderBy;
        HashSet<string> orderByAliases;

        string Column(ColumnReferenceExpression c, out SqlType t)
        {
            t = null;
            if (ColumnHook != null)
            {
                var hooked = ColumnHook(c);
                if (hooked != null) { t = hooked.Value.Type; return hooked.Value.Sql; }
            }
            if (c.ColumnType == ColumnType.Wildcard) return "*";
            if (c.ColumnType != ColumnType.Regular) throw NotSupported("$IDENTITY/$ROWGUID");
            var ids = c.MultiPartIdentifier.Identifiers;
            string col = ids.Last().Value;
            string qual = ids.Count >= 2 ? ids[ids.Count - 2].Value : null;
            t = LookupColumn(qual, col, out string alias);
            // An unknown double-quoted name becomes a varchar string literal, as SQL Server does
            // only with QUOTED_IDENTIFIER OFF; with it ON, SQL Server treats the name as an
            // identifier and reports an invalid column.
            if (t == null && qual == null && ids.Last().QuoteType == QuoteType.DoubleQuote) { t = new SqlType("varchar", col.Length); return Literal(col); }
            if (qual == null && alias != null && !(inOrderBy && (orderByAliases == null || orderByAliases.Contains(col)))) return Q(alias) + "." + Q(col);
            return qual != null ? Q(qual) + "." + Q(col) : Q(col);
        }

        public string Expr(ScalarExpression e, out SqlType t)
        {
            t = null;
            switch (e)
            {
                case null:
                    return "NULL";
                case IntegerLiteral i:
                {
                    long v = long.Parse(i.Value, Inv);
                    // Beyond the int range the type is always numeric(19,0), while SQL Server
                    // sizes the precision to the digit count, for example numeric(10,0) for
                    // 2147483648. A literal too large for long throws from long.Parse here, where
                    // SQL Server accepts up to 38 digits.
                    t = v >= int.MinValue && v <= int.MaxValue ? SqlType.Int : new SqlType("numeric", 0, 19, 0);
                    return i.Value;
                }
                case NumericLiteral n:
                {
                    string v = n.Value;
                    int dot = v.IndexOf('.');
                    int scale = dot < 0 ? 0 : v.Length - dot - 1;
                    t = new SqlType("numeric", 0, Math.Max(scale + 1, v.Replace(".", "").TrimStart('-').Length), scale);
                    return (v.StartsWith(".") ? "0" : "") + v + (v.EndsWith(".") ? "0" : "");
                }
                case RealLiteral r:
                    t = SqlType.Float;
                    return double.Parse(r.Value, Inv).ToString("R", Inv);
                case MoneyLiteral m:
                    // The money value is carried as a double rather than as SQL Server's exact
                    // four-decimal money, and only the three symbols trimmed here are accepted as
                    // a currency prefix.
                    t = new SqlType("money");
                    return Literal(double.Parse(m.Value.TrimStart('$', '€', '£'), Inv));
                case StringLiteral str:
                    t = new SqlType(str.IsNational ? "nvarchar" : "varchar", Math.Max(1, str.Value.Length));
                    return Literal(str.Value);
                case BinaryLiteral b:
                    t = new SqlType("varbinary", Math.Max(1, (b.Value.Length - 2) / 2));
                    return "X'" + b.Value.Substring(2) + (b.Value.Length % 2 == 1 ? "0" : "") + "'";
                case NullLiteral _:
                    return "NULL";
                case DefaultLiteral _:
                    throw NotSupported("DEFAULT here");
                case ColumnReferenceExpression c:
                    return Column(c, out t);
                case VariableReference v:
                {
                    if (Substitutions != null && Substitutions.TryGetValue(v.Name, out var sub)) { t = sub.Type; return sub.Sql; }
                    var variable = s.Variable(v.Name);
                    t = variable.Type;
                    return Param(variable.Value);
                }
                case GlobalVariableExpression g:
                    return Global(g.Name, out t);
                case ParenthesisExpression p:
                    return "(" + Expr(p.Expression, out t) + ")";
                case UnaryExpression u:
                {
                    string x = Expr(u.Expression, out t);
                    return u.UnaryExpressionType switch
                    {
                        UnaryExpressionType.Negative => "(-" + x + ")",
                        UnaryExpressionType.BitwiseNot => "(~" + x + ")",
                        _ => x
                    };
                }
                case BinaryExpression b:
                    return Binary(b, out t);
                case FunctionCall f:
                    return Function(f, out t);
                case LeftFunctionCall lf:
                    t = Type(lf.Parameters[0]);
                    return "tsql_left(" + Args(lf.Parameters) + ")";
                case RightFunctionCall rf:
                    t = Type(rf.Parameters[0]);
                    return "tsql_right(" + Args(rf.Parameters) + ")";
                case CastCall cc:
                    t = CastType(cc.DataType);
                    return "tsql_cast(" + Expr(cc.Parameter, out _) + ", " + Literal(t.ToString()) + ", NULL, 0)";
                case TryCastCall tc:
                    t = CastType(tc.DataType);
                    return "tsql_cast(" + Expr(tc.Parameter, out _) + ", " + Literal(t.ToString()) + ", NULL, 1)";
                case ConvertCall cv:
                    t = CastType(cv.DataType);
                    return "tsql_cast(" + Expr(cv.Parameter, out _) + ", " + Literal(t.ToString()) + ", " + (cv.Style == null ? "NULL" : Expr(cv.Style, out _)) + ", 0)";
                case TryConvertCall tcv:
                    t = CastType(tcv.DataType);
                    return "tsql_cast(" + Expr(tcv.Parameter, out _) + ", " + Literal(t.ToString()) + ", " + (tcv.Style == null ? "NULL" : Expr(tcv.Style, out _)) + ", 1)";
                case SearchedCaseExpression sc:
                {
                    var sb = new StringBuilder("CASE");
                    foreach (var w in sc.WhenClauses)
                    {
                        sb.Append(" WHEN ").Append(Bool(w.WhenExpression)).Append(" THEN ").Append(Expr(w.ThenExpression, out var tt));
                        t = SqlType.Higher(t, tt);
                    }
                    if (sc.ElseExpression != null) { sb.Append(" ELSE ").Append(Expr(sc.ElseExpression, out var et)); t = SqlType.Higher(t, et); }
                    return sb.Append(" END").ToString();
                }
                case SimpleCaseExpression sc:
                {
                    var sb = new StringBuilder("CASE ").Append(Expr(sc.InputExpression, out var it));
                    foreach (var w in sc.WhenClauses)
                    {
                        string when = Expr(w.WhenExpression, out var wt);
                        Coerce(w.WhenExpression, ref when, wt, it);
                        sb.Append(" WHEN ").Append(when).Append(" THEN ").Append(Expr(w.ThenExpression, out var tt));
                        t = SqlType.Higher(t, tt);
                    }
                    if (sc.ElseExpression != null) { sb.Append(" ELSE ").Append(Expr(sc.ElseExpression, out var et)); t = SqlType.Higher(t, et); }
                    return sb.Append(" END").ToString();
                }
                case IIfCall iif:
                {
                    string a = Expr(iif.ThenExpression, out var at), b = Expr(iif.ElseExpression, out var bt);
                    t = SqlType.Higher(at, bt);
                    return "CASE WHEN " + Bool(iif.Predicate) + " THEN " + a + " ELSE " + b + " END";
                }
                case NullIfExpression ni:
                    return "nullif(" + Expr(ni.FirstExpression, out t) + ", " + Expr(ni.SecondExpression, out _) + ")";
                case CoalesceExpression co:
                {
                    var parts = new List<string>();
                    foreach (var x in co.Expressions) { parts.Add(Expr(x, out var xt)); t = SqlType.Higher(t, xt); }
                    return "coalesce(" + string.Join(", ", parts) + (parts.Count == 1 ? ", NULL" : "") + ")";
                }
                case ScalarSubquery sq:
                {
                    string sql = Query(sq.QueryExpression, out var cols);
                    t = cols.Count > 0 ? cols[0].Type : null;
                    return "(" + sql + ")";
                }
                case ParameterlessCall pc:
                    if (pc.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp) { t = SqlType.DateTime; return "tsql_getdate()"; }
                    t = new SqlType("nvarchar", 128);
                    return Literal(s.User);
                default:
                    throw NotSupported("the expression " + e.GetType().Name);
            }
        }

        /// <summary>CAST/CONVERT to a string type without a length means 30 characters.</summary>
        static SqlType CastType(DataTypeReference reference)
        {
            var t = SqlType.From(reference);
            if (t.IsString && t.Length == 1 && reference is SqlDataTypeReference sql && sql.Parameters.Count == 0) t = new SqlType(t.Name, 30);
            return t;
        }

        public SqlType Type(ScalarExpression e)
        {
            Expr(e, out var t);
            return t;
        }

        string Args(IEnumerable<ScalarExpression> args) => string.Join(", ", args.Select(a => Expr(a, out _)));

        string Global(string name, out SqlType t)
        {
            t = SqlType.Int;
            switch (name.ToUpperInvariant())
            {
                case "@@ROWCOUNT": return Param(s.RowCount);
                case "@@IDENTITY": t = SqlType.Identity; return Param(s.LastIdentity);
                case "@@TRANCOUNT": return Param((long)s.TranCount);
                case "@@ERROR": return Param((long)s.LastErrorNumber);
                case "@@SPID": t = new SqlType("smallint"); return Param((long)s.Spid);
                // No cursor state is consulted, so @@FETCH_STATUS is always -1, where SQL Server
                // reports the outcome of the last FETCH.
                case "@@FETCH_STATUS": return Param(-1L);
                // The value stays fixed at 7, where SQL Server follows SET DATEFIRST and the
                // session language.
                case "@@DATEFIRST": t = new SqlType("tinyint"); return Param(7L);
                case "@@MAX_PRECISION": t = new SqlType("tinyint"); return Param(38L);
                // @@PROCID is always 0, where SQL Server gives the object id of the running
                // module.
                case "@@PROCID": return Param(0L);
                case "@@NESTLEVEL": return Param((long)s.NestLevel);
                case "@@VERSION":
                    t = new SqlType("nvarchar", 300);
                    return Param("Microsoft SQL Server " + Engine.VersionText + " (stand-in on SQLite)");
                case "@@SERVERNAME": case "@@SERVICENAME":
                    t = new SqlType("nvarchar", 128);
                    // The server and service names are fixed strings rather than the instance's
                    // real names.
                    return Param("localhost");
                case "@@LANGUAGE":
                    t = new SqlType("nvarchar", 128);
                    return Param("us_english");
                default:
                    throw NotSupported(name);
            }
        }

        string Binary(BinaryExpression b, out SqlType t)
        {
            string l = Expr(b.FirstExpression, out var lt), r = Expr(b.SecondExpression, out var rt);
            bool known = lt != null && rt != null;
            switch (b.BinaryExpressionType)
            {
                case BinaryExpressionType.Add:
                    if (known && lt.IsString && rt.IsString)
                    {
                        t = new SqlType(lt.Name.StartsWith("n") || rt.Name.StartsWith("n") ? "nvarchar" : "varchar", lt.Length < 0 || rt.Length < 0 ? -1 : Math.Min(8000, lt.Length + rt.Length));
                        return "(" + l + " || " + r + ")";
                    }
                    t = SqlType.Higher(lt, rt);
                    if (known && lt.IsNumber && rt.IsNumber) return "(" + l + " + " + r + ")";
                    return "tsql_add(" + l + ", " + r + ")";
                case BinaryExpressionType.Subtract:
                    t = SqlType.Higher(lt, rt);
                    if (known && lt.IsNumber && rt.IsNumber) return "(" + l + " - " + r + ")";
                    return "tsql_sub(" + l + ", " + r + ")";
                case BinaryExpressionType.Multiply:
                    t = SqlType.Higher(lt, rt);
                    return "(" + l + " * " + r + ")";
                case BinaryExpressionType.Divide:
                    t = SqlType.Higher(lt, rt);
                    if (known && lt.IsNumber && !lt.IsInteger && rt.IsNumber) return "tsql_div(CAST(" + l + " AS REAL), " + r + ")";
                    return "tsql_div(" + l + ", " + r + ")";
                case BinaryExpressionType.Modulo:
                    t = SqlType.Higher(lt, rt);
                    return "(" + l + " % " + r + ")";
                case BinaryExpressionType.BitwiseAnd:
                    t = SqlType.Higher(lt, rt);
                    return "(" + l + " & " + r + ")";
                case BinaryExpressionType.BitwiseOr:
                    t = SqlType.Higher(lt, rt);
                    return "(" + l + " | " + r + ")";
                default:
                    t = SqlType.Higher(lt, rt);
                    return "((" + l + " | " + r + ") - (" + l + " & " + r + "))";
            }
        }

        static string DatePart(ScalarExpression e)
        {
            string p = e switch
            {
                ColumnReferenceExpression c => c.MultiPartIdentifier.Identifiers.Last().Value,
                StringLiteral s => s.Value,
                IdentifierLiteral id => id.Value,
                _ => throw NotSupported("this date part (" + e.GetType().Name + ")")
            };
            return "'" + p.ToLowerInvariant() + "'";
        }

        string Function(FunctionCall f, out SqlType t)
        {
            t = null;
            string name = f.FunctionName.Value.ToUpperInvariant();
            var ps = f.Parameters;
            string A(int i) => i < ps.Count ? Expr(ps[i], out _) : "NULL";
            string over = "";
            if (f.OverClause != null)
            {
                var parts = new List<string>();
                if (f.OverClause.Partitions.Count > 0) parts.Add("PARTITION BY " + Args(f.OverClause.Partitions));
                if (f.OverClause.OrderByClause != null) parts.Add(OrderAndLimit(f.OverClause.OrderByClause, null, null, false).Trim());
                over = " OVER (" + string.Join(" ", parts) + ")";
            }
            // An unqualified name that matches a stored routine and is not in the short IsBuiltin
            // list calls the user function here. SQL Server requires a schema prefix for scalar
            // user functions and always reads an unqualified name as a built-in.
            if (f.CallTarget != null || s.Routine(f.FunctionName.Value) != null && !IsBuiltin(name)) return UserFunction(f, out t);
            string distinct = f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
            switch (name)
            {
                case "GETDATE": case "CURRENT_TIMESTAMP": t = SqlType.DateTime; return "tsql_getdate()";
                case "SYSDATETIME": t = new SqlType("datetime2"); return "tsql_getdate()";
                case "GETUTCDATE": t = SqlType.DateTime; return "tsql_getutcdate()";
                case "SYSUTCDATETIME": t = new SqlType("datetime2"); return "tsql_getutcdate()";
                case "SYSDATETIMEOFFSET": t = new SqlType("datetimeoffset"); return "tsql_sysdatetimeoffset()";
                case "ISNULL":
                {
                    string a = Expr(ps[0], out var at), b = Expr(ps[1], out var bt);
                    t = at ?? bt;
                    return "ifnull(" + a + ", " + b + ")";
                }
                case "COALESCE":
                {
                    var parts = new List<string>();
                    foreach (var p in ps) { parts.Add(Expr(p, out var xt)); t = SqlType.Higher(t, xt); }
                    return "coalesce(" + string.Join(", ", parts) + ")";
                }
                case "NULLIF": return "nullif(" + Expr(ps[0], out t) + ", " + A(1) + ")";
                case "LEN": t = SqlType.Int; return "tsql_len(" + A(0) + ")";
                case "DATALENGTH": t = SqlType.Int; return "tsql_datalength(" + A(0) + ")";
                case "CHARINDEX": t = SqlType.Int; return "tsql_charindex(" + A(0) + ", " + A(1) + ", " + (ps.Count > 2 ? A(2) : "1") + ")";
                case "SUBSTRING": { string a = Expr(ps[0], out t); return "tsql_substring(" + a + ", " + A(1) + ", " + A(2) + ")"; }
                case "LEFT": { string a = Expr(ps[0], out t); return "tsql_left(" + a + ", " + A(1) + ")"; }
                case "RIGHT": { string a = Expr(ps[0], out t); return "tsql_right(" + a + ", " + A(1) + ")"; }
                case "LTRIM": return "ltrim(" + Expr(ps[0], out t) + ")";
                case "RTRIM": return "rtrim(" + Expr(ps[0], out t) + ")";
                case "TRIM": return "trim(" + Expr(ps[0], out t) + ")";
                case "UPPER": return "tsql_upper(" + Expr(ps[0], out t) + ")";
                case "LOWER": return "tsql_lower(" + Expr(ps[0], out t) + ")";
                case "REPLACE": { string a = Expr(ps[0], out t); return "tsql_replace(" + a + ", " + A(1) + ", " + A(2) + ")"; }
                case "REPLICATE": t = new SqlType("nvarchar", -1); return "tsql_replicate(" + A(0) + ", " + A(1) + ")";
                case "SPACE": t = new SqlType("varchar", -1); return "tsql_replicate(' ', " + A(0) + ")";
                case "REVERSE": return "tsql_reverse(" + Expr(ps[0], out t) + ")";
                case "STUFF": { string a = Expr(ps[0], out t); return "tsql_stuff(" + a + ", " + A(1) + ", " + A(2) + ", " + A(3) + ")"; }
                case "CONCAT": t = new SqlType("nvarchar", -1); return "tsql_concat(" + Args(ps) + ")";
                case "STR": t = new SqlType("varchar", 10); return "tsql_str(" + A(0) + ", " + (ps.Count > 1 ? A(1) : "10") + ", " + (ps.Count > 2 ? A(2) : "0") + ")";
                case "CHAR": case "NCHAR": t = new SqlType("nchar", 1); return "char(" + A(0) + ")";
                case "ASCII": case "UNICODE": t = SqlType.Int; return "unicode(" + A(0) + ")";
                case "FORMAT": t = new SqlType("nvarchar", 4000); return "tsql_format(" + A(0) + ", " + A(1) + ")";
                case "DATEADD":
                {
                    string d = Expr(ps[2], out t);
                    if (t == null || !t.IsDate) t = SqlType.DateTime;
                    return "tsql_dateadd(" + DatePart(ps[0]) + ", " + A(1) + ", " + d + ")";
                }
                case "DATEDIFF": t = SqlType.Int; return "tsql_datediff(" + DatePart(ps[0]) + ", " + A(1) + ", " + A(2) + ")";
                case "DATEDIFF_BIG": t = SqlType.BigInt; return "tsql_datediff(" + DatePart(ps[0]) + ", " + A(1) + ", " + A(2) + ")";
                case "DATEPART": t = SqlType.Int; return "tsql_datepart(" + DatePart(ps[0]) + ", " + A(1) + ")";
                case "DATENAME": t = new SqlType("nvarchar", 30); return "tsql_datename(" + DatePart(ps[0]) + ", " + A(1) + ")";
                case "YEAR": case "MONTH": case "DAY": t = SqlType.Int; return "tsql_datepart('" + name.ToLowerInvariant() + "', " + A(0) + ")";
                case "EOMONTH": t = new SqlType("date"); return "tsql_eomonth(" + A(0) + ", " + (ps.Count > 1 ? A(1) : "0") + ")";
                case "DATEFROMPARTS": t = new SqlType("date"); return "tsql_datefromparts(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
                case "ISDATE": t = SqlType.Int; return "tsql_isdate(" + A(0) + ")";
                case "ISNUMERIC": t = SqlType.Int; return "tsql_isnumeric(" + A(0) + ")";
                case "COUNT":
                    t = SqlType.Int;
                    if (ps.Count == 1 && ps[0] is ColumnReferenceExpression star && star.ColumnType == ColumnType.Wildcard) return "count(*)" + over;
                    return "count(" + distinct + A(0) + ")" + over;
                case "COUNT_BIG":
                    t = SqlType.BigInt;
                    if (ps.Count == 1 && ps[0] is ColumnReferenceExpression star2 && star2.ColumnType == ColumnType.Wildcard) return "count(*)" + over;
                    return "count(" + distinct + A(0) + ")" + over;
                case "SUM":
                {
                    string a = Expr(ps[0], out var at);
                    t = at == null ? null : at.Name is "tinyint" or "smallint" or "int" or "bit" ? SqlType.Int : at.IsExact && at.Name is "decimal" or "numeric" ? new SqlType("decimal", 0, 38, at.Scale) : at;
                    return "sum(" + distinct + a + ")" + over;
                }
                case "AVG":
                {
                    string a = Expr(ps[0], out var at);
                    t = at == null ? null : at.Name is "tinyint" or "smallint" or "int" or "bit" ? SqlType.Int : at.IsExact && at.Name is "decimal" or "numeric" ? new SqlType("decimal", 0, 38, 6) : at;
                    return t != null && t.IsInteger ? "CAST(avg(" + distinct + a + ") AS INTEGER)" + over : "avg(" + distinct + a + ")" + over;
                }
                case "MIN": case "MAX": return name.ToLowerInvariant() + "(" + distinct + Expr(ps[0], out t) + ")" + over;
                // STRING_AGG ignores WITHIN GROUP and OVER, so the order of the joined values is
                // whatever SQLite's group_concat yields, unlike SQL Server, which applies the
                // requested order.
                case "STRING_AGG": t = new SqlType("nvarchar", -1); return "group_concat(" + A(0) + ", " + A(1) + ")";
                case "ROW_NUMBER": case "RANK": case "DENSE_RANK": t = SqlType.BigInt; return name.ToLowerInvariant() + "()" + over;
                case "ABS": return "abs(" + Expr(ps[0], out t) + ")";
                case "SIGN": return "tsql_sign(" + Expr(ps[0], out t) + ")";
                case "ROUND": return "tsql_round(" + Expr(ps[0], out t) + ", " + A(1) + ", " + (ps.Count > 2 ? A(2) : "0") + ")";
                case "FLOOR": return "tsql_floor(" + Expr(ps[0], out t) + ")";
                case "CEILING": return "tsql_ceiling(" + Expr(ps[0], out t) + ")";
                case "POWER": return "tsql_power(" + Expr(ps[0], out t) + ", " + A(1) + ")";
                case "SQRT": t = SqlType.Float; return "tsql_power(" + A(0) + ", 0.5)";
                // Any seed argument is ignored, so RAND(seed) does not repeat its sequence as it
                // does in SQL Server.
                case "RAND": t = SqlType.Float; return "((random() & 9007199254740991) / 9007199254740992.0)";
                case "NEWID": t = new SqlType("uniqueidentifier"); return "tsql_newid()";
                case "SCOPE_IDENTITY": t = SqlType.Identity; return Param(s.ScopeIdentity);
                case "IDENT_CURRENT": t = SqlType.Identity; return "tsql_ident_current(" + A(0) + ")";
                case "OBJECT_ID": t = SqlType.Int; return "tsql_object_id(" + A(0) + ", " + A(1) + ")";
                case "OBJECT_NAME": t = new SqlType("nvarchar", 128); return "tsql_object_name(" + A(0) + ")";
                case "COL_LENGTH": t = new SqlType("smallint"); return "tsql_col_length(" + A(0) + ", " + A(1) + ")";
                case "DB_NAME": t = new SqlType("nvarchar", 128); return ps.Count == 0 ? "tsql_db_name()" : "tsql_db_name_of(" + A(0) + ")";
                // DB_ID() with no argument is fixed at 1, where SQL Server returns the id of the
                // current database.
                case "DB_ID": t = SqlType.Int; return ps.Count == 0 ? Param(1L) : "tsql_db_id(" + A(0) + ")";
                case "USER_NAME": case "SUSER_NAME": case "SUSER_SNAME": case "SESSION_USER": case "SYSTEM_USER":
                    t = new SqlType("nvarchar", 128); return Param(s.User);
                // HOST_NAME is fixed, where SQL Server returns the client workstation name.
                case "HOST_NAME": t = new SqlType("nvarchar", 128); return Param("localhost");
                case "APP_NAME": t = new SqlType("nvarchar", 128); return Param(s.AppName);
                case "SERVERPROPERTY": t = new SqlType("nvarchar", 128); return "tsql_serverproperty(" + A(0) + ")";
                case "ERROR_MESSAGE": t = new SqlType("nvarchar", 4000); return Param(s.CaughtError?.Message);
                case "ERROR_NUMBER": return Param(s.CaughtError == null ? null : (object)(long)s.CaughtError.Number);
                case "ERROR_SEVERITY": return Param(s.CaughtError == null ? null : (object)(long)s.CaughtError.Severity);
                case "ERROR_STATE": return Param(s.CaughtError == null ? null : (object)(long)s.CaughtError.State);
                // Inside a CATCH block the line is always 1, where SQL Server reports the line
                // that raised the error.
                case "ERROR_LINE": return Param(s.CaughtError == null ? null : (object)1L);
                // ERROR_PROCEDURE is always NULL here, even when the error came from a procedure
                // or trigger, which SQL Server would name.
                case "ERROR_PROCEDURE": t = new SqlType("nvarchar", 128); return Param(null);
                // XACT_STATE never returns -1, so an uncommittable transaction is not reported as
                // it is in SQL Server.
                case "XACT_STATE": return Param(s.TranCount > 0 ? 1L : 0L);
                default:
                    if (s.Routine(f.FunctionName.Value) != null) return UserFunction(f, out t);
                    throw new TsqlError(195, "'" + f.FunctionName.Value + "' is not a recognized built-in function name.");
            }
        }

        static bool IsBuiltin(string name) => name is "GETDATE" or "ISNULL" or "LEN" or "COUNT" or "SUM" or "MAX" or "MIN" or "AVG";

        string UserFunction(FunctionCall f, out SqlType t)
        {
            string name = f.FunctionName.Value;
            var routine = s.Routine(name) ?? throw new TsqlError(4121, "Cannot find either column \"dbo\" or the user-defined function or aggregate \"dbo." + name + "\", or the name is ambiguous.");
            var body = s.Parsed(routine) as FunctionStatementBody;
            if (body?.ReturnType is not ScalarFunctionReturnType scalar) throw new TsqlError(4121, "'" + name + "' is not a scalar function.");
            t = SqlType.From(scalar.DataType);
            return "tsql_udf(" + Literal(name) + (f.Parameters.Count > 0 ? ", " + Args(f.Parameters) : "") + ")";
        }

        // ---------------- predicates ----------------

        /// <summary>T-SQL converts the string side of a comparison to the other side's type ('True' to bit, '2024-01-01' to datetime).</summary>
        void Coerce(ScalarExpression e, ref string sql, SqlType own, SqlType other)
        {
            if (other == null || other.IsString || own == null || !own.IsString || other.Name == "sql_variant") return;
            if (e is StringLiteral lit)
            {
                // When a string literal does not convert to the other side's type, the conversion
                // error is swallowed and the literal is compared as is, where SQL Server would
                // fail the statement with a conversion error.
                try { sql = Literal(Conv.ToStore(lit.Value, other)); }
                catch (TsqlError) { }
                return;
            }
            // Non-literal strings go through the TRY form of tsql_cast (last argument 1), so an
            // unconvertible value becomes NULL and the row simply fails to match, instead of
            // raising SQL Server's conversion error.
            sql = "tsql_cast(" + sql + ", " + Literal(other.ToString()) + ", NULL, 1)";
        }

        string Compare(ScalarExpression a, ScalarExpression b, string op)
        {
            string sa = Expr(a, out var ta), sb = Expr(b, out var tb);
            Coerce(a, ref sa, ta, tb);
            Coerce(b, ref sb, tb, ta);
            bool text = (ta != null && ta.IsString || tb != null && tb.IsString) && !(ta != null && !ta.IsString) && !(tb != null && !tb.IsString);
            // NOCASE folds only ASCII letters and does not pad trailing spaces, so 'a' = 'a ' is
            // false here but true in SQL Server, and non-ASCII case pairs do not match as they do
            // under SQL Server's default case-insensitive collations.
            return sa + " " + op + " " + sb + (text ? " COLLATE NOCASE" : "");
        }

        public string Bool(BooleanExpression b)
        {
            switch (b)
            {
                case BooleanBinaryExpression bb:
                    return "(" + Bool(bb.FirstExpression) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + Bool(bb.SecondExpression) + ")";
                case BooleanNotExpression n:
                    return "NOT (" + Bool(n.Expression) + ")";
                case BooleanParenthesisExpression p:
                    return "(" + Bool(p.Expression) + ")";
                case BooleanComparisonExpression c:
                {
                    string op = c.ComparisonType switch
                    {
                        BooleanComparisonType.Equals => "=",
                        BooleanComparisonType.GreaterThan => ">",
                        BooleanComparisonType.LessThan => "<",
                        BooleanComparisonType.GreaterThanOrEqualTo => ">=",
                        BooleanComparisonType.LessThanOrEqualTo => "<=",
                        BooleanComparisonType.NotEqualToBrackets => "<>",
                        BooleanComparisonType.NotEqualToExclamation => "<>",
                        BooleanComparisonType.NotLessThan => ">=",
                        BooleanComparisonType.NotGreaterThan => "<=",
                        _ => throw NotSupported("the comparison " + c.ComparisonType)
                    };
                    return "(" + Compare(c.FirstExpression, c.SecondExpression, op) + ")";
                }
                case BooleanIsNullExpression i:
                    return "(" + Expr(i.Expression, out _) + (i.IsNot ? " IS NOT NULL" : " IS NULL") + ")";
                case InPredicate p:
                {
                    string x = Expr(p.Expression, out var xt);
                    string not = p.NotDefined ? " NOT" : "";
                    if (p.Subquery != null) return "(" + x + not + " IN (" + Query(p.Subquery.QueryExpression, out _) + "))";
                    var values = p.Values.Select(v =>
                    {
                        string sv = Expr(v, out var vt);
                        Coerce(v, ref sv, vt, xt);
                        return sv;
                    });
                    return "(" + x + not + " IN (" + string.Join(", ", values) + ")" + (xt != null && xt.IsString ? "" : "") + ")";
                }
                case LikePredicate l:
                    // SQLite's LIKE has no [ ] character classes, so a pattern such as '[a-c]%'
                    // matches brackets literally here, unlike SQL Server. Its case folding also
                    // covers only ASCII letters.
                    return "(" + Expr(l.FirstExpression, out _) + (l.NotDefined ? " NOT" : "") + " LIKE " + Expr(l.SecondExpression, out _) +
                        (l.EscapeExpression != null ? " ESCAPE " + Expr(l.EscapeExpression, out _) : "") + ")";
                case ExistsPredicate ex:
                    return "EXISTS (" + Query(ex.Subquery.QueryExpression, out _) + ")";
                case BooleanTernaryExpression t:
                {
                    string x = Expr(t.FirstExpression, out var xt);
                    string lo = Expr(t.SecondExpression, out var lt), hi = Expr(t.ThirdExpression, out var ht);
                    Coerce(t.SecondExpression, ref lo, lt, xt);
                    Coerce(t.ThirdExpression, ref hi, ht, xt);
                    return "(" + x + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT" : "") + " BETWEEN " + lo + " AND " + hi + ")";
                }
                default:
                    throw NotSupported("the condition " + b.GetType().Name);
            }
        }
    }
}
