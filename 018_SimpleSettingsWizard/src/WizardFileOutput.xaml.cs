/*
 * Shows the output-folder page's instructions, naming whatever Reg32.GetOEMName returns as the
 * program that creates the subfolders and file names.
 */
using System.Windows;
using System.Windows.Controls;
using Simple.ControlLibrary;
using Simple.FileFunctions;
namespace Simple.Settings.Wizard
{
    public partial class WizardFileOutput : UserControl
    {
        public WizardFileOutput()
        {
            InitializeComponent();

            string OemName = Reg32.GetOEMName("JalnoNix");

            Instructions.Text = "Select a folder to save processed files. " + OemName + " will automatically create subfolders and name files based on your index settings.";
        }
    }
}
