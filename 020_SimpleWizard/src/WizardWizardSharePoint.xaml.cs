/*
 * Defines the SharePoint integration step. WizardSharePointVM titles it and reports valid only
 * while the shared UserSettings is neither downloading nor installing, which keeps the user on
 * this step until that work ends. WizardSharePoint sets its instruction text.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

using Simple.ControlLibrary.Wizard.Models;
using Simple.FileFunctions;


namespace Simple.Wizard
{
    public class WizardSharePointVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardSharePointVM(UserSettings u)
            : base(u)
        {
        }

        public override string DisplayName
        {
            get
            {
                return "SharePoint Integration"; ;
            }
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }

        public override bool IsValid()
        {
            // Both flags live on the shared UserSettings, so any download or install it reports
            // blocks this step, not only one started from here.
            return !BusinessObject.IsDownloading && !BusinessObject.IsInstalling;
        }
    }

    public partial class WizardSharePoint : UserControl
    {
        public WizardSharePoint()
        {
            InitializeComponent();
            Reg32.GetOEMName("JalnoNix");
            Instructions.Text = "SharePoint Client Components are required to enable SharePoint integration. Please select your version of SharePoint to install the appropriate client.";
        }
    }
}
