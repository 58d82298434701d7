using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    public partial class WizardImageEnhancement : UserControl
    {
        public WizardImageEnhancement()
        {
            InitializeComponent();
            Instructions.Text = "Image enhancement options for scanned and imported pages.";
        }
    }

    /// <summary>
    /// View model for the Image Enhancement step; the job holds no enhancement values, so it is
    /// always valid.
    /// </summary>
    internal class WizardImageEnhancementVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<UserSettings>
    {
        public WizardImageEnhancementVM(UserSettings u) : base(u) { IsCurrentStep = true; }
        public override string DisplayName => "Image Enhancement";
        public override bool IsValid() { return true; }
    }
}
