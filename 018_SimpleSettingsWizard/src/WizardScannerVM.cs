using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Windows.Controls;


namespace Simple.Settings.Wizard
{
    /// <summary>
    /// View model for the Scanner Settings step. The Folder route skips this step, and it always
    /// reports valid.
    /// </summary>
    internal class WizardScannerVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardScannerVM(UserSettings u) : base(u) { IsCurrentStep = true; }

        /// <summary>
        /// The display name of this step.
        /// </summary>
        public override String DisplayName{ get { return "Scanner Settings"; }}

        /// <summary>
        /// Determines whether this step and all its data is valid.
        /// If all steps are valid then the Finish option is presented to the user.
        /// </summary>
        public override bool IsValid() { return true; }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }
    }
}
