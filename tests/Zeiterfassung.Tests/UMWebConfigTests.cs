/*
 * Drives the wizard's MainForm against the SQL Server of the class fixture: each test writes a
 * web.config holding one connection string into a temporary site folder, shows the form, then
 * reaches its private handlers and controls by reflection. The constructor redirects the runtime's
 * main arguments so the form looks in that folder, and Dispose restores them and deletes the
 * folder. CloseMessageBoxes keeps modal boxes from blocking the test and counts them, and the
 * tests assert that count. One test follows load, database listing, connection test and save; the
 * other checks that a failing connection leaves the file unchanged byte for byte.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml.Linq;
using UMWebConfig;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The connection-string job through the wizard's own MainForm: it reads web.config from the parent of Application.StartupPath.
    /// Under the test host that is the SDK's test host folder (Mono takes it from the command line's first
    /// argument), so for each test the first argument points into a temporary site folder, site/wizard/, and
    /// site/web.config is written there; both are undone on dispose. The tests run apart from all others: on Mono
    /// a modal message box disables every open form, also those of tests on other threads.
    /// </summary>
    [Collection(nameof(ModalDialogs))]
    public class UMWebConfigTests : IClassFixture<SqlServerFixture>, IDisposable
    {
        /// <summary>
        /// "__Internal" binds to symbols of the running executable itself, so this entry point
        /// resolves only when the test host embeds the Mono runtime.
        /// </summary>
        [DllImport("__Internal")]
        private static extern int mono_runtime_set_main_args(int argc, string[] argv);

        private readonly SqlServerFixture _sql;
        /// <summary>
        /// Captured as a field initializer, before the constructor replaces the arguments, so
        /// Dispose can put the real ones back.
        /// </summary>
        private readonly string[] _args = Environment.GetCommandLineArgs();
        /// <summary>
        /// A new GUID for each instance keeps tests and leftovers of earlier runs from sharing one
        /// folder, since xUnit builds a class instance per test.
        /// </summary>
        private readonly string _site = Path.Combine(Path.GetTempPath(), "UMWebConfigTests-" + Guid.NewGuid().ToString("N"));

        public UMWebConfigTests(SqlServerFixture sql)
        {
            _sql = sql;
            Directory.CreateDirectory(Path.Combine(_site, "wizard"));
            // One argument only: a wizard executable path inside the site folder, which need not
            // exist; its folder's parent is where web.config is written.
            mono_runtime_set_main_args(1, new[] { Path.Combine(_site, "wizard", "UMWebConfig.exe") });
        }

        public void Dispose()
        {
            // The arguments are restored before the delete, so a failing delete still leaves later
            // tests with the real startup path.
            mono_runtime_set_main_args(_args.Length, _args);
            Directory.Delete(_site, true);
        }

        private string WebConfig => Path.Combine(_site, "web.config");

        private void WriteWebConfig(string connectionString)
        {
            new XDocument(new XElement("configuration",
                new XElement("connectionStrings",
                    new XElement("add", new XAttribute("name", "UM4_DataConnectionString"),
                        new XAttribute("connectionString", connectionString), new XAttribute("providerName", "System.Data.SqlClient")))))
                .Save(WebConfig);
        }

        private string SavedConnectionString()
        {
            // Single throws when the named entry is missing or repeated, so a save that drops or
            // duplicates it fails the test here.
            return XDocument.Load(WebConfig).Descendants("add").Single(a => (string)a.Attribute("name") == "UM4_DataConnectionString")
                .Attribute("connectionString").Value;
        }

        /// <summary>
        /// GetMethod returns null for an unknown name, so a renamed handler shows up as a
        /// NullReferenceException; exceptions thrown inside the method arrive wrapped in
        /// TargetInvocationException.
        /// </summary>
        private static object Call(MainForm form, string method, params object[] args)
        {
            return typeof(MainForm).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, args);
        }

        private static Control Field(MainForm form, string name)
        {
            return (Control)typeof(MainForm).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        [Fact]
        public void LoadsTheConnectionListsTheDatabasesTestsAndSavesTheChoice()
        {
            using (var master = new SqlConnection(_sql.ConnectionString("master")))
            {
                master.Open();
                new SqlCommand("CREATE DATABASE UMWebConfigTest", master).ExecuteNonQuery();
            }
            WriteWebConfig(_sql.ConnectionString("UM4"));

            int boxes = 0;
            // The form is disposed before the timer, so boxes raised while the form closes are
            // still dismissed and counted.
            using (CloseMessageBoxes(() => boxes++))
            using (var form = new MainForm())
            {
                form.Show();
                Assert.Equal(_sql.Server, Field(form, "comboSelectSQL").Text);
                Assert.Equal(SqlServerFixture.User, Field(form, "txtExistingUser").Text);
                Assert.Equal(SqlServerFixture.Password, Field(form, "txtExistingPW").Text);
                var databases = (ComboBox)Field(form, "comboSelectDB");
                Assert.Equal("UM4", databases.Text);

                // Calls the drop-down handler directly, as opening the list would, and expects
                // only the newly created database among the items.
                Call(form, "comboSelectDB_DropDown", form, EventArgs.Empty);
                Assert.Equal(new[] { "UMWebConfigTest" }, databases.Items.Cast<object>().Select(i => i.ToString()));

                databases.Text = "UMWebConfigTest";
                Assert.True((bool)Call(form, "TestConnection", false));
                ((Button)Field(form, "btnNext")).PerformClick();
                Assert.True(Field(form, "pnlDone").Visible);
            }
            // Zero boxes: the successful path shows neither an error nor a confirmation.
            Assert.Equal(0, boxes);

            var saved = new SqlConnectionStringBuilder(SavedConnectionString());
            Assert.Equal(_sql.Server, saved.DataSource);
            Assert.Equal("UMWebConfigTest", saved.InitialCatalog);
            Assert.Equal(SqlServerFixture.User, saved.UserID);
            Assert.Equal(SqlServerFixture.Password, saved.Password);
        }

        [Fact]
        public void ConnectionThatFailsToOpenIsNotSaved()
        {
            // Two ways to fail: the server rejects a wrong password, and a free loopback port has
            // no listener. Both depend on the password and server name occurring verbatim in the
            // connection string.
            string[] failing =
            {
                _sql.ConnectionString("master").Replace(SqlServerFixture.Password, "wrong"),
                _sql.ConnectionString("master").Replace(_sql.Server, "127.0.0.1," + TestEnvironment.FreePort()),
            };
            foreach (string connectionString in failing)
            {
                WriteWebConfig(connectionString);
                byte[] before = File.ReadAllBytes(WebConfig);
                int boxes = 0;
                bool tested;

                using (CloseMessageBoxes(() => boxes++))
                using (var form = new MainForm())
                {
                    form.Show();
                    tested = (bool)Call(form, "TestConnection", false);
                    ((Button)Field(form, "btnNext")).PerformClick();
                    Assert.False(Field(form, "pnlDone").Visible);
                }

                Assert.False(tested, connectionString);
                // Two boxes are expected for each string, with two connection attempts made: the
                // direct test and the Next click.
                Assert.Equal(2, boxes);
                Assert.Equal(before, File.ReadAllBytes(WebConfig));
            }
        }

        /// <summary>Closes each message box from within its modal loop and counts it.</summary>
        private static IDisposable CloseMessageBoxes(Action closed)
        {
            var seen = new HashSet<Form>();
            // A Windows Forms timer ticks through the UI thread's message loop, which keeps
            // running inside a modal box's own loop, so the tick can close the box that blocks the
            // test.
            var timer = new Timer { Interval = 50 };
            timer.Tick += delegate
            {
                // ToList copies the open forms first, because closing a box while enumerating
                // OpenForms would change the collection; seen keeps a box still listed on a later
                // tick from being counted twice.
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                    if (seen.Add(box))
                    {
                        box.Close();
                        closed();
                    }
            };
            timer.Start();
            return timer;
        }
    }

    [CollectionDefinition(nameof(ModalDialogs), DisableParallelization = true)]
    public class ModalDialogs
    {
    }
}
