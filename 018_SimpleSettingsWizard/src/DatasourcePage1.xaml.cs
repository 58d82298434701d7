/*
 * Sets the instruction text on the source-type page, the first wizard step.
 */
using Simple.ControlLibrary.Wizard.Models;
using Simple.FileFunctions;
using System.Windows.Controls;

namespace Simple.Settings.Wizard;

/// <summary>
/// Interaction logic for DatasourcePage1.xaml
/// </summary>
public partial class DatasourcePage1 : UserControl
{
    #region Constructors

    public DatasourcePage1()
    {
        InitializeComponent();

        var asm = Reg32.GetOEMName("JalnoNix");
        var sb = new System.Text.StringBuilder();

        // AppendLine leaves a line break after the sentence in the displayed text.
        sb.AppendLine("Select the type of database you want to connect to. For SQL Server, Oracle or MySQL select 'SQL Database' or use ODBC for other database types.");

        this.Instructions.Text = sb.ToString();
    }

    #endregion Constructors
}
