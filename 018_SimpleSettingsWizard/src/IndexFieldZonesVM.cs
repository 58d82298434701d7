/*
 * Wizard step view model for zones over IndexFieldSettings. It is marked as current on
 * construction, titled "Zones", and always valid.
 */
using Simple.ControlLibrary.Wizard.Models;
namespace Simple.Settings.Wizard
{
    internal class IndexFieldZonesVM : WizardStepViewModelBase<IndexFieldSettings>
    {
        public IndexFieldZonesVM(IndexFieldSettings u) : base(u) { IsCurrentStep = true; }
        public override string DisplayName => "Zones";
        public override bool IsValid() { return true; }
        protected override void OnPropertyChanged(string propertyName) { base.OnPropertyChanged(propertyName); }
    }
}
