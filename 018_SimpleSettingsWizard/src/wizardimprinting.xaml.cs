/*
 * User control for the imprinting step. After loading its XAML, it sets the Instructions text to a
 * fixed description of the imprinting options.
 */
using System.CodeDom.Compiler;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for WizardImprinting.xaml
    /// </summary>
    public partial class WizardImprinting : UserControl
    {
        public WizardImprinting()
        {
            InitializeComponent();
            Instructions.Text = "Sequential imprinting, bates stamping and watermarking options.";
        }
    }
}
