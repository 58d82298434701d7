/*
 * Defines the default data folders step. WizardFoldersVM gives its title and always returns true
 * from IsValid, so the wizard can move past it without checks. WizardFolders sets the instruction
 * text once InitializeComponent has built the controls.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Xml.XPath;
using System.Xml.Serialization;


using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Wizard
{
    public class WizardFoldersVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardFoldersVM(UserSettings u)
            : base(u)
        {
        }

        public override string DisplayName
        {
            get
            {
                return "Default Data Folders"; ;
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

    public partial class WizardFolders : UserControl
    {
        public WizardFolders()
        {
            InitializeComponent();
            Instructions.Text = "Default folders for importing, exporting, data exports, backups and processing." ;
        }
    }
}
