using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Simple.Wizard
{
    public partial class WizardFinereader : UserControl
    {
        public WizardFinereader()
        {
            InitializeComponent();
            // Set in code, so this replaces any text given in the XAML.
            Instructions.Text = "(OPTIONAL) Download the FineReader OCR Engine if you need to read text from images or convert them to searchable PDF. An OCR or Full license is required after the trial period."; ;
        }

    }
}
