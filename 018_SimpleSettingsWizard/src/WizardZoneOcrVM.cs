using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// View model for the OCR step. It always reports valid.
    /// </summary>
    internal class WizardZoneOcrVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardZoneOcrVM(UserSettings u) : base(u) { IsCurrentStep = true; }

        /// <summary>
        /// The display name of this step.
        /// </summary>
        public override String DisplayName { get { return "OCR"; } }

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
