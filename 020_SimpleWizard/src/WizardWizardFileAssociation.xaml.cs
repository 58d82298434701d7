/*
 * Defines the file association step. Its view model always reports valid, and its control builds
 * the instruction text around the OEM name read for SimpleView.
 */
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;



using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Wizard
{
    public class WizardFileAssociationVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardFileAssociationVM(UserSettings u)
            : base(u)
        {
        }

        public override string DisplayName
        {
            get
            {
                return "File Association"; ;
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

    public partial class WizardFileAssociation : UserControl
    {
        public WizardFileAssociation()
        {
            InitializeComponent();
            // The name is read once and inserted twice, so the default-viewer sentence and the
            // right-click-menu sentence name the same viewer.
            string strOEM=Simple.FileFunctions.Reg32.GetOEMName("SimpleView");
            Instructions.Text = "Select embedded PDF viewer or full application. Make " + strOEM + " the default viewer for TIFF or PDF files. Add a right-click menu to Windows Explorer to open folders with " + strOEM+ " or execute selected job files."; 
        }
    }
}
