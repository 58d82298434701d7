using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// View model for the PDF Processing step. It always reports valid, so it never keeps Finish
    /// hidden.
    /// </summary>
    internal class WizardPdfImportVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardPdfImportVM(UserSettings u) : base(u) { IsCurrentStep = true; }

        /// <summary>
        /// The display name of this step.
        /// </summary>
        public override String DisplayName{ get { return "PDF Processing"; }}

        /// <summary>
        /// Determines whether this step and all its data is valid.
        /// If all steps are valid then the Finish option is presented to the user.
        /// </summary>
        public override bool IsValid()
        {
            return true;
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }
    }
}
