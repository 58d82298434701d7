using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// View model for the Indexing &amp; File Naming step. It is the only step here whose validity
    /// depends on the job data.
    /// </summary>
    internal class WizardIndexingAndFileNamingVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardIndexingAndFileNamingVM(UserSettings u) : base(u) { IsCurrentStep = true; }

        /// <summary>
        /// The display name of this step.
        /// </summary>
        public override String DisplayName{ get { return "Indexing & File Naming"; }}

        /// <summary>
        /// Determines whether this step and all its data is valid.
        /// If all steps are valid then the Finish option is presented to the user.
        /// </summary>
        public override bool IsValid()
        {
            // This reads the shared settings through WizardReferences, not the object passed to
            // the constructor. An empty field list makes the step invalid, so at least one index
            // field is needed before Finish is offered.
            if (WizardReferences.UserSettingsRef.ConfigFile.Job.Index.FieldList.Count > 0)
            {
                return true;
            }
            else
                return false;
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }
    }
}
