using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The web module as its README starts it (011_UMWebModul/start-web.sh --no-build, after the solution build) on
    /// free loopback ports, with its run folder and ASP.NET's temporary files (TMPDIR) in one temporary folder;
    /// stopped and the folder deleted on dispose. Its database is the one of the connection string given; without
    /// one, a loopback port where nothing listens (no database).
    /// </summary>
    public class WebModuleFixture : IDisposable
    {
        private readonly string _temp = Path.Combine(Path.GetTempPath(), "WebModuleFixture-" + Guid.NewGuid().ToString("N"));
        private readonly int _fcgiPort = TestEnvironment.FreePort();

        public int Port { get; } = TestEnvironment.FreePort();

        public WebModuleFixture()
            : this("Data Source=127.0.0.1," + TestEnvironment.FreePort() + ";Initial Catalog=UM4;User ID=sa;Password=none;Connect Timeout=1")
        {
        }

        internal WebModuleFixture(string connectionString)
        {
            Directory.CreateDirectory(_temp);
            string output = Script("start --no-build --port " + Port + " --fcgi-port " + _fcgiPort + " --connection-string \"" + connectionString + "\"");
            if (!TestEnvironment.WaitForPort(Port, true, TimeSpan.FromSeconds(30)))
            {
                Dispose();
                throw new InvalidOperationException("The web module did not start:\n" + output);
            }
        }

        private string Script(string arguments)
        {
            string script = Path.Combine(TestEnvironment.RepositoryRoot(), "011_UMWebModul", "start-web.sh");
            var start = new ProcessStartInfo("bash", "\"" + script + "\" " + arguments + " --run-dir \"" + Path.Combine(_temp, "run") + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            start.EnvironmentVariables["TMPDIR"] = _temp;
            using (Process process = Process.Start(start))
            {
                string error = process.StandardError.ReadToEndAsync().Result;
                string output = process.StandardOutput.ReadToEnd() + error;
                process.WaitForExit();
                return output;
            }
        }

        /// <summary>GET of a path on the web module without following redirects: status and body.</summary>
        public (HttpStatusCode Status, string Body) Get(string path)
        {
            var request = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:" + Port + path);
            request.Proxy = null;
            request.AllowAutoRedirect = false;
            request.Timeout = 120000;
            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e) when (e.Response != null)
            {
                response = (HttpWebResponse)e.Response;
            }
            using (response)
            using (var reader = new StreamReader(response.GetResponseStream()))
                return (response.StatusCode, reader.ReadToEnd());
        }

        public void Dispose()
        {
            Script("stop");
            TestEnvironment.WaitForPort(Port, false, TimeSpan.FromSeconds(10));
            TestEnvironment.WaitForPort(_fcgiPort, false, TimeSpan.FromSeconds(10));
            Directory.Delete(_temp, true);
        }
    }

    public class WebModuleTests : IClassFixture<WebModuleFixture>
    {
        private readonly WebModuleFixture _web;

        public WebModuleTests(WebModuleFixture web)
        {
            _web = web;
        }

        // Without a running session (no AbsenceManager in the session) the start page shows the connection error.
        [Fact]
        public void StartPageShowsTheConnectionErrorWithoutSessionAboutAndContactShowTheirTexts()
        {
            string connectionError = TestEnvironment.WebText("TXT_DB_CONNECTION_ERROR");
            var pages = new[]
            {
                ("/", "Start", connectionError),
                ("/Home/Index", "Start", connectionError),
                ("/Home/About", "Info", "Your app description page."),
                ("/Home/Contact", "Kontakt", "Your contact page."),
            };
            foreach (var (path, title, text) in pages)
            {
                var (status, body) = _web.Get(path);
                Assert.Equal(HttpStatusCode.OK, status);
                Assert.Contains("<title>" + title + "</title>", body);
                Assert.Contains("<p>" + text + "</p>", body);
            }
        }
    }
}
