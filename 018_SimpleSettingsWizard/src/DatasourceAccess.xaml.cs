/*
 * A wizard page for choosing an Access database file and then one of its tables;
 * DatasourceAccessVM, its step model, counts as valid once BusinessObject.Source holds
 * non-whitespace text.
 */
using Simple.ControlLibrary;
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard;

public partial class DatasourceAccess : UserControl
{
    public DatasourceAccess()
    {
        InitializeComponent();
        Instructions.Text = "Select the Access database file (.mdb or .accdb), then the table.";
    }

    private void Browse_Click(object sender, RoutedEventArgs e)
    {
        string file = Dialogs.OpenDialog(txtSource.Text, "Access databases|*.mdb;*.accdb|All files (*.*)|*.*", ".mdb");
        // An empty result leaves the current path and table untouched.
        if (file.Length == 0)
            return;
        txtSource.Text = file;
        // The old table name is cleared before the new file's tables load.
        tableControl.Table = string.Empty;
        tableControl.LoadAccessDatabase(file);
    }
}

internal class DatasourceAccessVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<DatasourceSettings>
{
    public DatasourceAccessVM(DatasourceSettings u) : base(u) { IsCurrentStep = true; }
    public override string DisplayName => "Access Database";
    public override bool IsValid() { return BusinessObject.Source.Trim().Length > 0; }
}
