/*
 * A user control for choosing the SQL Server connection that the service settings store.
 * UserControl_Loaded splits the saved connection string into the server, authentication, login and
 * database fields. BuildConnectionString rebuilds a string from those fields for saving, testing
 * and listing databases. The server list is filled once by a background search that starts on the
 * first click into the empty server combo. The database list is read from the server each time its
 * dropdown opens. mainWindow supplies the localized texts for every message box, so it must be
 * found before any of them is shown.
 */
namespace Zeiterfassung.SyncServiceConfig
{
    using System.Data;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Controls;
    using System;
    using System.Data.SqlClient;
    using System.ComponentModel;
    using EvroLor.Common;
    using System.Linq;

    using System.Collections.Generic;

    public partial class ucConnect : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Looked up in the constructor and again in UserControl_Loaded while still null; used here
        /// only through GetResourceString.
        /// </summary>
        private MainWindow mainWindow;
        /// <summary>
        /// A single worker is reused for every server search; its completed handler fills
        /// comboSqlServer.
        /// </summary>
        private BackgroundWorker bgSearchSqlServer;

        public ucConnect()
        {
            InitializeComponent();

            // Uses the application's main window if it is a MainWindow, otherwise the first open
            // MainWindow; it can still be null this early, which is why UserControl_Loaded repeats
            // the search.
            mainWindow = Application.Current.MainWindow as MainWindow;
                foreach (Window w in Application.Current.Windows)
                    if (mainWindow == null && w.GetType() == typeof(MainWindow))
                    {
                        mainWindow = (MainWindow)w;
                        break;
                    }

            // Created on the UI thread, so DoWork runs on a pool thread while RunWorkerCompleted
            // comes back on the UI thread and may touch controls.
            bgSearchSqlServer = new BackgroundWorker();
            bgSearchSqlServer.DoWork += new DoWorkEventHandler(bgSearchSqlServer_DoWork);
            bgSearchSqlServer.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgSearchSqlServer_RunWorkerCompleted);
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Nothing allowed in Designmode
            if (System.ComponentModel.DesignerProperties.GetIsInDesignMode(this))
                return;
            
            if (mainWindow == null)
            {
                mainWindow = Application.Current.MainWindow as MainWindow;
                foreach (Window w in Application.Current.Windows)
                    if (mainWindow == null && w.GetType() == typeof(MainWindow))
                    {
                        mainWindow = (MainWindow)w;
                        break;
                    }
            }

            // The builder constructor throws on a malformed string; the catch below leaves the
            // fields as they were and only writes to the console.
            try
            {
                var connection = Settings.Instance.ConnectionString;
                

                // A null setting means nothing is stored yet, and the fields keep their XAML
                // values.
                if (connection != null)
                {
                    var builder = new System.Data.SqlClient.SqlConnectionStringBuilder(connection);
                    comboSqlServer.Text = builder.DataSource;
                    checkAuthentication.IsChecked = builder.IntegratedSecurity;
                    // The login box is editable only for SQL authentication, because user and
                    // password are not used with integrated security.
                    borderLogin.IsEnabled = !builder.IntegratedSecurity;
                    txtUserName.Text = builder.UserID;
                    pwdPassword.Password = builder.Password;
                    // The hidden plain-text box gets the same password so that the show-password
                    // button has something to display.
                    txtPassword.Text = builder.Password;
                    comboDatabase.Text = builder.InitialCatalog;
                }
            }
            catch (Exception)
            {
                Console.WriteLine(@"ERROR: invalid ConnectionString");
            }
        }

        /// <summary>
        /// Overwrites the stored connection string with whatever the fields hold; it does not test
        /// the connection first.
        /// </summary>
        public void OnSave_Click()
        {
            Settings.Instance.ConnectionString = BuildConnectionString();
        }

        /// <summary>
        /// The result holds only the fields that are set, e.g. server "srv", database "db" with the
        /// checkbox ticked gives "Data Source=srv;Initial Catalog=db;Integrated Security=True".
        /// </summary>
        private string BuildConnectionString()
        {
            var builder = new SqlConnectionStringBuilder();
            builder.DataSource = comboSqlServer.Text;
            builder.InitialCatalog = comboDatabase.Text;
            // IsChecked is nullable, so an indeterminate box counts as unchecked and user name and
            // password are used.
            if (checkAuthentication.IsChecked == true)
            {
                builder.IntegratedSecurity = true;
            }
            else
            {
                builder.UserID = txtUserName.Text;
                // The password is taken from the PasswordBox, not from the plain-text copy.
                builder.Password = pwdPassword.Password;
            }

            return builder.ConnectionString;
        }

        /// <summary>
        /// Returns true only when Open succeeds; any exception yields false, and the finally block
        /// still closes a connection that did open.
        /// </summary>
        private bool TestConnection(string connection)
        {
            SqlConnection cnn = null;
            try
            {
                cnn = new SqlConnection(connection);
                cnn.Open();
            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                if (cnn != null && cnn.State == ConnectionState.Open)
                    cnn.Close();
            }
            return true;
        }

        /// <summary>
        /// Runs off the UI thread, so it only produces data; the names are sorted with the default
        /// string comparer and handed over as an array in e.Result.
        /// </summary>
        private void bgSearchSqlServer_DoWork(object sender, DoWorkEventArgs e)
        {
            var sqlEnum = new SQLInfoEnumerator();
            e.Result = sqlEnum.EnumerateSQLServersDatabases().OrderBy(s => { return s; }).ToArray();
        }

        private void bgSearchSqlServer_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // After an error or a null result the list stays as it was, but the wait cursor is
            // still cleared and the dropdown still opens.
            if (e.Error == null && (string[])e.Result != null)
                comboSqlServer.ItemsSource = (string[])e.Result;
            Mouse.OverrideCursor = null;
            comboSqlServer.IsDropDownOpen = true;
        }

        #region UI Stuff

        /// <summary>
        /// Only the first click, while the list is empty, starts a search; marking the event
        /// handled keeps the empty dropdown closed until the completed handler opens it. Later
        /// clicks behave normally.
        /// </summary>
        private void comboSqlServer_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {

            if (comboSqlServer.Items.Count > 0)
                return;
            Mouse.OverrideCursor = Cursors.Wait;

            // A click during a running search only sets the wait cursor, because RunWorkerAsync
            // would throw on a busy worker.
            if (!bgSearchSqlServer.IsBusy)
                bgSearchSqlServer.RunWorkerAsync();
            e.Handled = true;
        }

        private void checkAuthentication_Click(object sender, RoutedEventArgs e)
        {
            borderLogin.IsEnabled = (!checkAuthentication.IsChecked).Value;
        }

        /// <summary>
        /// Press-and-hold reveal: while the button is down the plain-text box shows the current
        /// password in place of the PasswordBox.
        /// </summary>
        private void btnShowPW_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            txtPassword.Text = pwdPassword.Password;
            txtPassword.Visibility = Visibility.Visible;
            pwdPassword.Visibility = Visibility.Collapsed;
        }

        private void btnShowPW_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            txtPassword.Visibility = Visibility.Collapsed;
            pwdPassword.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Without a server name no connection is tried; otherwise the list and the typed name are
        /// cleared and refilled from the server on every opening.
        /// </summary>
        private void comboDatabase_DropDownOpened(object sender, EventArgs e)
        {

            if (String.IsNullOrWhiteSpace(comboSqlServer.Text))
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                return;
            }
            
            Mouse.OverrideCursor = Cursors.Wait;
            comboDatabase.Items.Clear();
            comboDatabase.Text = "";
            using (SqlConnection cnn = new SqlConnection(BuildConnectionString()))
            {
                DataTable dt;
                try
                {
                    cnn.Open();
                    // The "Databases" schema collection returns one row per database, with its
                    // name in the database_name column.
                    dt = cnn.GetSchema("Databases");
                }
                catch (Exception)
                {
                    // The wait cursor is reset before the message box so that the dialog does not
                    // appear with it.
                    Mouse.OverrideCursor = null;
                    MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
                    return;
                }
                cnn.Close();

                List<string> databases = new List<string>();
                foreach (DataRow row in dt.Rows)
                {
                    string databaseName = row["database_name"].ToString();
                    // The comparison is case-insensitive, so "MSDB" is dropped just like "msdb";
                    // every other name is kept.
                    if (databaseName.ToLower() != "master" && databaseName.ToLower() != "model" && databaseName.ToLower() != "msdb" && databaseName.ToLower() != "tempdb")
                        databases.Add(databaseName);
                }

                // String.Compare sorts culture-sensitively, e.g. "alpha" before "Beta".
                databases.Sort((s, t) => { return String.Compare(s, t); });

                databases.ForEach(str => { comboDatabase.Items.Add(str); });

                Mouse.OverrideCursor = null;
            }
        }

        private void btnCheck_Click(object sender, RoutedEventArgs e)
        {
            CheckConnection();
        }

        /// <summary>
        /// Tests the current field values without saving them; the result is shown as a localized
        /// message.
        /// </summary>
        public void CheckConnection()
        {
            var connection = BuildConnectionString();
            if (TestConnection(connection))
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionSuccess"));
            }
            else
            {
                MessageBox.Show(mainWindow.GetResourceString("MsgConnectionFail"));
            }
        }

        #endregion
    }
}
