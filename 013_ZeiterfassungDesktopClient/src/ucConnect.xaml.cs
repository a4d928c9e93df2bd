/*
 * Lets the user enter, test and store the SQL Server connection of the desktop client. The form
 * fields are filled from the current ZEDesktopInstanceManager connection string on load, or from a
 * chosen XML file whose ConnectionString element holds Cryptor-encrypted text.
 * BuildConnectionString turns the fields back into one string. Server names are searched on a
 * BackgroundWorker the first time the server combo is clicked, while database names are read
 * synchronously whenever that drop-down opens. Saving first checks that the connection opens and
 * that GetGlobalParameter runs, then hands the string to the main window and shows the login
 * panel.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml;
using EvroLor.Common;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Zeiterfassung.DataAccess;
using Zeiterfassung.DesktopClient.Common;
using Evrolor.Zeiterfassung.Logic;

namespace Zeiterfassung.DesktopClient
{    
    /// <summary>
    /// Interaktionslogik für ucConnect.xaml
    /// </summary>
    public partial class ucConnect : UserControl
    {
        /// <summary>
        /// Taken from Application.Current.MainWindow in the constructor; every message text and
        /// every panel change in this control goes through it.
        /// </summary>
        private MainWindow mainWindow;
        /// <summary>
        /// Folder holding the saved XML connection files; set in UserControl_Loaded and used as the
        /// save dialog's start folder.
        /// </summary>
        private string sqlPathGlobal;

        /// <summary>
        /// Runs the server search off the UI thread; its completion handler fills comboSqlServer.
        /// </summary>
        private BackgroundWorker bgSearchSqlServer;
        /// <summary>
        /// Set only around the programmatic selection in btnSaveConfigFile_Click, so
        /// comboSqlConfigFiles_SelectionChanged does not reload the file that was just written.
        /// </summary>
        private bool bSkipSelection = false;
        public ucConnect()
        {
            InitializeComponent();
            mainWindow = Application.Current.MainWindow as MainWindow;
            // The handlers are wired once here, so repeated clicks reuse the same worker, guarded
            // by IsBusy.
            bgSearchSqlServer = new BackgroundWorker();
            bgSearchSqlServer.DoWork += new DoWorkEventHandler(bgSearchSqlServer_DoWork);
            bgSearchSqlServer.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgSearchSqlServer_RunWorkerCompleted);
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Skips all file and connection access when the control is shown in the designer.
            if (DesignerProperties.GetIsInDesignMode(this)) return;

            // The folder is ApplicationData\EvroLor Solutions\SQL Connections; it is created if
            // absent, so the enumeration below does not hit a missing folder.
            sqlPathGlobal = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EvroLor Solutions", "SQL Connections");
            if (!Directory.Exists(sqlPathGlobal)) Directory.CreateDirectory(sqlPathGlobal);

            foreach (string file in Directory.EnumerateFiles(sqlPathGlobal, "*.xml"))
            {
                ComboBoxItem comboItem = new ComboBoxItem();
                // The display text is the file name without .xml, e.g. Office.xml shows as Office;
                // Tag keeps the full path for loading.
                comboItem.Content = new FileInfo(file).Name.Replace(".xml", "");
                comboItem.Tag = file;
                comboSqlConfigFiles.Items.Add(comboItem);
            }

            try
            {
                // Fields are filled only when a connection string is already set. A parse error
                // from SqlConnectionStringBuilder is thrown before any field is assigned, so the
                // catch leaves the form empty.
                if (!ZEDesktopInstanceManager.IsConnEmpty())
                {
                    SqlConnectionStringBuilder conn = new SqlConnectionStringBuilder(ZEDesktopInstanceManager.ConnectionString);
                    comboSqlServer.Text = conn.DataSource;
                    checkAuthentication.IsChecked = conn.IntegratedSecurity;
                    // Login fields are disabled under Windows authentication, matching
                    // checkAuthentication_Click.
                    borderLogin.IsEnabled = !conn.IntegratedSecurity;
                    txtUserName.Text = conn.UserID;
                    pwdPassword.Password = conn.Password;
                    // The plain text box mirrors the password so the show-password button reveals
                    // the same value.
                    txtPassword.Text = conn.Password;
                    comboDatabase.Text = conn.InitialCatalog;
                }
            }
            catch(Exception ex)
            {
                AppLogManager.Error(ex);

                // Invalid ConnectionString in AppSettings
                Console.WriteLine("ERROR: invalid ConnectionString");
            }
        }

        /// <summary>
        /// Returns true only if Open succeeds, and no query is run. Any exception is logged and
        /// mapped to false, and the finally block closes the connection on both paths.
        /// </summary>
        private bool TestConnection(string connection)
        {
            SqlConnection sqlConnection = null;
            try
            {
                sqlConnection = new SqlConnection(connection);
                sqlConnection.Open();
                return true;
            }
            catch(Exception ex)
            {
                AppLogManager.Error(ex);
                return false;
            }
            finally
            {
                if (sqlConnection != null)
                    if (sqlConnection.State == ConnectionState.Open)
                        sqlConnection.Close();
            }
        }

        /// <summary>
        /// Three-valued check: true when GetGlobalParameter with 'MAX_CLIENT_VERSION' runs, false
        /// when SQL Server reports error number 2812, and null for any other failure. btnSave_Click
        /// maps false to ErrorDatabaseNotUM4 and null to a general connection failure.
        /// </summary>
        private bool? TestStoredProcGS(string connection)
        {
            SqlConnection sqlConnection = null;
            try
            {
                sqlConnection = new SqlConnection(connection);
                sqlConnection.Open();
                SqlCommand command = new SqlCommand("EXEC GetGlobalParameter 'MAX_CLIENT_VERSION'", sqlConnection);
                // ExecuteNonQuery only shows whether the call runs; any result it returns is
                // discarded.
                command.ExecuteNonQuery();
                return true;
            }
            catch (SqlException ex)
            {
                AppLogManager.Error(ex);
                if (ex.Number == 2812)
                    return false;
                return null;
            }            
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                return null;
            }
            finally
            {
                if (sqlConnection != null)
                    if (sqlConnection.State == ConnectionState.Open)
                        sqlConnection.Close();
            }
        }

        /// <summary>
        /// Builds the string from the current fields. With integrated security, user name and
        /// password are left out entirely. Example: server S1, database Db, box unchecked, user u
        /// gives Data Source=S1;Initial Catalog=Db;User ID=u;Password=… .
        /// </summary>
        private string BuildConnectionString()
        {                        
            SqlConnectionStringBuilder conn = new SqlConnectionStringBuilder()
            {
                DataSource = comboSqlServer.Text,
                InitialCatalog = comboDatabase.Text
            };
            // IsChecked is bool?, so only an explicit true selects integrated security; null
            // counts as SQL login.
            if (checkAuthentication.IsChecked == true)
                conn.IntegratedSecurity = true;
            else
            {
                conn.UserID = txtUserName.Text;
                conn.Password = pwdPassword.Password;
            }
            return (conn.ConnectionString);
        }

        /// <summary>
        /// Runs on a worker thread and touches no controls; the sorted array goes back through
        /// e.Result.
        /// </summary>
        private void bgSearchSqlServer_DoWork(object sender, DoWorkEventArgs e)
        {
            SQLInfoEnumerator sqlEnum = new SQLInfoEnumerator();
            e.Result = sqlEnum.EnumerateSQLServersDatabases().OrderBy(a => a).ToArray();
        }

        /// <summary>
        /// Back on the UI thread. On error the list stays as it was, but the wait cursor is still
        /// reset and the drop-down still opens.
        /// </summary>
        private void bgSearchSqlServer_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
                AppLogManager.Error(e.Error);
            else if (e.Result != null)
                comboSqlServer.ItemsSource = (string[])e.Result;
            Mouse.OverrideCursor = null;
            comboSqlServer.IsDropDownOpen = true;
        }

        /// <summary>
        /// Starts the search only while the server list is empty, so after a search that found
        /// servers, clicks open the combo normally. A search that returns no names leaves the list
        /// empty, so the next click searches again. Marking the event handled keeps this click from
        /// opening the empty drop-down; the completion handler opens it instead.
        /// </summary>
        private void comboSqlServer_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (comboSqlServer.Items.Count > 0)
                return;
            Mouse.OverrideCursor = Cursors.Wait;
            if(!bgSearchSqlServer.IsBusy)
                bgSearchSqlServer.RunWorkerAsync();
            e.Handled = true;
        }

        private void checkAuthentication_Click(object sender, RoutedEventArgs e)
        {
            // Mirrors the checkbox onto the login area: unchecked enables user name and password.
            borderLogin.IsEnabled = !(bool)checkAuthentication.IsChecked;
        }

        /// <summary>
        /// Reads the database list each time the drop-down opens, using the connection built from
        /// the current fields. A blank server name stops before any connection attempt.
        /// </summary>
        private void comboDatabase_DropDownOpened(object sender, EventArgs e)
        {
            if (string.IsNullOrWhiteSpace(comboSqlServer.Text))
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                return;
            }

            Mouse.OverrideCursor = Cursors.Wait;
            // Old entries and text are cleared first, so a failed lookup leaves the list empty.
            comboDatabase.Items.Clear();
            comboDatabase.Text = "";

            SqlConnection conn = new SqlConnection(BuildConnectionString());

            DataTable dtDbTable;
            try
            {
                conn.Open();

                // GetSchema("Databases") returns one row per database, with the name in the
                // database_name column read below.
                dtDbTable = conn.GetSchema("Databases");
            }
            catch (Exception)
            {
                Mouse.OverrideCursor = null;
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                return;
            }
            finally
            {
                // The finally block also runs after the catch's return, so the connection is
                // closed on both paths.
                conn.Close();
            }

            List<string> dbNames = new List<string>();

            foreach (DataRow row in dtDbTable.Rows)
            {
                string dbName = row["database_name"].ToString();

                // The system databases master, model, msdb and tempdb are left out, compared
                // case-insensitively through ToLower.
                if (dbName.ToLower() == "master" || dbName.ToLower() == "model" || dbName.ToLower() == "msdb" || dbName.ToLower() == "tempdb")
                    continue;

                dbNames.Add(dbName);
            }

            // Sorts with the culture-aware string.Compare before filling the combo.
            dbNames.Sort(delegate (string s, string t) { return string.Compare(s, t); });
            dbNames.ForEach(delegate (string str)
            {
                comboDatabase.Items.Add(str);
            });

            Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// Shows the password in plain text only while the button is held down; the mouse-up
        /// handler swaps the two boxes back.
        /// </summary>
        private void btnShowPW_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            txtPassword.Text = pwdPassword.Password;
            txtPassword.Visibility = Visibility.Visible;
            pwdPassword.Visibility = Visibility.Hidden;
        }

        private void btnShowPW_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            txtPassword.Visibility = Visibility.Hidden;
            pwdPassword.Visibility = Visibility.Visible;
        }

        private void btnCheck_Click(object sender, RoutedEventArgs e)
        {
            string connectionString = BuildConnectionString();
            if(TestConnection(connectionString))
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionSuccess"));
            else
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"), mainWindow.GetResourceString("ErrorDatabaseTitle"), MessageBoxButton.OK, MessageBoxImage.Error);
        }

        private void btnLogFile_Click(object sender, RoutedEventArgs e)
        {
            // Writes an Info entry first, so the log has content when it is opened.
            AppLogManager.Info("Test");
            AppLogManager.ShowLogFile();
        }

        /// <summary>
        /// The connection must open and the stored-procedure check must return true before anything
        /// is stored. Each failure shows a message and returns without saving.
        /// </summary>
        private void btnSave_Click(object sender, RoutedEventArgs e)
        { 
            // These two resets run before any check, so they take effect even when the new
            // connection is rejected.
            TimeTableErrorManager.Refresh();
            LoginUserManager.Reset();

            string connectionString = BuildConnectionString();

            if (!TestConnection(connectionString))
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                return;
            }
            bool? bTestStoredProc = TestStoredProcGS(connectionString);
            if (bTestStoredProc == false)
            {
                MessageBox.Show(mainWindow.GetResourceString("ErrorDatabaseNotUM4"), mainWindow.GetResourceString("ErrorDatabaseTitle"), MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            if (bTestStoredProc == null)
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                return;
            }
            try
            {
                // The string is stored, auto-login is turned off, the app is started on the string
                // and the login panel is prepared before it is shown. Only SqlException is caught
                // here.
                mainWindow.SaveSqlConnection(connectionString);
                mainWindow.OffAutoLogin();
                ZEDesktopInstanceManager.AppStart(connectionString);
                mainWindow.panelLogin.InitLogin();
                mainWindow.ShowPanel(mainWindow.panelLogin);
            }
            catch(SqlException ex)
            {
                AppLogManager.Error(ex);
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"), mainWindow.GetResourceString("TxtError"), MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // Reached only after the try block finished without an exception.
            Mouse.OverrideCursor = null;
            mainWindow.CheckLicence();
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Returns to login without storing anything typed in this form.
            Mouse.OverrideCursor = null;
            mainWindow.ShowPanel(mainWindow.panelLogin);
        }

        /// <summary>
        /// A failed connection test only shows a message; the save dialog still opens and the file
        /// can still be written.
        /// </summary>
        private void btnSaveConfigFile_Click(object sender, RoutedEventArgs e)
        {
            string connectionString = BuildConnectionString();
            if (!TestConnection(connectionString))
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));

            System.Windows.Forms.SaveFileDialog saveDialog = new System.Windows.Forms.SaveFileDialog();
            saveDialog.Filter = "XML|*.xml";
            saveDialog.InitialDirectory = sqlPathGlobal;
            saveDialog.FileName = "EvroLor SQL-Connection.xml";
            if (saveDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                return;

            // The file is written twice: first with the declaration and an empty Database root,
            // then again after the encrypted ConnectionString child is added. If encryption
            // throws, the second save still writes the file with an empty root.
            XmlDocument configFile = new XmlDocument();                        
            XmlDeclaration xmldecl = configFile.CreateXmlDeclaration("1.0", "utf-8", null);
            configFile.AppendChild(xmldecl);
            configFile.AppendChild(configFile.CreateElement("Database"));
            configFile.Save(saveDialog.FileName);

            XmlElement rootNode = configFile.DocumentElement;

            EvroLor.Common.Cryptor cryptor = new EvroLor.Common.Cryptor();

            try
            {
                XmlElement xmlConnection = configFile.CreateElement("ConnectionString");
                // Stored as the text returned by Cryptor.Encrypt;
                // comboSqlConfigFiles_SelectionChanged reverses it with Decrypt.
                xmlConnection.InnerText = cryptor.Encrypt(connectionString);
                rootNode.AppendChild(xmlConnection);
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);

                Console.WriteLine("ERROR: saving ConnectionString");
            }
            configFile.Save(saveDialog.FileName);

            // The new file is added and selected. A new entry is added even when an existing file
            // name was overwritten.
            ComboBoxItem comboItem = new ComboBoxItem();
            comboItem.Content = new FileInfo(saveDialog.FileName).Name.Replace(".xml", "");
            comboItem.Tag = saveDialog.FileName;
            comboSqlConfigFiles.Items.Add(comboItem);
            // The flag brackets the assignment because SelectionChanged fires synchronously on it.
            bSkipSelection = true;
            comboSqlConfigFiles.SelectedItem = comboItem;
            bSkipSelection = false;
        }

        /// <summary>
        /// Loads a saved file into the fields: the first ConnectionString element is decrypted and
        /// parsed. An unreadable file, a missing element or a failed decrypt is only logged and
        /// leaves the fields unchanged.
        /// </summary>
        private void comboSqlConfigFiles_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (bSkipSelection || comboSqlConfigFiles.SelectedItem == null)
                return;
            string configFilePath = (string)((ComboBoxItem)comboSqlConfigFiles.SelectedItem).Tag;
            XmlElement rootNode = null;
            try
            {
                XmlDocument configFile = new XmlDocument();
                configFile.Load(configFilePath);
                rootNode = configFile.DocumentElement;
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
                // Invalid SQL-Config File
                return;
            }

            EvroLor.Common.Cryptor cryptor = new EvroLor.Common.Cryptor();
            string connectionString = null;
            try
            {
                string sCryptedConnString = rootNode.GetElementsByTagName("ConnectionString")[0].InnerText;
                // Empty text leaves connectionString null, so the fields are not touched.
                if (!(sCryptedConnString == null || sCryptedConnString.Length == 0))
                    connectionString = cryptor.Decrypt(sCryptedConnString);
            }
            catch(Exception ex)
            {
                AppLogManager.Error(ex);

                // File could not be opened or is incorrect
                Console.WriteLine("ERROR: load ConnectionString");
            }

            if (connectionString != null)
            {
                // Parsed outside the try blocks, so a decrypted value that is not a valid
                // connection string throws here.
                SqlConnectionStringBuilder conn = new SqlConnectionStringBuilder(connectionString);
                comboSqlServer.Text = conn.DataSource;
                checkAuthentication.IsChecked = conn.IntegratedSecurity;
                borderLogin.IsEnabled = !conn.IntegratedSecurity;
                txtUserName.Text = conn.UserID;
                pwdPassword.Password = conn.Password;
                txtPassword.Text = conn.Password;
                comboDatabase.Text = conn.InitialCatalog;
            }
        }
    }
}
