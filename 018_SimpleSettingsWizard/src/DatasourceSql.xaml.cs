/*
 * Shows the SQL connection page and, when the load button is clicked, fills the table control with
 * tables read from the entered data source.
 */
using Simple.ControlLibrary.DatabaseControl;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard;

/// <summary>
/// Interaction logic for DatasourceSql.xaml
/// </summary>
public partial class DatasourceSql : UserControl
{
    #region Constructors

    public DatasourceSql()
    {
        InitializeComponent();

        Instructions.Text = "Enter the server name and database name. If using integrated Windows authentication, leave the user and password blank. You can also enter an OleDB connection string directly.";
    }

	#endregion Constructors

	private void cmdLoadSQL_Click(object sender, RoutedEventArgs e)
	{
		// A blank or whitespace-only data source skips loading entirely.
		if (this.sqlControl.DataSource.Trim().Length == 0)
			return;

		// Empty collections are set before loading so fields from a previously loaded database do
		// not remain.
		this.tableControl.TableFields = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<string>>();
		this.tableControl.Fields = new System.Collections.Generic.List<string>();
		this.tableControl.LoadSqlDatabase(this.sqlControl.DataSource,
			WizardReferences.GetActiveTables(),
			WizardReferences.UserSettingsRef.ConfigFile.Job.Database.DataTable);
		// After loading, the table and selected index are cleared so no earlier table stays
		// chosen.
		this.tableControl.Table = string.Empty;
		this.tableControl.TableSelectedIndex = -1;
	}
}
