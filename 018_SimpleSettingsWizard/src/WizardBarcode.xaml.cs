/*
 * Shows the barcode-type page. When its combo box loses focus, it stores the selection into the
 * job's barcode settings and may warn once about the Unknown type. Its view model never blocks
 * navigation.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Simple.Settings;
using Simple.Settings.Scan;

namespace Simple.Settings.Wizard
{
    public partial class WizardBarcode : UserControl
    {
        /// <summary>
        /// Latches after the first warning, so the message box appears at most once per control
        /// instance.
        /// </summary>
        bool _UnknownWarning = false;
        public WizardBarcode()
        {
            InitializeComponent();
            Instructions.Text = "Indicate the type(s) of barcode that will be used for indexing.";
        }

        public void UnknownWarning()
        {
            if (_UnknownWarning == false)
            { 
                // Warns only for the Dtk or Morovia engines, and only when the stored BarcodeType
                // contains "Unknown".
                if(WizardReferences.UserSettingsRef.ConfigFile.Job.Barcode.BarcodeEngine == (int)BarcodeEngine.Dtk || WizardReferences.UserSettingsRef.ConfigFile.Job.Barcode.BarcodeEngine == (int)BarcodeEngine.Morovia)
                {
                    if(WizardReferences.UserSettingsRef.ConfigFile.Job.Barcode.BarcodeType.Contains("Unknown"))
                    {
                        _UnknownWarning = true;
                        ControlLibrary.Dialogs.MsgBox("Using the Unknown barcode type with DTK is very slow. Please select one or more specific types from the list. Use the Test Barcodes function from the Process menu to find the barcode type.", "", false);
                        
                    }
                }
            }
        }

        private void ComboBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // The setting is written before UnknownWarning runs, because that check reads the
            // stored value rather than the combo box.
            WizardReferences.UserSettingsRef.ConfigFile.Job.Barcode.BarcodeType = WizardReferences.UserSettingsRef.BarcodeGetSelected();
            UnknownWarning();
        }
    }

    internal class WizardBarcodeVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<UserSettings>
    {
        public WizardBarcodeVM(UserSettings u) : base(u)
        {
            this.IsCurrentStep = true;
        }

        public override string DisplayName
        {
            get { return "Barcode Recognition"; }
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }

        /// <summary>
        /// Any barcode selection, including none, lets the wizard move on.
        /// </summary>
        public override bool IsValid()
        {
            return true;
        }
    }
}
