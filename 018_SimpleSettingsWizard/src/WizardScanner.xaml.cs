/*
 * Code-behind for the scanner step view, which loads its XAML and sets the instruction text about
 * TWAIN and ISIS scanning modes.
 */
using Simple.ControlLibrary.Wizard.Models;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for WizardScanner.xaml
    /// </summary>
    public partial class WizardScanner : UserControl
    {
        public WizardScanner()
        {
            this.InitializeComponent();
            this.Instructions.Text = "Select TWAIN or ISIS scanning mode. Use the 'Scan' menu to configure scanner settings during processing. ISIS scanner settings are saved to job file.";
        }
    }
}
