// Part of a stand-in for Microsoft SQL Server: T-SQL built-in functions as SQLite functions.
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    public static class Functions
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static object N(object v) => v is DBNull ? null : v;

        /// <summary>Runs a function body; T-SQL errors travel through SQLite with their number in the message.</summary>
        static object R(Func<object> body)
        {
            try
            {
                return body() ?? DBNull.Value;
            }
            catch (TsqlError e)
            {
                throw new Exception("[tsql:" + e.Number + "] " + e.Message);
            }
        }

        static void F(SqliteConnection c, string name, Func<object, object> f) =>
            c.CreateFunction<object, object>(name, a => R(() => f(N(a))), false);

        static void F(SqliteConnection c, string name, Func<object, object, object> f) =>
            c.CreateFunction<object, object, object>(name, (a, b) => R(() => f(N(a), N(b))), false);

        static void F(SqliteConnection c, string name, Func<object, object, object, object> f) =>
            c.CreateFunction<object, object, object, object>(name, (a, b, d) => R(() => f(N(a), N(b), N(d))), false);

        static void F(SqliteConnection c, string name, Func<object, object, object, object, object> f) =>
            c.CreateFunction<object, object, object, object, object>(name, (a, b, d, e) => R(() => f(N(a), N(b), N(d), N(e))), false);

        static void V(SqliteConnection c, string name, Func<object[], object> f) =>
            c.CreateFunction<object>(name, args => R(() => f(args.Select(N).ToArray())), false);

        static string S(object v) => Conv.ToText(v);
        static long L(object v) => Conv.ToLong(v, SqlType.BigInt);

        public static void Register(SqliteConnection c, Session s)
        {
            F(c, "tsql_add", Add);
            F(c, "tsql_sub", Sub);
            F(c, "tsql_div", (a, b) =>
            {
                if (a == null || b == null) return null;
                if (a is long x && b is long y)
                {
                    if (y == 0) throw new TsqlError(8134, "Divide by zero error encountered.");
                    return x / y;
                }
                double d = Conv.ToDouble(b);
                if (d == 0) throw new TsqlError(8134, "Divide by zero error encountered.");
                return Conv.ToDouble(a) / d;
            });
            F(c, "tsql_cast", (v, type, style, lenient) => Cast(v, type, style, lenient));
            c.CreateFunction("tsql_getdate", () => Conv.FormatDate(DateTime.Now));
            c.CreateFunction("tsql_getutcdate", () => Conv.FormatDate(DateTime.UtcNow));
            c.CreateFunction("tsql_sysdatetimeoffset", () => Conv.FormatOffset(DateTimeOffset.Now));
            F(c, "tsql_dateadd", (part, n, d) => d == null || n == null ? null : DateResult(d, AddPart(S(part), L(n), Conv.ToDateTime(d))));
            F(c, "tsql_datediff", (part, a, b) => a == null || b == null ? null : (object)DateDiff(S(part), Conv.ToDateTime(a), Conv.ToDateTime(b)));
            F(c, "tsql_datepart", (part, d) => d == null ? null : (object)DatePart(S(part), Conv.ToDateTime(d)));
            F(c, "tsql_datename", (part, d) => d == null ? null : DateName(S(part), Conv.ToDateTime(d)));
            F(c, "tsql_eomonth", (d, n) =>
            {
                if (d == null) return null;
                var x = Conv.ToDateTime(d).AddMonths((int)L(n ?? 0L));
                return Conv.FormatDate(new DateTime(x.Year, x.Month, DateTime.DaysInMonth(x.Year, x.Month)));
            });
            F(c, "tsql_datefromparts", (y, m, d) => y == null || m == null || d == null ? null : Conv.FormatDate(new DateTime((int)L(y), (int)L(m), (int)L(d))));
            F(c, "tsql_isdate", v => v is string str && Conv.TryParseDate(str, out _) ? 1L : 0L);
            F(c, "tsql_isnumeric", v => v is long || v is double || v is string str && double.TryParse(str.Trim(), NumberStyles.Any, Inv, out _) ? 1L : 0L);
            F(c, "tsql_len", v => v == null ? null : (object)(long)S(v).TrimEnd(' ').Length);
            // Every string counts two bytes per character, and every value that is neither binary
            // nor string counts 8. SQL Server instead measures by the declared type, so a varchar
            // gives one byte per character and an int gives 4.
            F(c, "tsql_datalength", v => v == null ? null : v is byte[] b ? b.Length : v is string str ? str.Length * 2L : v is double ? 8L : (object)8L);
            F(c, "tsql_charindex", (find, str, start) =>
            {
                if (find == null || str == null) return null;
                string f = S(find), t = S(str);
                int from = Math.Max(0, (int)L(start ?? 1L) - 1);
                if (from > t.Length) return 0L;
                return (long)(t.IndexOf(f, from, StringComparison.OrdinalIgnoreCase) + 1);
            });
            F(c, "tsql_substring", (str, start, len) =>
            {
                if (str == null || start == null || len == null) return null;
                // A negative length gives an empty result here. SQL Server's SUBSTRING raises an
                // invalid length error instead.
                long from = L(start), to = from + L(len);
                if (str is byte[] bytes)
                {
                    from = Math.Max(from, 1); to = Math.Min(to, bytes.Length + 1);
                    return to <= from ? new byte[0] : bytes.Skip((int)from - 1).Take((int)(to - from)).ToArray();
                }
                string t = S(str);
                from = Math.Max(from, 1); to = Math.Min(to, t.Length + 1);
                return to <= from ? "" : t.Substring((int)from - 1, (int)(to - from));
            });
            // A negative count is clamped to 0 and gives an empty string. SQL Server's LEFT raises
            // an invalid length error instead.
            F(c, "tsql_left", (str, n) => str == null || n == null ? null : S(str).Substring(0, (int)Math.Min(Math.Max(0, L(n)), S(str).Length)));
            F(c, "tsql_right", (str, n) =>
            {
                if (str == null || n == null) return null;
                string t = S(str);
                // A negative count is clamped to 0, so the result is empty. SQL Server's RIGHT
                // raises an invalid length error instead.
                int k = (int)Math.Min(Math.Max(0, L(n)), t.Length);
                return t.Substring(t.Length - k);
            });
            F(c, "tsql_upper", v => v == null ? null : S(v).ToUpper(Inv));
            F(c, "tsql_lower", v => v == null ? null : S(v).ToLower(Inv));
            F(c, "tsql_replace", (str, a, b) =>
            {
                if (str == null || a == null || b == null) return null;
                string find = S(a);
                return find.Length == 0 ? S(str) : S(str).Replace(find, S(b), StringComparison.OrdinalIgnoreCase);
            });
            // A negative count gives an empty string here. SQL Server's REPLICATE returns NULL for
            // it.
            F(c, "tsql_replicate", (str, n) => str == null || n == null ? null : string.Concat(Enumerable.Repeat(S(str), (int)Math.Max(0, L(n)))));
            F(c, "tsql_reverse", v => v == null ? null : new string(S(v).Reverse().ToArray()));
            F(c, "tsql_stuff", (str, start, len, ins) =>
            {
                if (str == null || start == null || len == null) return null;
                string t = S(str);
                int from = (int)L(start) - 1, n = (int)L(len);
                if (from < 0 || from > t.Length || n < 0) return null;
                return t.Substring(0, from) + S(ins) + t.Substring(Math.Min(t.Length, from + n));
            });
            V(c, "tsql_concat", args => string.Concat(args.Select(a => S(a) ?? "")));
            F(c, "tsql_str", (v, len, dec) =>
            {
                if (v == null) return null;
                string t = Conv.ToDouble(v).ToString("F" + L(dec ?? 0L), Inv);
                int n = (int)L(len ?? 10L);
                return t.Length > n ? new string('*', n) : t.PadLeft(n);
            });
            F(c, "tsql_format", (v, fmt) =>
            {
                if (v == null || fmt == null) return null;
                if (v is string str && Conv.TryParseDate(str, out var d)) return d.ToString(S(fmt), Inv);
                return Conv.ToDouble(v).ToString(S(fmt), Inv);
            });
            F(c, "tsql_sign", v => v == null ? null : v is long l ? Math.Sign(l) : (object)(double)Math.Sign(Conv.ToDouble(v)));
            F(c, "tsql_round", (v, n, f) =>
            {
                if (v == null || n == null) return null;
                int digits = (int)L(n);
                bool truncate = f != null && L(f) != 0;
                double x = Conv.ToDouble(v), scale = Math.Pow(10, digits);
                double r = truncate ? Math.Truncate(x * scale) / scale : Math.Round(x * scale, MidpointRounding.AwayFromZero) / scale;
                return v is long ? (object)(long)r : r;
            });
            F(c, "tsql_floor", v => v == null ? null : v is long ? v : Math.Floor(Conv.ToDouble(v)));
            F(c, "tsql_ceiling", v => v == null ? null : v is long ? v : Math.Ceiling(Conv.ToDouble(v)));
            F(c, "tsql_power", (a, b) =>
            {
                if (a == null || b == null) return null;
                double r = Math.Pow(Conv.ToDouble(a), Conv.ToDouble(b));
                // The result is a long only when both inputs are long and the value is whole;
                // otherwise it is a double, so 2 to the power -1 gives 0.5. SQL Server's POWER
                // keeps the type of the first argument and gives 0 for that int input.
                return a is long && b is long && r == Math.Floor(r) && Math.Abs(r) < 9e18 ? (object)(long)r : r;
            });
            c.CreateFunction("tsql_newid", () => Guid.NewGuid().ToString("D").ToUpperInvariant());
            F(c, "tsql_object_id", (name, type) => name == null ? null : ObjectId(s, S(name), S(type)));
            F(c, "tsql_object_name", id =>
            {
                if (id == null) return null;
                long v = L(id);
                lock (s.Db)
                    return s.Db.Tables.Values.FirstOrDefault(t => t.ObjectId == v)?.Name ?? s.Db.Routines.Values.FirstOrDefault(r => r.ObjectId == v)?.Name;
            });
            F(c, "tsql_col_length", (table, column) =>
            {
                if (table == null || column == null) return null;
                string tn = Session.PlainName(S(table));
                var t = tn.StartsWith("#") ? s.TempTable(tn) : s.Table(tn);
                var col = t?.Column(S(column));
                return col == null ? null : (object)(long)col.Type.MaxLength;
            });
            F(c, "tsql_ident_current", name =>
            {
                var t = name == null ? null : s.Table(Session.PlainName(S(name)));
                return t?.IdentCurrent ?? (t?.IdentityColumn != null ? (object)t.IdentityColumn.Seed : null);
            });
            c.CreateFunction("tsql_db_name", () => s.Db.Name);
            F(c, "tsql_db_name_of", id => id == null ? null : s.Engine.DatabaseNames().ElementAtOrDefault((int)L(id) - 1));
            F(c, "tsql_db_id", name =>
            {
                var names = s.Engine.DatabaseNames().ToList();
                int i = names.FindIndex(n => string.Equals(n, S(name), StringComparison.OrdinalIgnoreCase));
                return i < 0 ? null : (object)(long)(i + 1);
            });
            // Every property comes from fixed text or a setting of this engine, and the machine
            // and server names are always localhost. SQL Server reports these from the running
            // host and installation.
            F(c, "tsql_serverproperty", p => (S(p) ?? "").ToLowerInvariant() switch
            {
                "productversion" => Engine.VersionText + ".0",
                "productlevel" => "SP4",
                "edition" => "Express Edition (64-bit)",
                "engineedition" => 4L,
                "machinename" or "servername" => "localhost",
                "collation" => "SQL_Latin1_General_CP1_CI_AS",
                "instancedefaultbackuppath" => s.Engine.DataDir,
                "isfulltextinstalled" or "isclustered" or "isintegratedsecurityonly" => 0L,
                _ => null
            });
            V(c, "tsql_udf", args => s.CallFunction(S(args[0]), args.Skip(1).ToArray()));
            F(c, "tsql_max_length", tn => (long)SqlType.Parse(S(tn)).MaxLength);
            F(c, "tsql_type_part", (tn, part) => TypePart(SqlType.Parse(S(tn)), S(part)));
        }

        static object TypePart(SqlType t, string part)
        {
            switch (part)
            {
                case "name": return t.Name;
                case "length": return t.IsString || t.IsBinary ? (object)(long)t.Length : null;
                case "precision":
                    return t.Name switch
                    {
                        "decimal" or "numeric" => (long)t.Precision, "bigint" => 19L, "int" => 10L, "smallint" => 5L, "tinyint" => 3L, "bit" => 1L,
                        "float" => 53L, "real" => 24L, "money" => 19L, "smallmoney" => 10L, "datetime" => 23L, "datetime2" => 27L, "date" => 10L, _ => 0L
                    };
                default:
                    return t.Name switch { "decimal" or "numeric" => (long)t.Scale, "money" or "smallmoney" => 4L, "datetime" => 3L, "datetime2" or "time" or "datetimeoffset" => 7L, _ => 0L };
            }
        }

        static object ObjectId(Session s, string name, string type)
        {
            string plain = Session.PlainName(name);
            type = type?.Trim().ToUpperInvariant();
            if (plain.StartsWith("#")) return s.TempTable(plain) != null && (type == null || type == "U") ? (object)(long)(-1000 - Math.Abs(plain.GetHashCode() % 100000)) : null;
            var t = s.Table(plain);
            if (t != null && (type == null || type == (t.IsView ? "V" : "U"))) return (long)t.ObjectId;
            var r = s.Routine(plain);
            if (r != null && (type == null || type == r.Type)) return (long)r.ObjectId;
            return null;
        }

        static object Cast(object v, object type, object style, object lenient)
        {
            if (v == null) return null;
            var t = SqlType.Parse(S(type));
            try
            {
                if (t.IsString && style != null && !(v is long) && !(v is double)) v = Conv.FormatStyled(v, (int)L(style));
                if (t.IsString && v is string str && str.Length > 0 && Conv.TryParseOffset(str, out _) == false && style == null && IsCanonicalDate(str) && str.EndsWith(".0000000"))
                    v = str.Substring(0, str.Length - 8);
                var r = Conv.ToStore(v, t);
                if (r is string rs && t.IsString && t.Length > 0 && rs.Length > t.Length) r = rs.Substring(0, t.Length);
                return r;
            }
            catch (TsqlError) when (lenient is long l && l != 0)
            {
                return null;
            }
        }

        static readonly Regex CanonicalDate = new Regex(@"^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{7}$", RegexOptions.Compiled);

        static bool IsCanonicalDate(string s) => CanonicalDate.IsMatch(s);

        static bool IsNumber(object v) => v is long || v is double;

        static object Number(object v)
        {
            if (v is string s)
            {
                if (long.TryParse(s.Trim(), NumberStyles.Integer, Inv, out var l)) return l;
                return Conv.ToDouble(s);
            }
            return v;
        }

        public static object Add(object a, object b)
        {
            if (a == null || b == null) return null;
            if (a is string sa && b is string sb) return sa + sb;
            if (a is byte[] ba && b is byte[] bb) return ba.Concat(bb).ToArray();
            if (a is string da && IsCanonicalDate(da) && IsNumber(b)) return Conv.FormatDate(Conv.ToDateTime(da).AddDays(Conv.ToDouble(b)));
            if (b is string db && IsCanonicalDate(db) && IsNumber(a)) return Conv.FormatDate(Conv.ToDateTime(db).AddDays(Conv.ToDouble(a)));
            a = Number(a);
            b = Number(b);
            if (a is long x && b is long y) return x + y;
            return Conv.ToDouble(a) + Conv.ToDouble(b);
        }

        public static object Sub(object a, object b)
        {
            if (a == null || b == null) return null;
            if (a is string da && IsCanonicalDate(da))
            {
                if (b is string db && IsCanonicalDate(db)) return Conv.FormatDate(new DateTime(1900, 1, 1) + (Conv.ToDateTime(da) - Conv.ToDateTime(db)));
                return Conv.FormatDate(Conv.ToDateTime(da).AddDays(-Conv.ToDouble(b)));
            }
            a = Number(a);
            b = Number(b);
            if (a is long x && b is long y) return x - y;
            return Conv.ToDouble(a) - Conv.ToDouble(b);
        }

        static string Part(string p) => p.ToLowerInvariant() switch
        {
            "yy" or "yyyy" or "year" => "year",
            "qq" or "q" or "quarter" => "quarter",
            "mm" or "m" or "month" => "month",
            "dy" or "y" or "dayofyear" => "dayofyear",
            "dd" or "d" or "day" => "day",
            "wk" or "ww" or "week" => "week",
            "dw" or "w" or "weekday" => "weekday",
            "hh" or "hour" => "hour",
            "mi" or "n" or "minute" => "minute",
            "ss" or "s" or "second" => "second",
            "ms" or "millisecond" => "millisecond",
            "mcs" or "microsecond" => "microsecond",
            "ns" or "nanosecond" => "nanosecond",
            "isowk" or "isoww" or "iso_week" => "iso_week",
            _ => throw new TsqlError(155, "'" + p + "' is not a recognized datepart option.")
        };

        static object DateResult(object input, DateTime d)
        {
            if (input is string s && Conv.TryParseOffset(s, out var o)) return Conv.FormatOffset(new DateTimeOffset(d, o.Offset));
            return Conv.FormatDate(d);
        }

        static DateTime AddPart(string part, long n, DateTime d) => Part(part) switch
        {
            "year" => d.AddYears((int)n),
            "quarter" => d.AddMonths((int)n * 3),
            "month" => d.AddMonths((int)n),
            "dayofyear" or "day" or "weekday" => d.AddDays(n),
            "week" => d.AddDays(7 * n),
            "hour" => d.AddHours(n),
            "minute" => d.AddMinutes(n),
            "second" => d.AddSeconds(n),
            "millisecond" => d.AddMilliseconds(n),
            "microsecond" => d.AddTicks(n * 10),
            "nanosecond" => d.AddTicks(n / 100),
            _ => throw new TsqlError(9810, "The datepart " + part + " is not supported by date function dateadd.")
        };

        /// <summary>
        /// Counts come back as long with no overflow check. SQL Server's DATEDIFF returns int and
        /// raises an error when the count does not fit.
        /// </summary>
        static long DateDiff(string part, DateTime a, DateTime b)
        {
            static DateTime Trunc(DateTime d, long unit) => new DateTime(d.Ticks - d.Ticks % unit);
            return Part(part) switch
            {
                "year" => b.Year - a.Year,
                "quarter" => (b.Year * 4 + (b.Month - 1) / 3) - (a.Year * 4 + (a.Month - 1) / 3),
                "month" => (b.Year * 12 + b.Month) - (a.Year * 12 + a.Month),
                "dayofyear" or "day" or "weekday" => (long)(b.Date - a.Date).TotalDays,
                "week" => (long)((b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7),
                "hour" => (Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).Ticks / TimeSpan.TicksPerHour,
                "minute" => (Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).Ticks / TimeSpan.TicksPerMinute,
                "second" => (Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).Ticks / TimeSpan.TicksPerSecond,
                "millisecond" => (Trunc(b, TimeSpan.TicksPerMillisecond) - Trunc(a, TimeSpan.TicksPerMillisecond)).Ticks / TimeSpan.TicksPerMillisecond,
                "microsecond" => (b - a).Ticks / 10,
                "nanosecond" => (b - a).Ticks * 100,
                _ => throw new TsqlError(9810, "The datepart " + part + " is not supported by date function datediff.")
            };
        }

        /// <summary>
        /// Week and weekday always treat Sunday as the first day, so Sunday gives weekday 1,
        /// whatever SET DATEFIRST says. SQL Server applies that setting to both parts.
        /// </summary>
        static long DatePart(string part, DateTime d) => Part(part) switch
        {
            "year" => d.Year,
            "quarter" => (d.Month - 1) / 3 + 1,
            "month" => d.Month,
            "dayofyear" => d.DayOfYear,
            "day" => d.Day,
            "week" => (d.DayOfYear + (int)new DateTime(d.Year, 1, 1).DayOfWeek - 1) / 7 + 1,
            "weekday" => (int)d.DayOfWeek + 1,
            "hour" => d.Hour,
            "minute" => d.Minute,
            "second" => d.Second,
            "millisecond" => d.Millisecond,
            "microsecond" => d.Ticks % TimeSpan.TicksPerSecond / 10,
            "nanosecond" => d.Ticks % TimeSpan.TicksPerSecond * 100,
            "iso_week" => ISOWeek.GetWeekOfYear(d),
            _ => 0
        };

        /// <summary>
        /// Month and weekday names always come in English from the invariant culture. SQL Server
        /// uses the session language.
        /// </summary>
        static string DateName(string part, DateTime d) => Part(part) switch
        {
            "month" => d.ToString("MMMM", Inv),
            "weekday" => d.ToString("dddd", Inv),
            _ => DatePart(part, d).ToString(Inv)
        };
    }
}
