using Microsoft.Win32;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace Simple.ControlLibrary.DatabaseControl
{
    /// <summary>
    /// Base of the database controls: the connection values their XAML binds to, the fields of the
    /// chosen table, the ODBC data source names, the server types and the provider strings that
    /// start a connection string of each server type.
    /// </summary>
    public class DatabaseBase : UserControl
    {
        public static readonly DependencyProperty DataSourceProperty = Register("DataSource");
        public static readonly DependencyProperty TableProperty = Register("Table");
        public static readonly DependencyProperty ServerProperty = Register("Server");
        public static readonly DependencyProperty DatabaseProperty = Register("Database");
        public static readonly DependencyProperty UsernameProperty = Register("Username");
        public static readonly DependencyProperty PasswordProperty = Register("Password");

        static DependencyProperty Register(string name)
        {
            return DependencyProperty.Register(name, typeof(string), typeof(DatabaseBase),
                new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        }

        public string DataSource { get { return (string)GetValue(DataSourceProperty); } set { SetValue(DataSourceProperty, value); } }
        public string Table { get { return (string)GetValue(TableProperty); } set { SetValue(TableProperty, value); } }
        public string Server { get { return (string)GetValue(ServerProperty); } set { SetValue(ServerProperty, value); } }
        public string Database { get { return (string)GetValue(DatabaseProperty); } set { SetValue(DatabaseProperty, value); } }
        public string Username { get { return (string)GetValue(UsernameProperty); } set { SetValue(UsernameProperty, value); } }
        public string Password { get { return (string)GetValue(PasswordProperty); } set { SetValue(PasswordProperty, value); } }

        public bool IsConnectionTested { get; set; }

        /// <summary>
        /// Column names of the selected table.
        /// </summary>
        public List<string> Fields { get; set; } = new List<string>();

        /// <summary>
        /// "Name | Type" entries of the selected table.
        /// </summary>
        public List<string> FieldsAndTypes { get; set; } = new List<string>();

        public string ProviderSQLNative { get { return "Provider=SQLNCLI10"; } }
        public string ProviderSQLOleDB { get { return "Provider=SQLOLEDB"; } }
        public string ProviderORACLE { get { return "Provider=MSDAORA"; } }
        public string ProviderORAOLEDB { get { return "Provider=OraOLEDB.Oracle"; } }
        public string ProviderMYSQL51 { get { return "Driver={MySQL ODBC 5.1 Driver}"; } }
        public string ProviderMYSQL35 { get { return "Driver={MySQL ODBC 3.51 Driver}"; } }

        /// <summary>
        /// The server types DatabaseSQL builds a connection string for.
        /// </summary>
        public List<string> GetServerTypes()
        {
            return new List<string> { "SQL Server (Native Client 10)", "SQL Server (OleDb)", "Oracle (MSDAORA)", "Oracle (OraOLEDB)", "MySQL (ODBC 5.1)", "MySQL (ODBC 3.5)" };
        }

        /// <summary>
        /// The user and system ODBC data source names, sorted.
        /// </summary>
        public List<string> GetDsns()
        {
            var dsns = new List<string>();
            foreach (var hive in new[] { Registry.CurrentUser, Registry.LocalMachine })
            {
                using (var key = hive.OpenSubKey(@"Software\ODBC\ODBC.INI\ODBC Data Sources"))
                {
                    if (key == null) continue;
                    foreach (var name in key.GetValueNames())
                    {
                        if (!dsns.Contains(name)) dsns.Add(name);
                    }
                }
            }
            dsns.Sort();
            return dsns;
        }
    }
}
