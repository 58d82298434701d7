/*
 * Builds and tests connection strings for SQL Server, Oracle and MySQL from the inherited Server,
 * Database, Credentials and DataSource values. GetConnectionString picks a format from the
 * database-type combo text, and two commands expose building and testing to XAML bindings.
 * ServerConnect tests DataSource if it is set, or else a string built from the fields. It opens
 * and closes the connection with ODBC for MySQL entries and OLE DB for all others. On success it
 * stores the string, sets IsConnectionTested and raises DBSelected; any exception is shown in a
 * message box instead.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Simple.FileFunctions;

namespace Simple.ControlLibrary.DatabaseControl
{
    /// <summary>
    /// Interaction logic for DatabaseSql.xaml
    /// </summary>
    public partial class DatabaseSQL : DatabaseBase
    {
        /// <summary>
        /// GetConnectionString recognises only six type names, compared in lower case; selecting
        /// any other entry yields an empty string.
        /// </summary>
        public DatabaseSQL()
        {
            InitializeComponent();

            //--- populate the list with recognized database type (from resource file)
            DatabaseType = GetServerTypes();
        }

        /// <summary>
        /// List of database types to configure a connection on
        /// </summary>
        public static readonly DependencyProperty DatabaseTypeProperty = DependencyProperty.Register(
            "DatabaseType",
            typeof(List<string>),
            typeof(DatabaseSQL),
            new FrameworkPropertyMetadata(new List<string>()));
        
        /// <summary>
        /// List of database types to configure a connection on
        /// </summary>
        public List<string> DatabaseType
        {
            // WPF bindings and XAML call GetValue and SetValue directly, so logic added to this
            // wrapper would be skipped.
            get { return (List<string>)GetValue(DatabaseTypeProperty); }

            set { SetValue(DatabaseTypeProperty, value); }
        }

        /// <summary>
        /// Index selected in property DatabaseType
        /// </summary>
        public static readonly DependencyProperty DatabaseTypeSelectedIndexProperty = DependencyProperty.Register(
            "DatabaseTypeSelectedIndex",
            typeof(int),
            typeof(DatabaseSQL),
            new FrameworkPropertyMetadata(0));

        /// <summary>
        /// Index selected in property DatabaseType
        /// </summary>
        public int DatabaseTypeSelectedIndex
        {
            // The registered metadata makes the default 0, the first entry.
            get { return (int)GetValue(DatabaseTypeSelectedIndexProperty); }
            set { SetValue(DatabaseTypeSelectedIndexProperty, value); }
        }

        /// <summary>
        /// Database selected event call
        /// </summary>
        public event RoutedEventHandler DBSelected;

        public ICommand ServerConnectCommand
        {
            get
            {
                // Each read builds a new command whose CanExecute always returns true, so the
                // command is always enabled.
                return new SimpleCommand
                {
                    ExecuteDelegate = x => ServerConnect(),
                    CanExecuteDelegate = x => true
                };
            }
        }
        public void ServerConnect()
        {
            try
            {
                // A blank Server returns silently, with no message or change, even when DataSource
                // already holds a full connection string.
                if (Server.Trim().Length == 0) return;

                string connection = DataSource;

                using (new WaitCursor())
                {
                    bool isODBC_MySQL = false;
                    IDbConnection dbConnection = default(IDbConnection);

                    // A non-empty DataSource takes priority and is tested as is; the form fields
                    // are used only when it is empty.
                    if (connection.Length == 0)
                    {
                        connection = GetConnectionString();
                    }

                    // Contains is case-sensitive, so only type text containing exactly "MySQL"
                    // selects ODBC; every other type, unrecognised ones included, goes through OLE
                    // DB.
                    if (cboxDatabaseType.Text.Contains("MySQL"))
                    {
                        isODBC_MySQL = true;
                    }

                    using (new WaitCursor())
                    {
                        if (isODBC_MySQL)
                        {
                            // The using block opens and disposes the connection at once; reaching
                            // the next step means Open succeeded, and no connection stays open.
                            using (dbConnection = new OdbcConnection(connection))
                            {
                                dbConnection.Open();
                            }
                        }
                        else
                        {
                            using (dbConnection = new OleDbConnection(connection))
                            {
                                dbConnection.Open();
                            }
                        }
                    }
                }

                MessageBox.Show("Success", "Server Connection", MessageBoxButton.OK, MessageBoxImage.Information);

                // set the flag
                IsConnectionTested = true;
                // Storing the tested string means a string built from the fields becomes
                // DataSource, so later tests reuse it instead of rebuilding from the fields.
                DataSource = connection;

                // let calling program know a database was selected
                DBSelected?.Invoke(null, null);
            }
            catch (Exception ex)
            {
                // Errors from the connection constructors, Open or GetConnectionString end here,
                // before DataSource or IsConnectionTested are set.
                MessageBox.Show(ex.Message, "Error Connecting to Database", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void ButtonClear_Click(object sender, RoutedEventArgs e)
        {
            Server = string.Empty;
            Database = string.Empty;
            // With DataSource cleared, the next ServerConnect builds a fresh string from the
            // fields.
            DataSource = string.Empty;

            Credentials.Username = string.Empty;
            Credentials.Password = string.Empty;
        }

        public ICommand BuildConnectionStringCommand
        {
            get
            {
                return new SimpleCommand
                {
                    ExecuteDelegate = x => DataSource = GetConnectionString(),
                    CanExecuteDelegate = x => true
                };
            }
        }
        private string GetConnectionString()
        {
            string providerString = string.Empty;
            // Integrated security applies only when both username and password are empty; a
            // username with a blank password still sends Uid and Pwd.
            bool integratedSecurity = false;

            //--- if both fields are blank, assume integrated security
            if (Credentials.Username.Length == 0 && Credentials.Password.Length == 0)
            {
                integratedSecurity = true;
            }

            switch (cboxDatabaseType.Text.ToLower())
            {
                case "sql server (native client 10)":
                    if (integratedSecurity)
                    {
                        // For example, Server HOST1 and Database Sales give the ProviderSQLNative
                        // value followed by ;Server=HOST1;Database=Sales;Trusted_Connection=yes;.
                        providerString = string.Format(ProviderSQLNative + ";Server={0};Database={1};Trusted_Connection=yes;", Server, Database);
                    }
                    else
                    {
                        providerString = string.Format(ProviderSQLNative + ";Server={0};Database={1};Uid={2};Pwd={3};", Server, Database, Credentials.Username, Credentials.Password);
                    }
                    break;
                case "sql server (oledb)":
                    if (integratedSecurity)
                    {
                        providerString = string.Format(ProviderSQLOleDB + ";Server={0};Database={1};Trusted_Connection=yes;", Server, Database);
                    }
                    else
                    {
                        providerString = string.Format(ProviderSQLOleDB + ";Server={0};Database={1};Uid={2};Pwd={3};", Server, Database, Credentials.Username, Credentials.Password);
                    }
                    break;
                // Both Oracle formats put Server into Data Source and ignore the Database field.
                case "oracle (msdaora)":
                    if (integratedSecurity)
                    {
                        providerString = string.Format(ProviderORACLE + ";Data Source={0};Persist Security Info=False;Integrated Security=Yes;", Server);
                    }
                    else
                    {
                        providerString = string.Format(ProviderORACLE + ";Data Source={0};User Id={1};Password={2};", Server, Credentials.Username, Credentials.Password);
                    }
                    break;
                case "oracle (oraoledb)":
                    if (integratedSecurity)
                    {
                        providerString = string.Format(ProviderORAOLEDB + ";Data Source={0};OSAuthent=1;", Server);
                    }
                    else
                    {
                        providerString = string.Format(ProviderORAOLEDB + ";Data Source={0};User Id={1};Password={2};", Server, Credentials.Username, Credentials.Password);
                    }
                    break;
                // Neither MySQL entry checks integratedSecurity, so User and Password are always
                // sent, even when blank, and Option=3 is always appended.
                case "mysql (odbc 5.1)":
                    providerString = ProviderMYSQL51 + string.Format(";Server={0};Database={1};User={2};Password={3};Option=3", Server, Database, Credentials.Username, Credentials.Password);
                    break;
                case "mysql (odbc 3.5)":
                    providerString = ProviderMYSQL35 + string.Format(";Server={0};Database={1};User={2};Password={3};Option=3", Server, Database, Credentials.Username, Credentials.Password);
                    break;
            }

            // An unmatched type falls through the switch and returns the initial empty string.
            return providerString;
        }
    }
}
