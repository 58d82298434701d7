/*
 * Code-behind for the license activation control; it only sets the instruction text after the
 * markup loads.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Simple.Wizard
{
    public partial class WizardRegister : UserControl
    {
        public WizardRegister()
        {
            InitializeComponent();
            Instructions.Text = "If you have purchased serial numbers you may activate them here. Click to display the activation window for each application."; 
        }

    }
}
