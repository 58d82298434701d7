/*
 * A wizard page for choosing an ODBC data source or file DSN and then a table; DatasourceDsnVM,
 * its step, is valid once BusinessObject.Source holds non-whitespace text.
 */
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard;

public partial class DatasourceDsn : UserControl
{
    public DatasourceDsn()
    {
        InitializeComponent();
        Instructions.Text = "Select an ODBC data source name or a file DSN (.dsn), then the table.";
    }

    private void dsnControl_DBSelected(object sender, RoutedEventArgs e)
    {
        // Clears the old table name before reloading the tables of the newly chosen source.
        tableControl.Table = string.Empty;
        tableControl.LoadDsnDatabase(dsnControl.DataSource, WizardReferences.GetActiveTables());
    }
}

internal class DatasourceDsnVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<DatasourceSettings>
{
    public DatasourceDsnVM(DatasourceSettings u) : base(u) { IsCurrentStep = true; }
    public override string DisplayName => "ODBC Data Source";
    public override bool IsValid() { return BusinessObject.Source.Trim().Length > 0; }
}
