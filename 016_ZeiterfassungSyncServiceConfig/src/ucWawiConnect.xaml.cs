/*
 * Edits the SQL Server connection kept in Settings.Instance.WawiConnectionString. On load it
 * splits the string into server, authentication, user, password and database controls, and
 * OnSave_Click rebuilds it from those controls. Server names are found on a background worker the
 * first time the server combo is clicked. Database names are read from the chosen server each time
 * the database combo opens. CheckConnection builds the full string and reports whether a
 * connection opens.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Data.SqlClient;
using System.ComponentModel;
using EvroLor.Common;
using System.Data;

namespace Zeiterfassung.SyncServiceConfig
{
	/// <summary>
	/// Interaction logic for ucWawiConnect.xaml
	/// </summary>
	public partial class ucWawiConnect : UserControl
	{
        private MainWindow mainWindow;
        private BackgroundWorker bgSearchSqlServer;
        

        public ucWawiConnect()
        {
            this.InitializeComponent();
                    
            mainWindow = Application.Current.MainWindow as MainWindow;
            foreach (Window w in Application.Current.Windows)
            {
                if (mainWindow == null && w.GetType() == typeof(MainWindow))
                {
                    mainWindow = (MainWindow)w; break;
                }
            }


            // Handlers are wired once here; the worker is started only from the server combo's
            // mouse-down handler.
            this.bgSearchSqlServer = new BackgroundWorker();
            this.bgSearchSqlServer.DoWork += new DoWorkEventHandler(bgSearchSqlServer_DoWork);
            this.bgSearchSqlServer.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgSearchSqlServer_RunWorkerCompleted);
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (System.ComponentModel.DesignerProperties.GetIsInDesignMode(this)) return;
            if (mainWindow == null)
            {
                mainWindow = Application.Current.MainWindow as MainWindow;
                foreach (Window w in Application.Current.Windows)
                {
                    if (mainWindow == null && w.GetType() == typeof(MainWindow))
                    {
                        mainWindow = (MainWindow)w; break;
                    }
                }
            }
        
            try
            {
                
                // Null when the setting was never loaded or set; the controls are then left as
                // they are.
                string connectionString = Settings.Instance.WawiConnectionString;

                if (connectionString != null)
                {
                    // A malformed stored string makes the builder throw before any control is
                    // filled, and the exception goes to Fehlermeldung.
                    SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder(connectionString);
                    comboSqlServerWawi.Text = builder.DataSource;
                    checkAuthentication.IsChecked = builder.IntegratedSecurity;
                    // Login fields are disabled under integrated security, the same rule
                    // checkAuthentication_Click applies.
                    borderLogin.IsEnabled = !(builder.IntegratedSecurity);
                    txtUserNameWawi.Text = builder.UserID;
                    pwdPassword.Password = builder.Password;
                    txtPasswordWawi.Text = builder.Password;
                    comboDatabaseWawi.Text = builder.InitialCatalog;
                }
               
            }
            catch (Exception ex)
            {
                mainWindow.Fehlermeldung(ex);
            }
        }
        public void OnSave_Click()
        {
            Settings.Instance.WawiConnectionString = BuildConnectionString();
        }

        private string BuildConnectionString(bool serverOnly = false)
        {
            string connectionString = "";
            // The server is always required, and the database is required unless serverOnly is
            // true. Otherwise the initial empty string is returned.
            if (comboSqlServerWawi.Text.Length > 0 && (serverOnly || comboDatabaseWawi.Text.Length > 0))
            {
                SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();

                builder.DataSource = comboSqlServerWawi.Text;

                builder.InitialCatalog = comboDatabaseWawi.Text;

                

                // IsChecked is a nullable bool, so only an explicit true selects integrated
                // security; false or null uses the user and password.
                if (checkAuthentication.IsChecked == true)
                {
                    builder.IntegratedSecurity = true;
                }
                else
                {
                    builder.UserID = txtUserNameWawi.Text;
                    // The password comes from the PasswordBox; txtPasswordWawi only mirrors it for
                    // display.
                    builder.Password = pwdPassword.Password;
                }
                
                connectionString = builder.ConnectionString;


            }

            return connectionString;
        }

        /// <summary>
        /// Opens and closes a one-off connection. Any exception, whether from a bad string, an
        /// unreachable server or a failed login, yields false.
        /// </summary>
        private bool TestConnection(string connection)
        {
            SqlConnection testConn = null;

            try
            {
                testConn = new SqlConnection(connection);
                testConn.Open();
                
            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                // Only closes a connection that actually opened; the true result is returned after
                // this block.
                if (testConn != null && testConn.State == ConnectionState.Open)
                    testConn.Close();
            }

            return true;

        }

        void bgSearchSqlServer_DoWork(object sender, DoWorkEventArgs e)
        {
            SQLInfoEnumerator sql = new SQLInfoEnumerator();
            // Sorted into a string array so RunWorkerCompleted can cast e.Result to string[].
            e.Result = sql.EnumerateSQLServersDatabases().OrderBy(s => s).ToArray();
        }


        void bgSearchSqlServer_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {

            // On error or null result the existing items stay. The wait cursor is cleared and the
            // dropdown opened in every case.
            if (e.Error == null && e.Result != null)
                this.comboSqlServerWawi.ItemsSource = (string[])e.Result;


            Mouse.OverrideCursor = null;
            comboSqlServerWawi.IsDropDownOpen = true;
        } 

        private void comboSqlServer_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Once servers are listed the click proceeds normally. An empty result leaves
            // Items.Count at zero, so the next click searches again.
            if (comboSqlServerWawi.Items.Count > 0) return;

            Mouse.OverrideCursor = Cursors.Wait;

            // RunWorkerAsync throws while the worker is still busy, so a second click during the
            // search only resets the cursor.
            if (!bgSearchSqlServer.IsBusy)
            {
                bgSearchSqlServer.RunWorkerAsync();
            }

            // Stops the empty dropdown from opening now; RunWorkerCompleted opens it after the
            // search.
            e.Handled = true;
        }

        private void checkAuthentication_Click(object sender, RoutedEventArgs e)
        {
            borderLogin.IsEnabled = (bool)!checkAuthentication.IsChecked;
        }

        /// <summary>
        /// Press-and-hold reveal: while the button is held, the text box shows a copy of the
        /// password. Edits made there are never copied back to the PasswordBox.
        /// </summary>
        private void btnShowPW_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            txtPasswordWawi.Text = pwdPassword.Password;
            txtPasswordWawi.Visibility = System.Windows.Visibility.Visible;
            pwdPassword.Visibility = System.Windows.Visibility.Hidden;
        }

        /// <summary>
        /// Restores the PasswordBox when the button is released.
        /// </summary>
        private void btnShowPW_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            txtPasswordWawi.Visibility = System.Windows.Visibility.Hidden;
            pwdPassword.Visibility = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// Public so the owning window can trigger the check; also used by btnCheckWawi_Click. Runs
        /// in full mode, so a database name must be filled in.
        /// </summary>
        public void CheckConnection()
        {
            string connectionString = BuildConnectionString();
            if (TestConnection(connectionString))
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionSuccess"));
            }
            else
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
            }

        }

        private void comboDatabaseWawi_DropDownOpened(object sender, EventArgs e)
        {
            if (string.IsNullOrWhiteSpace(comboSqlServerWawi.Text))
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                return;
            }

            Mouse.OverrideCursor = Cursors.Wait; 
            // Clears earlier results so each opening lists the current server's databases.
            comboDatabaseWawi.Items.Clear();
            comboDatabaseWawi.Text = "";

            // Built in serverOnly mode because the database text was just cleared, and full mode
            // would return no connection string.
            SqlConnection conn = new SqlConnection(BuildConnectionString(true));
            DataTable databases;
            try
            {
                conn.Open();
                databases = conn.GetSchema("Databases");
            }
            catch (Exception)
            {
                Mouse.OverrideCursor = null;
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                return;
            }
            finally
            {
                // Runs on every path, including the early return from the catch.
                conn.Close();
                conn.Dispose();
            }
            List<string> list = new List<string>();
            foreach (DataRow row in databases.Rows)
            {
                string dbname = row["database_name"].ToString();
                // Skips the four SQL Server system databases, compared case-insensitively through
                // ToLower.
                if (dbname.ToLower() != "master" && dbname.ToLower() != "model" && dbname.ToLower() != "msdb" && dbname.ToLower() != "tempdb")
                {
                    list.Add(dbname);
                }
            }

            // Sorted with culture-aware string.Compare before the names are added as items.
            list.Sort((s, t) => string.Compare(s, t));

            list.ForEach(delegate(string str)
            {
                comboDatabaseWawi.Items.Add(str);
            });

            Mouse.OverrideCursor = null;
        }

        private void btnCheckWawi_Click(object sender, RoutedEventArgs e)
        {
            CheckConnection();
        }
	}
}
