using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    public partial class WizardIndexingFileNaming : UserControl
    {
        public WizardIndexingFileNaming()
        {
            InitializeComponent();
            // The text is set after InitializeComponent because the named TextBlock exists only
            // once the XAML is loaded.
            this.Instructions.Text = "Index fields are used to label documents. Select the 'Folder' & 'Filename' boxes to organize & name output files using field types. Preview output file names below.";
        }
    }
}
