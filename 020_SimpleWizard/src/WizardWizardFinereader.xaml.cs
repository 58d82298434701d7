using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Wizard
{
    /// <summary>
    /// View model for the optional FineReader step. Like the SharePoint step, it holds the wizard
    /// while a download or install runs.
    /// </summary>
    public class WizardFinereaderVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardFinereaderVM(UserSettings u)
            : base(u)
        {
        }

        public override string DisplayName
        {
            get { return "FineReader OCR"; }
        }

        public override bool IsValid()
        {
            return !BusinessObject.IsDownloading && !BusinessObject.IsInstalling;
        }
    }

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
