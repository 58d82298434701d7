/*
 * Wizard step view model for dictionary matching over IndexFieldSettings. It is marked as the
 * current step on construction, has a fixed display name and always reports itself valid.
 */
using Simple.ControlLibrary.Wizard.Models;
using System.Collections.Generic;

namespace Simple.Settings.Wizard
{
    internal class IndexFieldDictVM : WizardStepViewModelBase<IndexFieldSettings>
    {
        public IndexFieldDictVM(IndexFieldSettings i) : base(i) { IsCurrentStep = true; }
        public override string DisplayName => "Dictionary Matching";
        public override bool IsValid() { return true; }
        protected override void OnPropertyChanged(string propertyName) { base.OnPropertyChanged(propertyName); }
    }
}
