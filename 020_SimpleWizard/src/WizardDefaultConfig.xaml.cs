/*
 * Defines the wizard step for choosing the default job folder. WizardDefaultConfigVM titles the
 * step and always reports valid, so it never holds the wizard back. The WizardDefaultConfig
 * control fills its Instructions text in code after the markup loads.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;


using Simple.ControlLibrary.Wizard.Models;


namespace Simple.Wizard
{
    public class WizardDefaultConfigVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardDefaultConfigVM(UserSettings u)
            : base(u)
        {
        }

        public override string DisplayName
        {
            get
            {
                return "Default Job Folder"; ;
            }
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }

        public override bool IsValid()
        {
            return true;
        }
    }

    public partial class WizardDefaultConfig : UserControl
    {
        public WizardDefaultConfig()
        {
            InitializeComponent();
            // Set after InitializeComponent, because Instructions is created by the markup and is
            // null before it runs.
            Instructions.Text = "Select a folder that will be the default location for storing configuration files and images. This can be a folder on this computer or a network share.\r\n\r\nThe Sample Jobs show several typical processing workflows and are the best way for new users to get started."; ;
        }

    }
}
