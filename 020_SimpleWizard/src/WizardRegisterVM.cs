/*
 * View model for the license activation step. On its first validity check it asks the shared
 * UserSettings for the license state of each installed product and stores the results there for
 * the rest of the wizard.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;


using Simple.ControlLibrary.Wizard.Models;


namespace Simple.Wizard
{
    public class WizardRegisterVM : WizardStepViewModelBase<UserSettings>
    {
        /// <summary>
        /// Guards the checks so they run once per view model, however often the wizard calls
        /// IsValid.
        /// </summary>
        private bool _LicenseChecked;
        public WizardRegisterVM(UserSettings u)
            : base(u)
        {
        }

        public override string DisplayName
        {
            get
            {
                return "License Activation"; ;
            }
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }

        /// <summary>
        /// Always returns true, so activation never blocks moving on. Each product is checked only
        /// when its installed flag is set; otherwise its activated flag keeps its earlier value.
        /// The wait cursor covers the checks and is set back to the arrow afterwards.
        /// </summary>
        public override bool IsValid()
        {
            if (!_LicenseChecked)
            {
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
              
                if (BusinessObject.SSIstalled) BusinessObject.SSActivated = this.BusinessObject.IsLicenseActive(SimpleRegister.SimpleProgram.SimpleSend, false);
                if (BusinessObject.SEInstalled) BusinessObject.SEActivated = this.BusinessObject.IsLicenseActive(SimpleRegister.SimpleProgram.SimpleExport, false);
                if (BusinessObject.SIIstalled) BusinessObject.SIActivated = this.BusinessObject.IsLicenseActive(SimpleRegister.SimpleProgram.JalnoNix, false);
                if (BusinessObject.SVIstalled) BusinessObject.SVActivated = this.BusinessObject.IsLicenseActive(SimpleRegister.SimpleProgram.SimpleView, false);
                if (BusinessObject.SCSIstalled) BusinessObject.SCSActivated = this.BusinessObject.IsLicenseActive(SimpleRegister.SimpleProgram.SimpleCoversheet, false);
                if (BusinessObject.SQBIstalled) BusinessObject.SQBActivated = this.BusinessObject.IsLicenseActive(SimpleRegister.SimpleProgram.SimpleQB, false);
                _LicenseChecked = true;
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow;
            }
            return true;
        }
    }
}
