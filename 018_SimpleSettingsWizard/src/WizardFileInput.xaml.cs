/*
 * Provides the input-folder page. Browse opens a folder picker seeded from the combo box text and
 * writes the chosen folder back, and the view model always reports valid.
 */
using System.Windows;
using System.Windows.Controls;
using System.IO;
using Simple.ControlLibrary;
using Simple.FileFunctions;
namespace Simple.Settings.Wizard
{   
    public partial class WizardFileInput : UserControl
    {
        public WizardFileInput()
        {
            InitializeComponent();
            Instructions.Text = "Select the folder that contains the files you want to process and set import properties.";
        }

        private void Browse_Click(object sender, RoutedEventArgs e)
        {
            var settings = WizardReferences.UserSettingsRef;
            // The combo text may hold default-folder keywords. They are expanded against the
            // config file path before seeding the picker, and inserted back into the chosen path
            // afterwards, so the stored value stays in keyword form.
            string folder = Dialogs.BrowseFolder(Folders.ReplaceDefaultSpecialFolders(combo.Text, settings.ConfigFilePath), "Select the input folder");
            // If the returned path is not an existing directory, the combo box keeps its text.
            if (Directory.Exists(folder))
                combo.Text = Folders.InsertKeywordsForDefaultFolders(folder, settings.ConfigFilePath);
        }
    }

    internal class WizardFileInputVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<UserSettings>
    {          
        public WizardFileInputVM(UserSettings u) : base(u)
        {
            this.IsCurrentStep = true;
        }

        public override string DisplayName
        {
            get { return "File Input"; }
        }

        public override bool IsValid()
        {
            return true;
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }
    }
}
