// Part of a stand-in for Microsoft SQL Server: command line, TCP listener and the database set-up from scripts.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;

namespace SqlServerStandIn
{
    public static class Program
    {
        const string Usage =
            "Stand-in for Microsoft SQL Server (TDS on a loopback port, T-SQL run on SQLite files).\n" +
            "usage: SqlServerStandIn --data DIR [--port 1433] [--host 127.0.0.1] [--user sa] [--password PASSWORD]\n" +
            "                        [--create DBNAME SCRIPT.sql]... [--exit-after-create]";

        public static int Main(string[] args)
        {
            string data = null, host = "127.0.0.1";
            int port = 1433;
            string user = null, password = null;
            bool exitAfterCreate = false;
            var creates = new List<(string Db, string Script)>();
            for (int i = 0; i < args.Length; i++)
            {
                string a = args[i];
                string Next() => i + 1 < args.Length ? args[++i] : throw new ArgumentException("missing value after " + a);
                switch (a)
                {
                    case "--data": data = Next(); break;
                    case "--port": port = int.Parse(Next()); break;
                    case "--host": host = Next(); break;
                    case "--user": user = Next(); break;
                    case "--password": password = Next(); break;
                    case "--create": creates.Add((Next(), Next())); break;
                    case "--exit-after-create": exitAfterCreate = true; break;
                    case "-h": case "--help": Console.WriteLine(Usage); return 0;
                    default: Console.Error.WriteLine("unknown argument " + a + "\n" + Usage); return 2;
                }
            }
            if (data == null) { Console.Error.WriteLine(Usage); return 2; }
            var engine = new Engine(data);
            if (user != null) engine.User = user;
            if (password != null) engine.Password = password;
            foreach (var (db, script) in creates)
                if (!CreateFromScript(engine, db, script)) return 1;
            if (exitAfterCreate) return 0;
            var address = IPAddress.Parse(host);
            var listener = new TcpListener(address, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on " + host + "," + port + ", data in " + engine.DataDir);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                client.NoDelay = true;
                var connection = new TdsConnection(client, engine);
                new Thread(connection.Run) { IsBackground = true }.Start();
            }
        }

        /// <summary>Creates a database from a script (batches split on GO lines) unless the database exists already.</summary>
        static bool CreateFromScript(Engine engine, string db, string scriptPath)
        {
            if (engine.DatabaseExists(db))
            {
                Console.WriteLine("database " + db + " exists, script " + scriptPath + " not run");
                return true;
            }
            string text = File.ReadAllText(scriptPath);
            // Only a bare GO line, optionally followed by a -- comment, splits batches. A repeat
            // count as sqlcmd accepts it (for example GO 5) does not match, so that line stays in
            // the batch text.
            var batches = Regex.Split(text, @"^\s*GO\s*(?:--.*)?$", RegexOptions.Multiline | RegexOptions.IgnoreCase);
            engine.CreateDatabase(db);
            var session = new Session(engine, engine.User, db, "create script");
            var sink = new ConsoleSink();
            int n = 0;
            try
            {
                foreach (var batch in batches)
                {
                    n++;
                    if (batch.Trim().Length == 0) continue;
                    session.ExecuteBatch(batch, sink);
                }
            }
            catch (TsqlError e)
            {
                Console.Error.WriteLine("script " + scriptPath + ", batch " + n + ": Msg " + e.Number + ": " + e.Message);
                session.Dispose();
                engine.DropDatabase(db);
                return false;
            }
            session.Dispose();
            Console.WriteLine("database " + db + " created from " + scriptPath + " (" + n + " batches)");
            return true;
        }

        sealed class ConsoleSink : IResultSink
        {
            public void Rows(ResultSet rs) { }
            public void Done(long? count, bool select) { }
            public void Message(int number, string text) => Console.WriteLine(text);
            public void DatabaseChanged(string oldName, string newName) { }
            public void TransactionChanged(byte kind, long id) { }
        }
    }
}
