// Part of a stand-in for Microsoft SQL Server: the TDS 7.x protocol side (packets, login, batches, RPC, transactions).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    /// <summary>
    /// Serves the SQL Server wire protocol for one TCP client. TdsConnection reassembles TDS
    /// messages from packets on a background thread, which also passes cancel (attention) messages
    /// to the session at once. It then dispatches pre-login, login, SQL batch, RPC and
    /// transaction-manager requests, and sends each reply split to the negotiated packet size.
    /// TdsReader decodes RPC parameters into RpcParam values for the session. Results return
    /// through IResultSink into a TdsWriter, which encodes tokens and typed values into a buffer
    /// that Take drains once per request.
    /// </summary>
    public sealed class ResultColumn
    {
        public string Name;
        public SqlType Type;
        public ResultColumn(string name, SqlType type) { Name = name; Type = type; }
    }

    public sealed class ResultSet
    {
        public List<ResultColumn> Columns = new List<ResultColumn>();
        public List<object[]> Rows = new List<object[]>();
    }

    /// <summary>Where statement results go: the client, or a table for INSERT ... EXEC.</summary>
    public interface IResultSink
    {
        void Rows(ResultSet rs);
        void Done(long? count, bool select);
        void Message(int number, string text);
        void DatabaseChanged(string oldName, string newName);
        void TransactionChanged(byte kind, long id);
    }

    public sealed class RpcParam
    {
        public string Name;
        public bool Output;
        /// <summary>Sent with the default-value flag (SqlClient does so for a parameter whose Value is null): not supplied.</summary>
        public bool Default;
        public SqlType Type;
        public object Value;
    }

    /// <summary>Writes TDS tokens into a buffer that goes out as packets of type 4.</summary>
    public sealed class TdsWriter : IResultSink
    {
        readonly MemoryStream buffer = new MemoryStream();
        readonly BinaryWriter w;
        public bool InProc;
        public string ServerName = "localhost";

        public TdsWriter() { w = new BinaryWriter(buffer, Encoding.Unicode); }

        public byte[] Take()
        {
            byte[] data = buffer.ToArray();
            buffer.SetLength(0);
            return data;
        }

        public void BVarChar(string s)
        {
            s ??= "";
            w.Write((byte)s.Length);
            w.Write(Encoding.Unicode.GetBytes(s));
        }

        public void UsVarChar(string s)
        {
            s ??= "";
            w.Write((ushort)s.Length);
            w.Write(Encoding.Unicode.GetBytes(s));
        }

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            var nb = Encoding.Unicode.GetBytes(newValue);
            var ob = Encoding.Unicode.GetBytes(oldValue ?? "");
            w.Write((byte)0xE3);
            w.Write((ushort)(3 + nb.Length + ob.Length));
            w.Write(type);
            w.Write((byte)newValue.Length);
            w.Write(nb);
            w.Write((byte)(oldValue ?? "").Length);
            w.Write(ob);
        }

        public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(3 + newValue.Length + oldValue.Length));
            w.Write(type);
            w.Write((byte)newValue.Length);
            w.Write(newValue);
            w.Write((byte)oldValue.Length);
            w.Write(oldValue);
        }

        public void LoginAck(string progName, byte major, byte minor, ushort build)
        {
            w.Write((byte)0xAD);
            w.Write((ushort)(1 + 4 + 1 + progName.Length * 2 + 4));
            w.Write((byte)1);
            // The login acknowledgement states TDS 7.4 whatever version the client's login asked
            // for, whereas SQL Server answers with the version it negotiates for that client.
            w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            BVarChar(progName);
            w.Write(major);
            w.Write(minor);
            w.Write((byte)(build >> 8));
            w.Write((byte)(build & 0xFF));
        }

        public void Info(bool error, int number, byte state, byte severity, string text, string proc = "")
        {
            w.Write(error ? (byte)0xAA : (byte)0xAB);
            int len = 4 + 1 + 1 + 2 + text.Length * 2 + 1 + ServerName.Length * 2 + 1 + proc.Length * 2 + 4;
            w.Write((ushort)len);
            w.Write(number);
            w.Write(state);
            w.Write(severity);
            UsVarChar(text);
            BVarChar(ServerName);
            BVarChar(proc);
            // The line number in every error and info token is 1 here, while SQL Server reports
            // the line of the batch that raised the message.
            w.Write(1);
        }

        public void Error(TsqlError e) => Info(true, e.Number, e.State, e.Severity, e.Message);

        public void DoneToken(byte token, ushort status, ushort curCmd, long count)
        {
            w.Write(token);
            w.Write(status);
            w.Write(curCmd);
            w.Write(count);
        }

        public void ReturnStatus(int value)
        {
            w.Write((byte)0x79);
            w.Write(value);
        }

        public void ReturnValue(ushort ordinal, string name, SqlType type, object value)
        {
            w.Write((byte)0xAC);
            w.Write(ordinal);
            BVarChar(name);
            w.Write((byte)0x01);
            w.Write(0);
            w.Write((ushort)0x0001);
            TypeInfo(type);
            Value(type, Conv.ToClr(value, type));
        }

        // IResultSink

        public void Rows(ResultSet rs)
        {
            w.Write((byte)0x81);
            w.Write((ushort)rs.Columns.Count);
            foreach (var c in rs.Columns)
            {
                w.Write(0);
                w.Write((ushort)(0x0001 | 0x0008));
                TypeInfo(c.Type);
                BVarChar(c.Name);
            }
            foreach (var row in rs.Rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < rs.Columns.Count; i++) Value(rs.Columns[i].Type, Conv.ToClr(row[i], rs.Columns[i].Type));
            }
        }

        public void Done(long? count, bool select)
        {
            ushort status = 0x0001;
            if (count.HasValue) status |= 0x0010;
            // The current-command field is either SELECT or zero here, while SQL Server reports
            // the actual statement kind (INSERT, UPDATE and so on) in its DONE tokens.
            DoneToken(InProc ? (byte)0xFF : (byte)0xFD, status, select ? (ushort)0xC1 : (ushort)0, count ?? 0);
        }

        public void Message(int number, string text) => Info(false, number, 1, 0, text);

        public void DatabaseChanged(string oldName, string newName) => EnvChange(1, newName, oldName);

        public void TransactionChanged(byte kind, long id)
        {
            var idBytes = BitConverter.GetBytes(id);
            if (kind == 8) EnvChangeBytes(8, idBytes, new byte[0]);
            else EnvChangeBytes(kind, new byte[0], idBytes);
        }

        // Types and values

        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        static bool IsMax(SqlType t) => t.Length < 0 || t.Name is "text" or "ntext" or "xml" or "image" || (t.IsString && t.Length > 4000) || (t.IsBinary && t.Length > 8000);

        public void TypeInfo(SqlType t)
        {
            switch (t.Name)
            {
                case "bigint": w.Write((byte)0x26); w.Write((byte)8); break;
                case "int": w.Write((byte)0x26); w.Write((byte)4); break;
                case "smallint": w.Write((byte)0x26); w.Write((byte)2); break;
                case "tinyint": w.Write((byte)0x26); w.Write((byte)1); break;
                case "bit": w.Write((byte)0x68); w.Write((byte)1); break;
                case "float": w.Write((byte)0x6D); w.Write((byte)8); break;
                case "real": w.Write((byte)0x6D); w.Write((byte)4); break;
                // smallmoney goes out as an 8-byte money value here, while SQL Server sends
                // smallmoney as a 4-byte MONEYN.
                case "money": case "smallmoney": w.Write((byte)0x6E); w.Write((byte)8); break;
                case "decimal": case "numeric":
                    w.Write((byte)0x6A); w.Write((byte)t.MaxLength); w.Write((byte)t.Precision); w.Write((byte)t.Scale); break;
                // smalldatetime is sent with the 8-byte datetime layout here, unlike SQL Server,
                // which uses a 4-byte form of days and minutes.
                case "datetime": case "smalldatetime": w.Write((byte)0x6F); w.Write((byte)8); break;
                // datetime2, time and datetimeoffset are described with scale 7 whatever scale the
                // column declares, while SQL Server sends the declared scale.
                case "datetime2": w.Write((byte)0x2A); w.Write((byte)7); break;
                case "date": w.Write((byte)0x28); break;
                case "time": w.Write((byte)0x29); w.Write((byte)7); break;
                case "datetimeoffset": w.Write((byte)0x2B); w.Write((byte)7); break;
                case "uniqueidentifier": w.Write((byte)0x24); w.Write((byte)16); break;
                default:
                    if (t.IsBinary)
                    {
                        w.Write((byte)0xA5);
                        w.Write(IsMax(t) ? (ushort)0xFFFF : (ushort)t.Length);
                    }
                    else
                    {
                        w.Write((byte)0xE7);
                        w.Write(IsMax(t) ? (ushort)0xFFFF : (ushort)(Math.Max(1, t.Length) * 2));
                        // All character columns carry this one fixed collation, whereas SQL Server
                        // sends each column's own collation.
                        w.Write(Collation);
                    }
                    break;
            }
        }

        void Plp(byte[] data)
        {
            if (data == null) { w.Write(ulong.MaxValue); return; }
            w.Write((ulong)data.Length);
            if (data.Length > 0) { w.Write(data.Length); w.Write(data); }
            w.Write(0);
        }

        public void Value(SqlType t, object v)
        {
            switch (t.Name)
            {
                case "bigint": case "int": case "smallint": case "tinyint":
                {
                    int size = t.Name switch { "bigint" => 8, "int" => 4, "smallint" => 2, _ => 1 };
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)size);
                    long l = Convert.ToInt64(v);
                    if (size == 8) w.Write(l); else if (size == 4) w.Write((int)l); else if (size == 2) w.Write((short)l); else w.Write((byte)l);
                    return;
                }
                case "bit":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)1); w.Write((bool)v ? (byte)1 : (byte)0); return;
                case "float":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)8); w.Write((double)v); return;
                case "real":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)4); w.Write((float)v); return;
                case "money": case "smallmoney":
                {
                    if (v == null) { w.Write((byte)0); return; }
                    long m = (long)decimal.Round((decimal)v * 10000m);
                    w.Write((byte)8); w.Write((int)(m >> 32)); w.Write((uint)(m & 0xFFFFFFFF)); return;
                }
                case "decimal": case "numeric":
                {
                    if (v == null) { w.Write((byte)0); return; }
                    decimal d = (decimal)v;
                    int size = t.MaxLength - 1;
                    var scaled = new System.Numerics.BigInteger(decimal.Round(Math.Abs(d) * Pow10(t.Scale)));
                    byte[] bytes = scaled.ToByteArray();
                    w.Write((byte)(size + 1));
                    w.Write(d < 0 ? (byte)0 : (byte)1);
                    for (int i = 0; i < size; i++) w.Write(i < bytes.Length ? bytes[i] : (byte)0);
                    return;
                }
                case "datetime": case "smalldatetime":
                {
                    if (v == null) { w.Write((byte)0); return; }
                    var d = (DateTime)v;
                    var baseDate = new DateTime(1900, 1, 1);
                    int days = (int)(d.Date - baseDate).TotalDays;
                    uint ticks = (uint)Math.Round(d.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0));
                    w.Write((byte)8); w.Write(days); w.Write(ticks); return;
                }
                case "datetime2":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)8); Time5(((DateTime)v).TimeOfDay); Date3((DateTime)v); return;
                case "date":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)3); Date3((DateTime)v); return;
                case "time":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)5); Time5((TimeSpan)v); return;
                case "datetimeoffset":
                {
                    if (v == null) { w.Write((byte)0); return; }
                    var o = (DateTimeOffset)v;
                    var utc = o.UtcDateTime;
                    w.Write((byte)10); Time5(utc.TimeOfDay); Date3(utc); w.Write((short)o.Offset.TotalMinutes); return;
                }
                case "uniqueidentifier":
                    if (v == null) { w.Write((byte)0); return; }
                    w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); return;
                default:
                {
                    byte[] data = v == null ? null : t.IsBinary ? (byte[])v : Encoding.Unicode.GetBytes((string)v);
                    if (IsMax(t)) { Plp(data); return; }
                    if (data == null) { w.Write((ushort)0xFFFF); return; }
                    w.Write((ushort)data.Length); w.Write(data); return;
                }
            }
        }

        static decimal Pow10(int n)
        {
            decimal r = 1;
            for (int i = 0; i < n; i++) r *= 10;
            return r;
        }

        void Time5(TimeSpan t)
        {
            long ticks = t.Ticks;
            for (int i = 0; i < 5; i++) { w.Write((byte)(ticks & 0xFF)); ticks >>= 8; }
        }

        void Date3(DateTime d)
        {
            int days = (int)(d.Date - DateTime.MinValue).TotalDays;
            w.Write((byte)(days & 0xFF)); w.Write((byte)((days >> 8) & 0xFF)); w.Write((byte)((days >> 16) & 0xFF));
        }
    }

    /// <summary>One client connection: reads requests, hands them to the session, sends the answers.</summary>
    public sealed class TdsConnection
    {
        readonly TcpClient client;
        readonly Stream stream;
        readonly Engine engine;
        Session session;
        int packetSize = 4096;

        public TdsConnection(TcpClient client, Engine engine)
        {
            this.client = client;
            this.engine = engine;
            stream = client.GetStream();
        }

        public void Run()
        {
            var queue = new BlockingCollection<(byte, byte, byte[])>();
            var reader = new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var message = ReadMessage();
                        if (message.Item3 == null) break;
                        if (message.Item1 == 6) session?.Cancel();
                        queue.Add(message);
                    }
                }
                catch (Exception) { }
                queue.CompleteAdding();
            }) { IsBackground = true };
            reader.Start();
            try
            {
                foreach (var (type, status, data) in queue.GetConsumingEnumerable())
                {
                    if ((status & 0x08) != 0 || (status & 0x10) != 0) session?.Reset();
                    switch (type)
                    {
                        case 18: PreLogin(); break;
                        case 16: if (!Login(data)) return; break;
                        case 1: Batch(data); break;
                        case 3: Rpc(data); break;
                        case 14: TransactionRequest(data); break;
                        case 6:
                        {
                            session?.ClearCancel();
                            var w = new TdsWriter();
                            w.DoneToken(0xFD, 0x0020, 0, 0);
                            Send(w.Take());
                            break;
                        }
                        // Other message types, such as bulk load, are answered with error 40000
                        // here, while SQL Server accepts bulk load and integrated-authentication
                        // packets.
                        default:
                        {
                            var w = new TdsWriter();
                            w.Error(new TsqlError(40000, "The stand-in does not handle TDS packets of type " + type + "."));
                            w.DoneToken(0xFD, 0x0002, 0, 0);
                            Send(w.Take());
                            break;
                        }
                    }
                }
            }
            catch (IOException) { }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
            catch (Exception e) { Console.Error.WriteLine("connection failed: " + e); }
            finally
            {
                session?.Dispose();
                client.Close();
            }
        }

        (byte, byte, byte[]) ReadMessage()
        {
            var body = new MemoryStream();
            byte type = 0, status = 0, allStatus = 0;
            var header = new byte[8];
            do
            {
                if (!ReadExactly(header, 8)) return (0, 0, null);
                type = header[0];
                status = header[1];
                allStatus |= status;
                int length = (header[2] << 8) | header[3];
                var chunk = new byte[length - 8];
                if (!ReadExactly(chunk, chunk.Length)) return (0, 0, null);
                body.Write(chunk, 0, chunk.Length);
            } while ((status & 0x01) == 0);
            return (type, allStatus, body.ToArray());
        }

        bool ReadExactly(byte[] buf, int count)
        {
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(buf, read, count - read);
                if (n <= 0) return false;
                read += n;
            }
            return true;
        }

        void Send(byte[] data, byte type = 4)
        {
            int max = packetSize - 8;
            int offset = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - offset);
                bool last = offset + n >= data.Length;
                var packet = new byte[n + 8];
                packet[0] = type;
                packet[1] = last ? (byte)1 : (byte)0;
                packet[2] = (byte)((n + 8) >> 8);
                packet[3] = (byte)((n + 8) & 0xFF);
                packet[4] = 0;
                // Every outgoing packet header names session 51, while SQL Server puts each
                // connection's own SPID there.
                packet[5] = 51;
                packet[6] = id++;
                Buffer.BlockCopy(data, offset, packet, 8, n);
                stream.Write(packet, 0, packet.Length);
                offset += n;
            } while (offset < data.Length);
            stream.Flush();
        }

        void PreLogin()
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
            var options = new List<(byte, byte[])>
            {
                (0, new byte[] { Engine.VersionMajor, Engine.VersionMinor, (byte)(Engine.VersionBuild >> 8), (byte)(Engine.VersionBuild & 0xFF), 0, 0 }),
                (1, new byte[] { 2 }),
                (2, new byte[] { 0 }),
                (3, new byte[0]),
                (4, new byte[] { 0 })
            };
            var ms = new MemoryStream();
            int offset = options.Count * 5 + 1;
            foreach (var (token, value) in options)
            {
                ms.WriteByte(token);
                ms.WriteByte((byte)(offset >> 8)); ms.WriteByte((byte)(offset & 0xFF));
                ms.WriteByte((byte)(value.Length >> 8)); ms.WriteByte((byte)(value.Length & 0xFF));
                offset += value.Length;
            }
            ms.WriteByte(0xFF);
            foreach (var (_, value) in options) ms.Write(value, 0, value.Length);
            Send(ms.ToArray());
        }

        static string LoginString(byte[] d, int at)
        {
            int offset = BitConverter.ToUInt16(d, at), length = BitConverter.ToUInt16(d, at + 2);
            return length == 0 ? "" : Encoding.Unicode.GetString(d, offset, length * 2);
        }

        bool Login(byte[] d)
        {
            int requested = BitConverter.ToInt32(d, 8);
            string user = LoginString(d, 40);
            int pwOffset = BitConverter.ToUInt16(d, 44), pwLength = BitConverter.ToUInt16(d, 46);
            var pw = new byte[pwLength * 2];
            for (int i = 0; i < pw.Length; i++)
            {
                byte b = (byte)(d[pwOffset + i] ^ 0xA5);
                pw[i] = (byte)((b >> 4) | ((b & 0x0F) << 4));
            }
            string password = Encoding.Unicode.GetString(pw);
            string database = LoginString(d, 68);
            string app = LoginString(d, 48);
            var w = new TdsWriter();
            // Only the engine's single user name and password are accepted. SQL Server also checks
            // its own logins and supports integrated and federated authentication, none of which
            // this login path reads.
            if (!string.Equals(user, engine.User, StringComparison.OrdinalIgnoreCase) || password != engine.Password)
            {
                w.Error(new TsqlError(18456, "Login failed for user '" + user + "'.", 14, 1));
                w.DoneToken(0xFD, 0x0002, 0, 0);
                Send(w.Take());
                return false;
            }
            if (string.IsNullOrEmpty(database)) database = "master";
            if (!engine.DatabaseExists(database))
            {
                w.Error(new TsqlError(4060, "Cannot open database \"" + database + "\" requested by the login. The login failed.", 11, 1));
                w.DoneToken(0xFD, 0x0002, 0, 0);
                Send(w.Take());
                return false;
            }
            if (requested >= 512 && requested <= 32767) packetSize = requested;
            session = new Session(engine, user, database, app);
            string dbName = engine.CanonicalName(database);
            w.EnvChange(1, dbName, "master");
            w.Info(false, 5701, 2, 0, "Changed database context to '" + dbName + "'.");
            w.EnvChangeBytes(7, new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }, new byte[0]);
            // The language is reported as us_english for every login, while SQL Server uses the
            // login's or the client's requested language.
            w.EnvChange(2, "us_english", "");
            w.Info(false, 5703, 1, 0, "Changed language setting to us_english.");
            w.LoginAck("Microsoft SQL Server", Engine.VersionMajor, Engine.VersionMinor, Engine.VersionBuild);
            w.EnvChange(4, packetSize.ToString(), "4096");
            w.DoneToken(0xFD, 0, 0, 0);
            Send(w.Take());
            return true;
        }

        static TsqlError AsError(Exception e)
        {
            if (e is TsqlError t) return t;
            if (e is Microsoft.Data.Sqlite.SqliteException s) return Session.Map(s);
            Console.Error.WriteLine("internal error: " + e);
            return new TsqlError(50000, "The SQL Server stand-in failed: " + e.Message);
        }

        static int SkipHeaders(byte[] d)
        {
            if (d.Length < 4) return 0;
            int total = BitConverter.ToInt32(d, 0);
            return total >= 4 && total <= d.Length ? total : 0;
        }

        void Batch(byte[] d)
        {
            // The headers before the SQL text, including the transaction descriptor, are skipped
            // unread, while SQL Server uses them to bind the batch to a transaction.
            int at = SkipHeaders(d);
            string sql = Encoding.Unicode.GetString(d, at, d.Length - at);
            var w = new TdsWriter();
            try
            {
                session.ExecuteBatch(sql, w);
            }
            catch (Exception e)
            {
                w.Error(AsError(e));
                w.DoneToken(0xFD, 0x0002, 0, 0);
                Send(w.Take());
                return;
            }
            w.DoneToken(0xFD, 0, 0, 0);
            Send(w.Take());
        }

        void TransactionRequest(byte[] d)
        {
            int at = SkipHeaders(d);
            int kind = BitConverter.ToUInt16(d, at);
            var w = new TdsWriter();
            try
            {
                // The isolation level and name sent with a begin request are not read. A request
                // for the DTC address (kind 0) gets only a DONE token. Save-transaction and the
                // distributed-transaction kinds are answered with error 40000. SQL Server handles
                // all of these.
                if (kind == 5) session.BeginTransaction(w);
                else if (kind == 7) session.Commit(w);
                else if (kind == 8) session.Rollback(w);
                else if (kind == 0) { }
                else throw new TsqlError(40000, "The stand-in does not handle transaction request " + kind + ".");
                w.DoneToken(0xFD, 0, 0, 0);
            }
            catch (Exception e)
            {
                w.Error(AsError(e));
                w.DoneToken(0xFD, 0x0002, 0, 0);
            }
            Send(w.Take());
        }

        void Rpc(byte[] d)
        {
            int at = SkipHeaders(d);
            var w = new TdsWriter { InProc = true };
            var reader = new TdsReader(d, at);
            bool failed = false;
            while (reader.More)
            {
                string name;
                int nameLength = reader.UShort();
                if (nameLength == 0xFFFF)
                {
                    int id = reader.UShort();
                    name = id switch { 10 => "sp_executesql", 13 => "sp_prepexec", 11 => "sp_prepare", 12 => "sp_execute", 15 => "sp_unprepare", _ => "#" + id };
                }
                else name = reader.Chars(nameLength);
                // The RPC option flags, such as recompile and no-metadata, are read and dropped
                // here, while SQL Server acts on them.
                reader.UShort();
                var ps = new List<RpcParam>();
                while (reader.More && reader.Peek() != 0x80 && reader.Peek() != 0xFF && reader.Peek() != 0xFE)
                    ps.Add(reader.Param());
                if (!failed)
                {
                    try
                    {
                        int status = session.ExecuteRpc(name, ps, w);
                        w.ReturnStatus(status);
                        for (int i = 0; i < ps.Count; i++)
                            if (ps[i].Output) w.ReturnValue((ushort)i, ps[i].Name, ps[i].Type, ps[i].Value);
                        w.DoneToken(0xFE, reader.More ? (ushort)0x0001 : (ushort)0, 0, 0);
                    }
                    catch (Exception e)
                    {
                        failed = true;
                        w.Error(AsError(e));
                        w.DoneToken(0xFE, 0x0002, 0, 0);
                    }
                }
                if (reader.More) reader.Byte();
            }
            Send(w.Take());
        }
    }

    /// <summary>Reads the typed parameters of an RPC request.</summary>
    public sealed class TdsReader
    {
        readonly byte[] d;
        int at;

        public TdsReader(byte[] data, int offset) { d = data; at = offset; }

        public bool More => at < d.Length;
        public byte Peek() => d[at];
        public byte Byte() => d[at++];
        public int UShort() { int v = BitConverter.ToUInt16(d, at); at += 2; return v; }
        public int Int() { int v = BitConverter.ToInt32(d, at); at += 4; return v; }
        public byte[] Bytes(int n) { var b = new byte[n]; Buffer.BlockCopy(d, at, b, 0, n); at += n; return b; }
        public string Chars(int n) { string s = Encoding.Unicode.GetString(d, at, n * 2); at += n * 2; return s; }

        public RpcParam Param()
        {
            var p = new RpcParam();
            p.Name = Chars(Byte());
            byte flags = Byte();
            p.Output = (flags & 0x01) != 0;
            p.Default = (flags & 0x02) != 0;
            byte type = Byte();
            switch (type)
            {
                case 0x26:
                {
                    int len = Byte();
                    p.Type = len switch { 8 => SqlType.BigInt, 2 => new SqlType("smallint"), 1 => new SqlType("tinyint"), _ => SqlType.Int };
                    int n = Byte();
                    p.Value = n switch { 0 => null, 1 => (long)Byte(), 2 => (long)BitConverter.ToInt16(Bytes(2), 0), 4 => (long)Int(), _ => BitConverter.ToInt64(Bytes(8), 0) };
                    break;
                }
                case 0x30: p.Type = new SqlType("tinyint"); p.Value = (long)Byte(); break;
                case 0x34: p.Type = new SqlType("smallint"); p.Value = (long)BitConverter.ToInt16(Bytes(2), 0); break;
                case 0x38: p.Type = SqlType.Int; p.Value = (long)Int(); break;
                case 0x7F: p.Type = SqlType.BigInt; p.Value = BitConverter.ToInt64(Bytes(8), 0); break;
                case 0x32: p.Type = SqlType.Bit; p.Value = (long)Byte(); break;
                case 0x3E: p.Type = SqlType.Float; p.Value = BitConverter.ToDouble(Bytes(8), 0); break;
                case 0x68:
                {
                    Byte();
                    p.Type = SqlType.Bit;
                    int n = Byte();
                    p.Value = n == 0 ? null : (object)(long)(Byte() != 0 ? 1 : 0);
                    break;
                }
                case 0x6D:
                {
                    int len = Byte();
                    p.Type = len == 4 ? new SqlType("real") : SqlType.Float;
                    int n = Byte();
                    p.Value = n == 0 ? null : n == 4 ? BitConverter.ToSingle(Bytes(4), 0) : (object)BitConverter.ToDouble(Bytes(8), 0);
                    break;
                }
                case 0x6E:
                {
                    int len = Byte();
                    p.Type = new SqlType(len == 4 ? "smallmoney" : "money");
                    int n = Byte();
                    if (n == 0) p.Value = null;
                    else if (n == 4) p.Value = Int() / 10000m;
                    else { long hi = Int(); long lo = (uint)Int(); p.Value = ((hi << 32) | lo) / 10000m; }
                    break;
                }
                case 0x6A: case 0x6C:
                {
                    Byte();
                    int precision = Byte(), scale = Byte();
                    p.Type = new SqlType("decimal", 0, precision, scale);
                    int n = Byte();
                    if (n == 0) { p.Value = null; break; }
                    bool positive = Byte() == 1;
                    var mag = new byte[n];
                    Buffer.BlockCopy(Bytes(n - 1), 0, mag, 0, n - 1);
                    decimal v = (decimal)new System.Numerics.BigInteger(mag);
                    for (int i = 0; i < scale; i++) v /= 10;
                    p.Value = positive ? v : -v;
                    break;
                }
                case 0x6F:
                {
                    Byte();
                    p.Type = SqlType.DateTime;
                    int n = Byte();
                    if (n == 0) { p.Value = null; break; }
                    if (n == 4)
                    {
                        int days = UShort(), minutes = UShort();
                        p.Value = new DateTime(1900, 1, 1).AddDays(days).AddMinutes(minutes);
                    }
                    else
                    {
                        int days = Int();
                        uint ticks = (uint)Int();
                        p.Value = new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks * (TimeSpan.TicksPerSecond / 300.0)));
                    }
                    break;
                }
                case 0x28:
                    p.Type = new SqlType("date");
                    p.Value = Byte() == 0 ? null : (object)Date3();
                    break;
                case 0x29:
                {
                    int scale = Byte();
                    p.Type = new SqlType("time");
                    int n = Byte();
                    p.Value = n == 0 ? null : (object)TimeSpan.FromTicks(Time(n, scale));
                    break;
                }
                case 0x2A:
                {
                    int scale = Byte();
                    p.Type = new SqlType("datetime2");
                    int n = Byte();
                    if (n == 0) { p.Value = null; break; }
                    long t = Time(n - 3, scale);
                    p.Value = Date3().AddTicks(t);
                    break;
                }
                case 0x2B:
                {
                    int scale = Byte();
                    p.Type = new SqlType("datetimeoffset");
                    int n = Byte();
                    if (n == 0) { p.Value = null; break; }
                    long t = Time(n - 5, scale);
                    var utc = Date3().AddTicks(t);
                    short offset = BitConverter.ToInt16(Bytes(2), 0);
                    p.Value = new DateTimeOffset(utc.AddMinutes(offset), TimeSpan.FromMinutes(offset));
                    break;
                }
                case 0x24:
                {
                    Byte();
                    p.Type = new SqlType("uniqueidentifier");
                    int n = Byte();
                    p.Value = n == 0 ? null : (object)new Guid(Bytes(16));
                    break;
                }
                case 0xE7: case 0xA7: case 0xEF: case 0xAF:
                {
                    int max = UShort();
                    // The collation bytes are skipped, and char and varchar values are then
                    // decoded as Latin-1. SQL Server instead decodes them with the code page of
                    // the sent collation.
                    Bytes(5);
                    bool unicode = type == 0xE7 || type == 0xEF;
                    string name = type switch { 0xE7 => "nvarchar", 0xA7 => "varchar", 0xEF => "nchar", _ => "char" };
                    p.Type = new SqlType(name, max == 0xFFFF ? -1 : unicode ? Math.Max(1, max / 2) : Math.Max(1, max));
                    byte[] data = max == 0xFFFF ? Plp() : ShortData();
                    p.Value = data == null ? null : unicode ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                    break;
                }
                case 0xA5: case 0xAD:
                {
                    int max = UShort();
                    p.Type = new SqlType("varbinary", max == 0xFFFF ? -1 : max);
                    p.Value = max == 0xFFFF ? Plp() : ShortData();
                    break;
                }
                case 0x63: case 0x23: case 0x22:
                {
                    Int();
                    if (type != 0x22) Bytes(5);
                    p.Type = new SqlType(type == 0x63 ? "ntext" : type == 0x23 ? "text" : "image");
                    int n = Int();
                    if (n < 0) { p.Value = null; break; }
                    byte[] data = Bytes(n);
                    p.Value = type == 0x63 ? Encoding.Unicode.GetString(data) : type == 0x23 ? Encoding.Latin1.GetString(data) : (object)data;
                    break;
                }
                default:
                    // Parameters of other types, such as table-valued, xml or sql_variant, end the
                    // request with error 8009 here, while SQL Server accepts them.
                    throw new TsqlError(8009, "The stand-in does not read RPC parameters of TDS type 0x" + type.ToString("X2") + ".");
            }
            return p;
        }

        byte[] ShortData()
        {
            int n = UShort();
            return n == 0xFFFF ? null : Bytes(n);
        }

        byte[] Plp()
        {
            ulong total = BitConverter.ToUInt64(d, at);
            at += 8;
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            while (true)
            {
                int n = Int();
                if (n == 0) break;
                ms.Write(d, at, n);
                at += n;
            }
            return ms.ToArray();
        }

        DateTime Date3()
        {
            int days = d[at] | (d[at + 1] << 8) | (d[at + 2] << 16);
            at += 3;
            return DateTime.MinValue.AddDays(days);
        }

        long Time(int n, int scale)
        {
            long v = 0;
            for (int i = 0; i < n; i++) v |= (long)d[at + i] << (8 * i);
            at += n;
            for (int i = scale; i < 7; i++) v *= 10;
            return v;
        }
    }
}
