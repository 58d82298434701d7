/*
 * Lets the user pick an ODBC data source, either by browsing for a .dsn file or by choosing a name
 * from a combo box that is filled when the control is built, and can open the system ODBC
 * administrator. A chosen file is stored in the inherited DataSource property, Table is cleared
 * and DBSelected is raised. A combo selection is stored and raised only when DBSelected has a
 * subscriber.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using Simple.FileFunctions;
using static Simple.FileFunctions.Folders;

namespace Simple.ControlLibrary.DatabaseControl
{
    /// <summary>
    /// Interaction logic for DatabaseDSN.xaml
    /// </summary>
    public partial class DatabaseDSN : DatabaseBase
    {
        public DatabaseDSN()
        {
            InitializeComponent();

            // populate list of existing DSNs
            cboxDsn.ItemsSource = GetDsns();
        }

        public event RoutedEventHandler DBSelected;

        private void Browse_Click(object sender, RoutedEventArgs e)
        {
            string startPath = string.Empty;

            // A blank or whitespace-only DataSource starts the dialog in Program Files; otherwise
            // the trimmed current value is passed as the start path.
            if (DataSource.Trim().Length == 0)
            {
                startPath = GetDefaultFolder(DefaultFolders.ProgramFiles);
            }
            else
            {
                startPath = DataSource.Trim();
            }

            var file = Dialogs.OpenDialog(startPath, "DSN files|*.dsn|All files (*.*)|*.*", "");

            // File.Exists is false for null or empty strings, so nothing changes and no event
            // fires unless the dialog returns an existing file.
            if (File.Exists(file))
            {
                DataSource = file;

                // This drops any table chosen against the previous source.
                Table = string.Empty;

                // let calling program know a database was selected
                if (DBSelected != null)
                    DBSelected(sender, e);
            }
        }
        private void ODBC_Click(object sender, RoutedEventArgs e)
        {
            var systemFolder = GetSpecialFolder(SpecialFolders.System);

            // The administrator dialog is shown only when odbcad32.exe is in the system folder;
            // otherwise the click does nothing.
            if (File.Exists(Path.Combine(systemFolder, @"odbcad32.exe")))
            {
                ODBC.ShowDataSourceDialog();
            }
        }

        /// <summary>
        /// User specified a DSN
        /// </summary>
        private void cboxDsn_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            string dsnName = string.Empty;

            // is this call from the restore sequence?
            if (e.AddedItems.Count > 0)
            {
                // AddedItems holds the newly selected entry; with none, the combo's typed Text is
                // used instead.
                dsnName = e.AddedItems[0] as string;
            }
            else
            {
                dsnName = cboxDsn.Text;
            }

            // The name is stored only when a handler is attached and the name is not empty.
            if (DBSelected != null && dsnName.Length > 0)
            {
                DataSource = dsnName;

                // let calling program know a DSN was specified
                DBSelected(sender, e);
            }
        }
    }
}
