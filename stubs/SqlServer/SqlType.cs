// Part of a stand-in for Microsoft SQL Server: T-SQL data types and the conversions between them.
using System;
using System.Globalization;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn
{
    /// <summary>A declared T-SQL type such as nvarchar(50) or decimal(18,2).</summary>
    public sealed class SqlType
    {
        public string Name;
        public int Length;
        public int Precision;
        public int Scale;

        public SqlType(string name, int length = 0, int precision = 0, int scale = 0)
        {
            Name = name.ToLowerInvariant();
            Length = length;
            Precision = precision;
            Scale = scale;
            if (Name == "sysname") { Name = "nvarchar"; Length = 128; }
            if ((Name == "decimal" || Name == "numeric") && Precision == 0) { Precision = 18; }
            // A declared string type with no length gets 1 here in every case, while SQL Server
            // uses 30 for CAST and CONVERT and 1 only in declarations.
            if (IsString && Length == 0) Length = Name == "text" || Name == "ntext" || Name == "xml" ? -1 : 1;
            if ((Name == "varbinary" || Name == "binary") && Length == 0) Length = 1;
        }

        public static readonly SqlType Int = new SqlType("int");
        public static readonly SqlType BigInt = new SqlType("bigint");
        public static readonly SqlType Bit = new SqlType("bit");
        public static readonly SqlType Float = new SqlType("float");
        public static readonly SqlType DateTime = new SqlType("datetime");
        public static readonly SqlType NVarCharMax = new SqlType("nvarchar", -1);
        public static readonly SqlType Identity = new SqlType("numeric", 0, 38, 0);

        public bool IsString => Name is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "xml";
        public bool IsInteger => Name is "bigint" or "int" or "smallint" or "tinyint" or "bit";
        public bool IsExact => Name is "decimal" or "numeric" or "money" or "smallmoney";
        public bool IsNumber => IsInteger || IsExact || Name is "float" or "real";
        public bool IsDate => Name is "datetime" or "datetime2" or "smalldatetime" or "date" or "datetimeoffset";
        public bool IsBinary => Name is "binary" or "varbinary" or "image" or "timestamp" or "rowversion";

        /// <summary>The SQLite column declaration: affinity, and case-insensitive comparison for text (as SQL Server's default collation).</summary>
        public string SqliteDecl => IsInteger ? "INTEGER" : Name is "float" or "real" || IsExact ? "REAL" : IsBinary ? "BLOB" :
            IsString || Name == "uniqueidentifier" ? "TEXT COLLATE NOCASE" : Name == "sql_variant" ? "" : "TEXT";

        public override string ToString()
        {
            if (IsString || Name == "varbinary" || Name == "binary") return Name + "(" + (Length < 0 ? "max" : Length.ToString()) + ")";
            if (Name == "decimal" || Name == "numeric") return Name + "(" + Precision + "," + Scale + ")";
            return Name;
        }

        public static SqlType Parse(string text)
        {
            if (string.IsNullOrEmpty(text)) return null;
            text = text.Trim().ToLowerInvariant();
            string[] parts;
            int p = text.IndexOf('(');
            if (p > 0) parts = (text.Substring(0, p) + "," + text.Substring(p + 1).TrimEnd(')')).Split(',');
            else parts = text.Split('_');
            string name = parts[0].Trim();
            int a = 0, b = 0;
            if (parts.Length > 1) a = parts[1].Trim() == "max" ? -1 : int.Parse(parts[1].Trim(), CultureInfo.InvariantCulture);
            if (parts.Length > 2) b = int.Parse(parts[2].Trim(), CultureInfo.InvariantCulture);
            if (name is "decimal" or "numeric") return new SqlType(name, 0, a, b);
            // Any precision in parentheses is dropped for these types, so float(24) stays float,
            // while SQL Server turns float(1) to float(24) into real.
            if (name is "datetime2" or "time" or "datetimeoffset" or "float" or "real") return new SqlType(name);
            return new SqlType(name, a);
        }

        public static SqlType From(DataTypeReference reference)
        {
            if (reference == null) return null;
            var sql = reference as SqlDataTypeReference;
            string name = sql != null ? sql.SqlDataTypeOption.ToString() : reference.Name.BaseIdentifier.Value;
            name = name.ToLowerInvariant();
            if (name == "varbinary" || name == "varchar" || name == "nvarchar" || name == "char" || name == "nchar" || name == "binary" ||
                name == "decimal" || name == "numeric")
            {
                int a = 0, b = 0;
                if (sql != null && sql.Parameters.Count > 0)
                    a = sql.Parameters[0] is MaxLiteral ? -1 : int.Parse(sql.Parameters[0].Value, CultureInfo.InvariantCulture);
                if (sql != null && sql.Parameters.Count > 1) b = int.Parse(sql.Parameters[1].Value, CultureInfo.InvariantCulture);
                if (name is "decimal" or "numeric") return new SqlType(name, 0, a, b);
                return new SqlType(name, a);
            }
            return new SqlType(name);
        }

        /// <summary>
        /// sql_variant and xml are not in this list, so Higher lets any listed type win over them,
        /// while in SQL Server both rank above every type listed here.
        /// </summary>
        static readonly string[] Order =
        {
            "datetimeoffset", "datetime2", "datetime", "smalldatetime", "date", "time", "float", "real", "decimal", "numeric", "money",
            "smallmoney", "bigint", "int", "smallint", "tinyint", "bit", "ntext", "text", "image", "timestamp", "uniqueidentifier",
            "nvarchar", "nchar", "varchar", "char", "varbinary", "binary"
        };

        /// <summary>The type of higher precedence, as T-SQL picks it for mixed expressions.</summary>
        public static SqlType Higher(SqlType a, SqlType b)
        {
            if (a == null) return b;
            if (b == null) return a;
            int ia = Array.IndexOf(Order, a.Name), ib = Array.IndexOf(Order, b.Name);
            if (ia < 0) return b;
            if (ib < 0) return a;
            if (ia == ib && a.IsString) return new SqlType(a.Name, a.Length < 0 || b.Length < 0 ? -1 : Math.Max(a.Length, b.Length));
            return ia <= ib ? a : b;
        }

        /// <summary>
        /// A name not listed, such as rowversion, gives 231 here, while SQL Server reports
        /// rowversion as timestamp with id 189.
        /// </summary>
        public static int SystemTypeId(string name) => name switch
        {
            "image" => 34, "text" => 35, "uniqueidentifier" => 36, "date" => 40, "time" => 41, "datetime2" => 42, "datetimeoffset" => 43,
            "tinyint" => 48, "smallint" => 52, "int" => 56, "smalldatetime" => 58, "real" => 59, "money" => 60, "datetime" => 61,
            "float" => 62, "sql_variant" => 98, "ntext" => 99, "bit" => 104, "decimal" => 106, "numeric" => 108, "smallmoney" => 122,
            "bigint" => 127, "varbinary" => 165, "varchar" => 167, "binary" => 173, "char" => 175, "timestamp" => 189,
            "nvarchar" => 231, "nchar" => 239, "xml" => 241, _ => 231
        };

        /// <summary>Bytes as sys.columns.max_length reports them.</summary>
        public int MaxLength => Name switch
        {
            "bigint" or "float" or "datetime" or "money" => 8, "int" or "real" or "smalldatetime" or "smallmoney" => 4, "smallint" => 2,
            "tinyint" or "bit" => 1, "uniqueidentifier" => 16, "date" => 3, "time" => 5, "datetime2" => 8, "datetimeoffset" => 10,
            "decimal" or "numeric" => Precision <= 9 ? 5 : Precision <= 19 ? 9 : Precision <= 28 ? 13 : 17,
            "nvarchar" or "nchar" => Length < 0 ? -1 : Length * 2, "text" or "ntext" or "image" or "xml" => 16, _ => Length
        };
    }

    /// <summary>An error that goes to the client as a TDS ERROR token.</summary>
    public sealed class TsqlError : Exception
    {
        public int Number;
        public byte Severity;
        public byte State;

        public TsqlError(int number, string message, byte severity = 16, byte state = 1) : base(message)
        {
            Number = number;
            Severity = severity;
            State = state;
        }
    }

    /// <summary>
    /// Values are kept the way SQLite stores them: long (integers, bit), double (decimal, float, money), string (text,
    /// dates as 'yyyy-MM-dd HH:mm:ss.fffffff[ +hh:mm]', guids upper case), byte[] (binary) or null.
    /// </summary>
    public static class Conv
    {
        public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fffffff";
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static readonly string[] DateFormats =
        {
            "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-ddTHH:mm", "yyyy-MM-dd",
            "yyyyMMdd", "yyyyMMdd HH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm", "dd.MM.yyyy HH:mm:ss.FFFFFFF", "dd.MM.yyyy HH:mm", "dd.MM.yyyy",
            "d.M.yyyy H:mm:ss", "d.M.yyyy H:mm", "d.M.yyyy", "MM/dd/yyyy HH:mm:ss.FFFFFFF", "M/d/yyyy h:mm:ss tt", "M/d/yyyy H:mm:ss",
            "M/d/yyyy", "yyyy-MM-ddTHH:mm:ss.FFFFFFFZ", "yyyy.MM.dd", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "HH:mm:ss.FFFFFFF", "HH:mm"
        };

        public static bool TryParseDate(string s, out DateTime value)
        {
            s = s.Trim();
            if (DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces | DateTimeStyles.NoCurrentDateDefault, out value))
            {
                if (value.Year == 1 && value.Month == 1 && value.Day == 1 && s.Length <= 16 && s.Contains(':') && !s.Contains('-'))
                    value = new DateTime(1900, 1, 1) + value.TimeOfDay;
                return true;
            }
            if (TryParseOffset(s, out var dto)) { value = dto.DateTime; return true; }
            return DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out value);
        }

        public static bool TryParseOffset(string s, out DateTimeOffset value)
        {
            s = s.Trim();
            if (DateTimeOffset.TryParseExact(s, new[] { "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", "yyyy-MM-ddTHH:mm:ss.FFFFFFFzzz", "yyyy-MM-dd HH:mm:ss.FFFFFFFzzz" },
                    Inv, DateTimeStyles.None, out value)) return true;
            if (s.Length > 6 && (s[s.Length - 6] == '+' || s[s.Length - 6] == '-') && s[s.Length - 3] == ':')
                return DateTimeOffset.TryParse(s, Inv, DateTimeStyles.None, out value);
            return false;
        }

        public static string FormatDate(DateTime d) => d.ToString(DateFormat, Inv);

        public static string FormatOffset(DateTimeOffset d) => d.ToString(DateFormat, Inv) + " " + d.ToString("zzz", Inv);

        public static DateTime ToDateTime(object v)
        {
            switch (v)
            {
                case DateTime d: return d;
                case DateTimeOffset o: return o.DateTime;
                case string s:
                    if (TryParseDate(s, out var d2)) return d2;
                    throw new TsqlError(241, "Conversion failed when converting date and/or time from character string.");
                case long l: return new DateTime(1900, 1, 1).AddDays(l);
                case double f: return new DateTime(1900, 1, 1).AddDays(f);
                default: throw new TsqlError(257, "Implicit conversion to datetime is not allowed.");
            }
        }

        public static DateTimeOffset ToOffset(object v)
        {
            if (v is DateTimeOffset o) return o;
            if (v is string s && TryParseOffset(s, out var o2)) return o2;
            return new DateTimeOffset(ToDateTime(v), TimeSpan.Zero);
        }

        public static double ToDouble(object v)
        {
            switch (v)
            {
                case long l: return l;
                case double d: return d;
                case bool b: return b ? 1 : 0;
                case string s:
                    if (double.TryParse(s.Trim(), NumberStyles.Float, Inv, out var r)) return r;
                    throw new TsqlError(8114, "Error converting data type nvarchar to numeric.");
                case byte[] _: throw new TsqlError(8114, "Error converting data type varbinary to numeric.");
                default: return Convert.ToDouble(v, Inv);
            }
        }

        public static long ToLong(object v, SqlType target)
        {
            switch (v)
            {
                case long l: return l;
                case double d: return (long)Math.Truncate(d);
                case bool b: return b ? 1 : 0;
                case string s:
                    s = s.Trim();
                    if (long.TryParse(s, NumberStyles.Integer, Inv, out var r)) return r;
                    if (target.Name == "bit")
                    {
                        if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1;
                        if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0;
                    }
                    throw new TsqlError(245, "Conversion failed when converting the nvarchar value '" + s + "' to data type " + target.Name + ".");
                default: return Convert.ToInt64(v, Inv);
            }
        }

        /// <summary>Converts a value (stored form or a CLR value from the client) to the stored form of a type.</summary>
        public static object ToStore(object v, SqlType t)
        {
            if (v == null || v is DBNull) return null;
            if (t == null) return Normalize(v);
            switch (t.Name)
            {
                case "bit":
                    if (v is double bd) return bd != 0 ? 1L : 0L;
                    return ToLong(v, t) != 0 ? 1L : 0L;
                case "bigint": case "int": case "smallint": case "tinyint":
                {
                    long l = ToLong(v, t);
                    bool ok = t.Name switch { "int" => l >= int.MinValue && l <= int.MaxValue, "smallint" => l >= short.MinValue && l <= short.MaxValue,
                        "tinyint" => l >= 0 && l <= 255, _ => true };
                    if (!ok) throw new TsqlError(8115, "Arithmetic overflow error converting expression to data type " + t.Name + ".");
                    return l;
                }
                case "decimal": case "numeric":
                    // The value is kept as a double and only rounded to the scale, so digits past
                    // about fifteen or sixteen significant places are lost, while SQL Server
                    // decimal holds up to 38 digits exactly.
                    return Math.Round(ToDouble(v), t.Scale, MidpointRounding.AwayFromZero);
                case "money": case "smallmoney":
                    return Math.Round(ToDouble(v), 4, MidpointRounding.AwayFromZero);
                case "float": case "real":
                    return ToDouble(v);
                // All three keep seven fractional digits here, while SQL Server rounds datetime to
                // steps of 1/300 second and smalldatetime to the minute.
                case "datetime": case "smalldatetime": case "datetime2":
                    return FormatDate(ToDateTime(v));
                case "date":
                    return FormatDate(ToDateTime(v).Date);
                case "time":
                    if (v is TimeSpan ts) return new DateTime(1900, 1, 1).Add(ts).ToString("HH:mm:ss.fffffff", Inv);
                    return ToDateTime(v).ToString("HH:mm:ss.fffffff", Inv);
                case "datetimeoffset":
                    return FormatOffset(ToOffset(v));
                case "uniqueidentifier":
                    if (v is Guid g) return g.ToString("D").ToUpperInvariant();
                    if (v is byte[] gb && gb.Length == 16) return new Guid(gb).ToString("D").ToUpperInvariant();
                    if (Guid.TryParse(ToText(v), out var g2)) return g2.ToString("D").ToUpperInvariant();
                    throw new TsqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.");
                case "binary": case "varbinary": case "image": case "timestamp": case "rowversion":
                    if (v is byte[] bytes) return bytes;
                    // Text always becomes UTF-16 bytes here, even from a varchar source, where SQL
                    // Server uses one byte per character. No fixed length is applied: SQL Server
                    // pads binary(n) with zeros and cuts longer values.
                    if (v is string str) return Encoding.Unicode.GetBytes(str);
                    if (v is long lb) { var a = BitConverter.GetBytes(lb); Array.Reverse(a); return a; }
                    return Encoding.Unicode.GetBytes(ToText(v));
                default:
                    if (t.IsString)
                    {
                        string s = ToText(v);
                        // Strings longer than the declared length are kept whole here, while SQL
                        // Server cuts them on CAST and raises a truncation error on insert.
                        if (t.Name is "char" or "nchar" && t.Length > 0 && s.Length < t.Length) s = s.PadRight(t.Length);
                        return s;
                    }
                    return Normalize(v);
            }
        }

        /// <summary>Turns a CLR value into its stored form without a target type.</summary>
        public static object Normalize(object v)
        {
            switch (v)
            {
                case null: case DBNull _: return null;
                case long _: case double _: case string _: case byte[] _: return v;
                case bool b: return b ? 1L : 0L;
                case int i: return (long)i;
                case short s: return (long)s;
                case byte by: return (long)by;
                case decimal m: return (double)m;
                case float f: return (double)f;
                case DateTime d: return FormatDate(d);
                case DateTimeOffset o: return FormatOffset(o);
                case TimeSpan ts: return new DateTime(1900, 1, 1).Add(ts).ToString("HH:mm:ss.fffffff", Inv);
                case Guid g: return g.ToString("D").ToUpperInvariant();
                case char c: return c.ToString();
                default: return Convert.ToString(v, Inv);
            }
        }

        public static string ToText(object v)
        {
            switch (v)
            {
                case null: return null;
                case string s: return s;
                case double d:
                    if (d == Math.Floor(d) && Math.Abs(d) < 1e15) return d.ToString("0.############", Inv);
                    return d.ToString("0.############", Inv);
                case byte[] b: return Encoding.Unicode.GetString(b);
                default: return Convert.ToString(Normalize(v), Inv);
            }
        }

        /// <summary>A stored value as the CLR value that the TDS writer sends for a type.</summary>
        public static object ToClr(object v, SqlType t)
        {
            if (v == null) return null;
            object s = ToStore(v, t);
            switch (t.Name)
            {
                case "bit": return (long)s != 0;
                case "bigint": return (long)s;
                case "int": return (int)(long)s;
                case "smallint": return (short)(long)s;
                case "tinyint": return (byte)(long)s;
                case "decimal": case "numeric": case "money": case "smallmoney": return Math.Round((decimal)(double)s, t.IsExact && t.Name is "decimal" or "numeric" ? t.Scale : 4);
                case "float": return (double)s;
                case "real": return (float)(double)s;
                case "datetime": case "smalldatetime": case "datetime2": case "date": return ToDateTime(s);
                case "time": return ToDateTime(s).TimeOfDay;
                case "datetimeoffset": return ToOffset(s);
                case "uniqueidentifier": return Guid.Parse((string)s);
                default: return s;
            }
        }

        /// <summary>The type a stored value suggests when nothing declared one.</summary>
        public static SqlType TypeOf(object v) => v switch
        {
            long l => l >= int.MinValue && l <= int.MaxValue ? SqlType.Int : SqlType.BigInt,
            double _ => SqlType.Float,
            byte[] _ => new SqlType("varbinary", -1),
            _ => new SqlType("nvarchar", -1)
        };

        /// <summary>CONVERT(type, value, style) into text.</summary>
        public static string FormatStyled(object v, int style)
        {
            DateTime d;
            if (v is string s && TryParseDate(s, out d)) { }
            else if (v is DateTime dt) d = dt;
            else return ToText(v);
            // Styles not listed fall back to the style 0 pattern, while SQL Server has other
            // formats for many of them. That pattern does not pad a one-digit day with a space, as
            // SQL Server does.
            string f = style switch
            {
                1 => "MM/dd/yy", 101 => "MM/dd/yyyy", 2 => "yy.MM.dd", 102 => "yyyy.MM.dd", 3 => "dd/MM/yy", 103 => "dd/MM/yyyy",
                4 => "dd.MM.yy", 104 => "dd.MM.yyyy", 5 => "dd-MM-yy", 105 => "dd-MM-yyyy", 108 or 8 => "HH:mm:ss", 10 => "MM-dd-yy",
                110 => "MM-dd-yyyy", 111 => "yyyy/MM/dd", 112 => "yyyyMMdd", 12 => "yyMMdd", 20 or 120 => "yyyy-MM-dd HH:mm:ss",
                21 or 121 => "yyyy-MM-dd HH:mm:ss.fff", 23 => "yyyy-MM-dd", 126 or 127 => "yyyy-MM-ddTHH:mm:ss.fff", 114 => "HH:mm:ss:fff",
                _ => "MMM d yyyy h:mmtt"
            };
            return d.ToString(f, Inv);
        }
    }
}
