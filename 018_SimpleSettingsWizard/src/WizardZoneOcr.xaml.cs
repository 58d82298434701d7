/*
 * Code-behind for the OCR step view, which sets its instructions and lets the user choose the
 * job's space trim type in a SpaceTrimDialog.
 */
using Simple.ControlLibrary.Wizard.Models;
using System.Windows;
using System.Windows.Controls;


namespace Simple.Settings.Wizard
{
    public partial class WizardZoneOcr : UserControl
    {
        // Construct view
        public WizardZoneOcr()
        {
            InitializeComponent();

            this.Instructions.Text = "Enable full-page OCR and configure options for Zone OCR.";
        }

        private void SetTrim_Click(object sender, RoutedEventArgs e)
        {
            //open Dialog for trim selection
            SpaceTrimDialog spaceTrimDialog = new SpaceTrimDialog(WizardReferences.UserSettingsRef.ConfigFile.Job.Advanced.SpaceTrimType);
            // The dialog is owned by this control's window, centred on it and given the same icon.
            spaceTrimDialog.Owner = Window.GetWindow(this);
            spaceTrimDialog.Icon = Window.GetWindow(this).Icon;
            spaceTrimDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner;

            // The value is written back only on a true dialog result; cancelling keeps the
            // previous trim type.
            if (spaceTrimDialog.ShowDialog() == true)
            {
                WizardReferences.UserSettingsRef.ConfigFile.Job.Advanced.SpaceTrimType = spaceTrimDialog.TrimValue;
            }
        }
    }
}
