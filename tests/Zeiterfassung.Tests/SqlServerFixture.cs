using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace Zeiterfassung.Tests
{
    /// <summary>Where the repository lies and how to get and wait for a loopback port.</summary>
    public static class TestEnvironment
    {
        /// <summary>The folder holding Zeiterfassung.sln, found upwards from the test assembly.</summary>
        public static string RepositoryRoot()
        {
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
                if (File.Exists(Path.Combine(dir.FullName, "Zeiterfassung.sln")))
                    return dir.FullName;
            throw new InvalidOperationException("Zeiterfassung.sln not found above " + AppDomain.CurrentDomain.BaseDirectory);
        }

        /// <summary>A text of the web module's resources (or of the resx given), HTML-encoded as a page shows it.</summary>
        public static string WebText(string name, string resx = "011_UMWebModul/src/Resources/Resource.resx")
        {
            resx = Path.Combine(RepositoryRoot(), resx);
            return WebUtility.HtmlEncode(XDocument.Load(resx).Root.Elements("data").Single(d => (string)d.Attribute("name") == name).Element("value").Value);
        }

        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public static bool Accepts(int port)
        {
            try
            {
                using (var client = new TcpClient())
                {
                    client.Connect(IPAddress.Loopback, port);
                    return true;
                }
            }
            catch (SocketException)
            {
                return false;
            }
        }

        /// <summary>Waits until the port accepts (or, with accepting false, refuses) connections.</summary>
        public static bool WaitForPort(int port, bool accepting, TimeSpan timeout, Func<bool> giveUp = null)
        {
            DateTime end = DateTime.Now + timeout;
            while (Accepts(port) != accepting)
            {
                if (DateTime.Now > end || (giveUp != null && giveUp()))
                    return false;
                Thread.Sleep(100);
            }
            return true;
        }
    }

    /// <summary>
    /// The SQL Server stand-in (stubs/SqlServer, built by the solution) on a free loopback port with a fresh data
    /// folder; stopped and its folder deleted on dispose. A derived fixture passes databases to create from scripts.
    /// </summary>
    public class SqlServerFixture : IDisposable
    {
        public const string User = "sa";
        public const string Password = "Fixture#2024";

        private readonly string _data = Path.Combine(Path.GetTempPath(), "SqlServerFixture-" + Guid.NewGuid().ToString("N"));
        private readonly Process _process;
        private readonly StringBuilder _output = new StringBuilder();

        public int Port { get; } = TestEnvironment.FreePort();

        /// <summary>The data source of the connection strings: "127.0.0.1,port".</summary>
        public string Server => "127.0.0.1," + Port;

        public SqlServerFixture() : this(new (string, string)[0])
        {
        }

        /// <param name="creates">databases to create from T-SQL script files (--create DB SCRIPT)</param>
        protected SqlServerFixture(params (string Database, string Script)[] creates)
        {
            string dll = Path.Combine(TestEnvironment.RepositoryRoot(), "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServerStandIn.dll");
            if (!File.Exists(dll))
                throw new FileNotFoundException("Build the solution first: the SQL Server stand-in is missing.", dll);
            Directory.CreateDirectory(_data);

            string args = Quote(dll) + " --data " + Quote(_data) + " --port " + Port + " --user " + User + " --password " + Quote(Password)
                + string.Concat(creates.Select(c => " --create " + Quote(c.Database) + " " + Quote(c.Script)));
            var start = new ProcessStartInfo("dotnet", args)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            // Without the runtime's debug pipes and diagnostic socket, which a killed process leaves in the temp folder.
            start.EnvironmentVariables["DOTNET_EnableDiagnostics"] = "0";
            _process = Process.Start(start);
            _process.OutputDataReceived += (s, e) => { lock (_output) _output.AppendLine(e.Data); };
            _process.ErrorDataReceived += (s, e) => { lock (_output) _output.AppendLine(e.Data); };
            _process.BeginOutputReadLine();
            _process.BeginErrorReadLine();

            if (!TestEnvironment.WaitForPort(Port, true, TimeSpan.FromSeconds(60), () => _process.HasExited))
            {
                Dispose();
                lock (_output)
                    throw new InvalidOperationException("The SQL Server stand-in did not start:\n" + _output);
            }
        }

        public string ConnectionString(string database)
        {
            return "Data Source=" + Server + ";Initial Catalog=" + database + ";User ID=" + User + ";Password=" + Password;
        }

        private static string Quote(string arg)
        {
            return "\"" + arg + "\"";
        }

        public void Dispose()
        {
            if (!_process.HasExited)
            {
                _process.Kill();
                _process.WaitForExit(10000);
            }
            _process.Dispose();
            if (Directory.Exists(_data))
                Directory.Delete(_data, true);
        }
    }
}
