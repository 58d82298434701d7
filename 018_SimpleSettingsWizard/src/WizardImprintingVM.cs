/*
 * Wizard step view model for imprinting, built over UserSettings rather than IndexFieldSettings.
 * It is marked current on construction, titled "Imprinting", and always valid.
 */
using System.ComponentModel;
using Simple.ControlLibrary.Wizard.Models;


namespace Simple.Settings.Wizard
{
    internal class WizardImprintingVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardImprintingVM(UserSettings u) : base(u) { IsCurrentStep = true; }
        public override string DisplayName => "Imprinting";
        public override bool IsValid() { return true; }
        protected override void OnPropertyChanged(string propertyName) { base.OnPropertyChanged(propertyName); }
    }
}
