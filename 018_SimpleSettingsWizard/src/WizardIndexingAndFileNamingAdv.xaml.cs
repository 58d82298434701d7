/*
 * Lets the user pick the database that autofill matches index values in. The view's click handler
 * shows the source dialog and, unless it is cancelled, passes the chosen source and table to the
 * view model, which stores them in the job's autofill settings.
 */
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    public partial class WizardIndexingAndFileNamingAdv : UserControl
    {
        public WizardIndexingAndFileNamingAdv()
        {
            InitializeComponent();
            Instructions.Text = "Select the database that autofill matches index values in, and how dictionary matching splits and limits OCR text.";
        }

        private void SelectSource_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new DatasourceMainWindow(true) { Owner = Window.GetWindow(this) };
            dlg.ShowDialog();
            if (!dlg.IsCancelled)
                ((WizardIndexingAndFileNamingVMAdv)DataContext).SetMatchSource(dlg.Source, dlg.Table);
        }
    }

    /// <summary>
    /// View model for the Advanced Indexing step: the autofill data source and the dictionary
    /// matching options.
    /// </summary>
    internal class WizardIndexingAndFileNamingVMAdv : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<UserSettings>
    {
        public WizardIndexingAndFileNamingVMAdv(UserSettings u) : base(u) { IsCurrentStep = true; }
        public override string DisplayName => "Advanced Indexing";
        public override bool IsValid() { return true; }

        public void SetMatchSource(string source, string table)
        {
            BusinessObject.ConfigFile.Job.Autofill.MatchSource = source;
            BusinessObject.ConfigFile.Job.Autofill.MatchTable = table;
            // The cached autofill lookup belongs to the old source, so it is dropped, and the
            // change raised for BusinessObject makes bindings reread the new source and table.
            WizardReferences.AutofillDatasource = null;
            OnPropertyChanged("BusinessObject");
        }
    }
}
