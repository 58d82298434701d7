/*
 * Provides the final wizard page. Its Save As button calls SaveConfigFile on the shared settings,
 * passing their current ConfigFilePath and true. The view model is always valid and re-raises
 * every settings change as its own.
 */
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    public partial class WizardComplete : UserControl
    {
        public WizardComplete()
        {
            InitializeComponent();
            Instructions.Text = "Job configuration is complete! Click 'Save As...' to save settings to a new file or 'Finish' to overwrite the current file.";
        }

        private void SaveAs_Click(object sender, RoutedEventArgs e)
        {
            WizardReferences.UserSettingsRef.SaveConfigFile(WizardReferences.UserSettingsRef.ConfigFilePath, true);
        }
    }

    internal class WizardCompleteVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<UserSettings>
    {
        public WizardCompleteVM(UserSettings u) : base(u)
        {
            this.IsCurrentStep = true;
            // Forwarding the settings object's PropertyChanged through this view model lets
            // bindings on this page refresh whenever the settings raise a change.
            u.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(UserPropertyChanged);
        }

        public override string DisplayName
        {
            get { return "Complete & Save Settings"; }
        }

        public override bool IsValid()
        {
            return true;
        }

        protected void UserPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // The property name passes through unchanged, so a binding to that same name on this
            // view model is notified.
            base.OnPropertyChanged(e.PropertyName);
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }
    }
}
