/*
 * Code-behind for the PDF import step view, which only loads its XAML-defined content.
 */
using Simple.ControlLibrary.Wizard.Models;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for WizardPdfImport.xaml
    /// </summary>
    public partial class WizardPdfImport : UserControl
    {
        public WizardPdfImport()
        {
            this.InitializeComponent();
        }
    }
}
