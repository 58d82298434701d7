using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// View model for the File Output step. It sets no condition on the data, so this step never
    /// keeps Finish hidden.
    /// </summary>
    internal class WizardFileOutputVM : WizardStepViewModelBase<UserSettings>
    {
        /// <summary>
        /// Every step view model sets IsCurrentStep on construction, as the other steps do.
        /// </summary>
        public WizardFileOutputVM(UserSettings u) : base(u) { IsCurrentStep = true; }

        /// <summary>
        /// The display name of this step.
        /// </summary>
        public override String DisplayName { get { return "File Output"; } }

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
