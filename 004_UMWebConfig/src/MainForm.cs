/*
 * Loads the database connection string from a web.config one folder above the program, shows it in
 * a two-page dialog for choosing a SQL Server, database and login, and writes the tested result
 * back. Load parses the stored string into the combo boxes and text boxes, the select page lets
 * the user browse servers (on a background worker) and databases, and Save runs TestConnection
 * before SaveWebConfig. ShowPanel switches between the select page and the done page, and which
 * page is visible decides what FormClosing does: confirm cancelling, or open the site.
 * rootWebConfig is opened in Load and must be set before SaveWebConfig runs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using System.Windows.Forms;
using EvroLor.Common;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Data.DAL;
using System.Configuration;
using System.Resources;

namespace UMWebConfig
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// Created once in the constructor and reused for every server search; IsBusy keeps a
        /// second search from starting while one runs.
        /// </summary>
        BackgroundWorker bgSearchSqlServer;
        /// <summary>
        /// Set in MainForm_Load and written back by SaveWebConfig; it stays null if the file could
        /// not be opened.
        /// </summary>
        System.Configuration.Configuration rootWebConfig;

        public MainForm()
        {
            InitializeComponent();

            AppLogManager.Info("UMWebConfig: Start Web Config", LogAppModul.Undefined);

            // Sets the button layout for the select page before the form is first shown, since the
            // designer leaves both pages hidden.
            ShowPanel(pnlSQLSelect);

            bgSearchSqlServer = new BackgroundWorker();
            // DoWork runs off the UI thread, so it only returns a result; RunWorkerCompleted runs
            // back on the UI thread and is where the combo box is filled.
            bgSearchSqlServer.DoWork += new DoWorkEventHandler(bgSearchSqlServer_DoWork);
            bgSearchSqlServer.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgSearchSqlServer_RunWorkerCompleted);
        }

        private void MainForm_Load(object sender, EventArgs e)
        {
            // The web.config is looked up one level above the program folder, e.g. a startup path
            // of C:\Site\Config gives C:\Site\web.config.
            string physicalDir = System.IO.Directory.GetParent(Application.StartupPath).FullName;

            try
            {
                // The web.config in physicalDir is opened as a plain configuration file: Mono
                // cannot open it through a virtual directory mapping ("Invalid virtual directory").
                ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
                fileMap.ExeConfigFilename = System.IO.Path.Combine(physicalDir, "web.config");
                this.rootWebConfig = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None);
            }
            catch (Exception)
            {
                MessageBox.Show("Die Konfigurationsdatei konnte nicht geladen werden!", "UrlaubsManager 4 WebApp", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            
            // Any exception in the block below, including one caused by a missing file or entry,
            // lands in the catch and leaves connectionString null, so the form keeps its designer
            // defaults.
            ConnectionStringSettings mySettings = null;
            string connectionString = null;

            // read setting
            try
            {
                if (this.rootWebConfig.ConnectionStrings.ConnectionStrings.Count > 0)
                {
                    mySettings = this.rootWebConfig.ConnectionStrings.ConnectionStrings["UM4_DataConnectionString"];
                }

                if (mySettings.ConnectionString != null)
                {
                    connectionString = mySettings.ConnectionString;

                    // The stored string is also made the shared connection string right away,
                    // before any test.
                    Contect.ConnectionString = connectionString;
                }
            }
            catch (Exception)
            {
                MessageBox.Show("Die Datenbank-Verbindung konnte nicht gelesen werden!", "UrlaubsManager 4 WebApp", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
                
            if (connectionString == null)
                return;

            #region fill controls

            // Each ';'-separated segment is matched by a lower-cased prefix, but Substring cuts
            // the original segment, so the value keeps its casing; e.g. "Data Source=SRV\SQL"
            // minus the 12 characters of "data source=" gives "SRV\SQL".
            string[] values = connectionString.Split(';');

            // Both words must appear anywhere in the string to count as a SQL login; otherwise the
            // string is treated as Windows authentication and only server and database are read.
            if (connectionString.ToLower().Contains("user id") && connectionString.ToLower().Contains("password"))
            {

                // Connected with User/PW
                foreach (string setting in values)
                {
                    // "Data Source" and "Server" are alternative keys for the same value; if both
                    // occur, the later segment wins.
                    if (setting.ToLower().StartsWith("data source="))
                    {
                        string sqlServer = setting.Substring(12);
                        comboSelectSQL.Text = sqlServer;
                    }
                    else if (setting.ToLower().StartsWith("server="))
                    {
                        string sqlServer = setting.Substring(7);
                        comboSelectSQL.Text = sqlServer;
                    }

                    if (setting.ToLower().StartsWith("user id="))
                    {
                        string sqlUser = setting.Substring(8);
                        txtExistingUser.Text = sqlUser;
                    }

                    if (setting.ToLower().StartsWith("password="))
                    {
                        string sqlPW = setting.Substring(9);
                        txtExistingPW.Text = sqlPW;
                    }

                    if (setting.ToLower().StartsWith("initial catalog="))
                    {
                        string sqlDb = setting.Substring(16);
                        comboSelectDB.Text = sqlDb;
                    }
                    else if (setting.ToLower().StartsWith("database="))
                    {
                        string sqlDb = setting.Substring(9);
                        comboSelectDB.Text = sqlDb;
                    }
                }
            }
            else
            {
                // windowsauthentification
                foreach (string setting in values)
                {
                    if (setting.ToLower().StartsWith("data source="))
                    {
                        string sqlServer = (setting.Substring(12));
                        comboSelectSQL.Text = sqlServer;
                    }
                    else if (setting.ToLower().StartsWith("server="))
                    {
                        string sqlServer = setting.Substring(7);
                        comboSelectSQL.Text = sqlServer;
                    }

                    if (setting.ToLower().StartsWith("initial catalog="))
                    {
                        string sqlDB = setting.Substring(16);
                        comboSelectDB.Text = sqlDB;
                    }
                    else if (setting.ToLower().StartsWith("database="))
                    {
                        string sqlDB = setting.Substring(9);
                        comboSelectDB.Text = sqlDB;
                    }
                }

                // Raises CheckedChanged, which disables the account group; this is the only place
                // in the file that checks the box, as the designer creates it disabled.
                checkAuthentication.Checked = true;
            }

            #endregion            
        }

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The done page is only shown after a successful save, so closing from any earlier
            // state (Cancel button or window close box) asks for confirmation and anything but Yes
            // keeps the form open.
            if (!pnlDone.Visible)
            {
                if (MessageBox.Show("Möchten Sie die Konfiguration wirklich abbrechen?\r\n\r\n"
                    + "Sie können die Konfiguration jederzeit über das Start-Menü \"Datenbankverbindung konfigurieren\" erneut ausführen.", ""
                    , MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) != System.Windows.Forms.DialogResult.Yes)
                {
                    e.Cancel = true;
                    return;
                }
            }
            else
            {
                // start Webapp
                if (this.checkStartApplication.Checked)
                {
                    // Handing a URL to Process.Start lets the shell open it with the default
                    // browser.
                    string startinstring = "http://localhost";

                    try
                    {
                        System.Diagnostics.Process.Start(startinstring);
                    }
                    catch (Exception)
                    {
                        MessageBox.Show("UrlaubsManager 4 WebApp konnte nicht gestartet werden!", "", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
            }
        }

        private void btnNext_Click(object sender, EventArgs e)
        {
            if (pnlSQLSelect.Visible)
            {
                // Passing false suppresses the success message; failures have already been
                // reported to the user inside TestConnection.
                if (!TestConnection(false))
                    return;

                try
                {
                    // A save failure keeps the select page visible so the user can retry.
                    SaveWebConfig();
                }
                catch (Exception)
                {
                    MessageBox.Show("Die Konfigurationsdatei konnte nicht gespeichert werden!", "", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return;
                }

                ShowPanel(pnlDone);
            }
        }

        /// <summary>
        /// Hides both pages, shows the given one and resets every button, so the result does not
        /// depend on which page was shown before.
        /// </summary>
        private void ShowPanel(Panel pnl)
        {
            this.pnlSQLSelect.Visible = false;
            this.pnlDone.Visible = false;

            pnl.Visible = true;

            btnNext.Enabled = true;
            btnCancel.Enabled = true;
            btnDone.Enabled = true;

            btnCancel.Visible = true;
            btnDone.Visible = false;
            btnTestConnection.Visible = false;

            if(pnl == pnlSQLSelect)
            {
                btnTestConnection.Visible = true;
            }

            if (pnl == pnlDone)
            {
                // Next is hidden here and never shown again, since the done page is the last step.
                btnNext.Visible = false;
                btnCancel.Visible = false;
                btnDone.Visible = true;

                string hostName = Dns.GetHostName();
                // Takes the first IPv4 address of the local host; the null-conditional yields null
                // when there is none.
                string ipAdress = Dns.GetHostEntry(hostName).AddressList.FirstOrDefault(ip => ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)?.ToString();

                // Fixed fallback texts are used when the name or address lookup returns nothing.
                if (String.IsNullOrWhiteSpace(hostName))
                    hostName = "MeinServer";

                if (String.IsNullOrWhiteSpace(ipAdress))
                    ipAdress = "192.168.0.100";

                txtFinalInfo.Text = "UrlaubsManager 4 WebApp\r\n\r\n";
                txtFinalInfo.Text += "Sie können die Webseite direkt auf Ihrem Server über folgende URL starten:\r\n" + "http://localhost" + "\r\n\r\n";
                txtFinalInfo.Text += "Um über das Netzwerk auf die Webseite zuzugreifen, können Sie entweder den Computernamen oder die IP-Adresse des Server verwenden:\r\nhttp://" + hostName + " oder " + "http://" + ipAdress + "\r\n\r\n";
                txtFinalInfo.Text += "Wenn Sie über das Internet auf die Webseite zugreifen möchten, legen Sie mit Hilfe des IIS eine entsprechende Domain-Bindung fest, oder verwenden Sie z.B. eine VPN Verbindung.";
            }
        }

        #region Select panel

        /// <summary>
        /// The password is shown only while the mouse button is held on the eye icon, and masked
        /// again on release.
        /// </summary>
        private void pictureSqlPW_MouseDown(object sender, MouseEventArgs e)
        {
            this.txtExistingPW.UseSystemPasswordChar = false;
        }

        private void pictureSqlPW_MouseUp(object sender, MouseEventArgs e)
        {
            this.txtExistingPW.UseSystemPasswordChar = true;
        }

        private void checkAuthentication_CheckedChanged(object sender, EventArgs e)
        {
            grpSQLAccount.Enabled = !checkAuthentication.Checked;
            pictureSqlPW.Visible = !checkAuthentication.Checked;
        }

        private void comboSelectSQL_DropDown(object sender, EventArgs e)
        {
            // The server list is fetched once; later dropdowns reuse it. If a search returned
            // nothing, the list stays empty and the next dropdown searches again.
            if (this.comboSelectSQL.Items.Count > 0)
                return;

            comboSelectSQL.Items.Clear();
            this.Cursor = Cursors.WaitCursor;

            // If a search is already running, only the cursor changes; the running search's
            // completion handler resets it.
            if (!bgSearchSqlServer.IsBusy)
            {
                bgSearchSqlServer.RunWorkerAsync();
            }
        }

        void bgSearchSqlServer_DoWork(object sender, DoWorkEventArgs e)
        {
            SQLInfoEnumerator en = new SQLInfoEnumerator();
            // The completion handler casts this result to string[], so the enumerator's return
            // must be a string array or null.
            e.Result = en.EnumerateSQLServersDatabases();
        }

        void bgSearchSqlServer_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // On an error or a null result the list is left empty, but the cursor is still reset
            // below.
            if (e.Error == null && e.Result != null)
            {
                comboSelectSQL.Items.AddRange((string[])e.Result);
            }

            lblSearchingSql.Visible = false;
            this.Cursor = Cursors.Default;
        }

        private void comboSelectDB_DropDown(object sender, EventArgs e)
        {
            if (String.IsNullOrEmpty(this.comboSelectSQL.Text))
            {
                MessageBox.Show("Bitte wählen Sie einen SQL-Server aus", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return;
            }

            this.Cursor = Cursors.WaitCursor;

            this.comboSelectDB.Items.Clear();

            string cstr = null;

            // Builds a string without a catalog, since only the server's database list is needed
            // here; it uses the same login choice as the final string.
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            builder.DataSource = this.comboSelectSQL.Text;

            if (checkAuthentication.Checked)
            {
                builder.IntegratedSecurity = true;
            }
            else
            {
                builder.IntegratedSecurity = false;
                builder.UserID = this.txtExistingUser.Text;
                builder.Password = this.txtExistingPW.Text;
            }

            cstr = builder.ConnectionString;

            SqlConnection conn = new SqlConnection(cstr);

            DataTable schemaTable;
            try
            {
                conn.Open();

                // Returns one row per database on the server, with the name in the "database_name"
                // column.
                schemaTable = conn.GetSchema("Databases");
            }
            catch (Exception)
            {
                this.Cursor = Cursors.Default;
                MessageBox.Show("Verbindung zum Server konnte nicht hergestellt werden");
                return;
            }
            finally
            {
                // Runs on both paths, so the connection is closed even when Open or GetSchema
                // fails and the catch returns.
                conn.Close();
            }
            
            this.comboSelectDB.Items.Clear();

            foreach (DataRow row in schemaTable.Rows)
            {
                string s = row["database_name"].ToString();

                // The four system databases are left out, compared case-insensitively.
                if (s.ToLower() != "master" &&
                    s.ToLower() != "model" &&
                    s.ToLower() != "msdb" &&
                    s.ToLower() != "tempdb")
                    comboSelectDB.Items.Add(s);
            }

            // An empty list after filtering means the login could open the server but no user
            // database was listed.
            if (comboSelectDB.Items.Count == 0)
            {
                MessageBox.Show("There are no adequate database authorization for you!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }

            this.Cursor = Cursors.Default;
        }

        /// <summary>
        /// Checks the inputs in order (server, database, then user and password unless Windows
        /// authentication is checked), then tries to open a connection; showSuccess only controls
        /// the success message. Returns true and stores the string as the shared connection string
        /// only when the connection opened.
        /// </summary>
        private bool TestConnection(bool showSuccess)
        {
            string constr = null;

            if(String.IsNullOrEmpty(this.comboSelectSQL.Text))
            {
                MessageBox.Show("Bitte wählen Sie einen SQL-Server aus", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return false;
            }

            if (String.IsNullOrEmpty(this.comboSelectDB.Text))
            {
                MessageBox.Show("Bitte wählen Sie eine Datenbank aus", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return false;
            }

            if (!checkAuthentication.Checked)
            {
                // Whitespace-only user names or passwords are rejected as well as empty ones.
                if (String.IsNullOrWhiteSpace(this.txtExistingUser.Text) || String.IsNullOrWhiteSpace(this.txtExistingPW.Text))
                {
                    MessageBox.Show("Bitte geben Sie Benutzername und Passwort an", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }
            }

            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            builder.DataSource = this.comboSelectSQL.Text;
            builder.InitialCatalog = this.comboSelectDB.Text;

            if (checkAuthentication.Checked)
            {
                // Window Authentication
                builder.IntegratedSecurity = true;
            }
            else
            {
                // User & Password
                builder.IntegratedSecurity = false;
                builder.UserID = this.txtExistingUser.Text;
                builder.Password = this.txtExistingPW.Text;
            }

            constr = builder.ConnectionString;

            SqlConnection conn = null;

            try
            {
                conn = new SqlConnection(constr);

                conn.Open();

                if (showSuccess)
                {
                    MessageBox.Show("Verbindung erfolgreich!", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
            catch (Exception ex)
            {
                // The driver's own error text is shown, and nothing is stored.
                MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return false;
            }
            finally
            {
                // Closes only a connection that was actually opened; conn is null if the
                // constructor threw.
                if (conn != null && conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
            }

            // Reached only after a successful Open, so the stored string is one that just
            // connected.
            Contect.ConnectionString = constr;

            return true;
        }

        #endregion

        private void btnTestConnection_Click(object sender, EventArgs e)
        {
            TestConnection(true);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void btnDone_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Rebuilds the same string as TestConnection from the current controls; leaving
        /// IntegratedSecurity unset in the else branch gives the builder's default of false. Any
        /// exception, such as a missing UM4_DataConnectionString entry, goes to btnNext_Click.
        /// </summary>
        private void SaveWebConfig()
        {
            string constr = null;

            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            builder.DataSource = this.comboSelectSQL.Text;
            builder.InitialCatalog = this.comboSelectDB.Text;

            if (checkAuthentication.Checked)
            {
                builder.IntegratedSecurity = true;
            }
            else
            {
                builder.UserID = this.txtExistingUser.Text;
                builder.Password = this.txtExistingPW.Text;
            }

            constr = builder.ConnectionString;

            // Overwrites the existing entry only; no new entry is added if the name is absent.
            rootWebConfig.ConnectionStrings.ConnectionStrings["UM4_DataConnectionString"].ConnectionString = constr;

            AppLogManager.Info("UMWebConfig: ConnectionString saved.", LogAppModul.Undefined);

            // Writes the change back to the mapped web.config file opened in MainForm_Load.
            rootWebConfig.Save();
        }
    }
}
