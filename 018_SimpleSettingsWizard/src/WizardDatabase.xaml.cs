/*
 * Lets the user pick the job's database source and table in a dialog and keeps the step's field
 * mapping in line with that table. The view's click handler passes the dialog's choice to the view
 * model, which writes it into the job settings and drops the cached column lists. When the step
 * stops being current, the view model refills FieldMapping from that cache for the job's table.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    public partial class WizardDatabase : UserControl
    {
        public WizardDatabase()
        {
            InitializeComponent();
            Instructions.Text = "Select the database that index fields look up, edit and filter their values in.";
        }

        private void SelectSource_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new DatasourceMainWindow { Owner = Window.GetWindow(this) };
            dlg.ShowDialog();
            // A cancelled dialog leaves the job's source and table as they were; the cast assumes
            // the view's DataContext is this step's view model.
            if (!dlg.IsCancelled)
                ((WizardDatabaseVM)DataContext).SetDataSource(dlg.Source, dlg.Table);
        }
    }

    /// <summary>
    /// View model for the Database step: the job's data source and table, and the field mapping the
    /// index fields choose their database field from.
    /// </summary>
    internal class WizardDatabaseVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<UserSettings>
    {
        public WizardDatabaseVM(UserSettings u) : base(u) { IsCurrentStep = true; }
        public override string DisplayName => "Database";
        public override bool IsValid() { return true; }

        public void SetDataSource(string source, string table)
        {
            BusinessObject.ConfigFile.Job.Database.DataSource = source;
            BusinessObject.ConfigFile.Job.Database.DataTable = table;
            // The cached table-to-columns lookup belongs to the old source, so it is dropped;
            // until it is set again, leaving the step gives an empty FieldMapping.
            WizardReferences.FieldMappingsDatasource = null;
            OnPropertyChanged("BusinessObject");
        }

        /// <summary>
        /// Leaving the step fills FieldMapping with the columns of the job's table.
        /// </summary>
        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
            if (propertyName == "IsCurrentStep" && !IsCurrentStep)
            {
                BusinessObject.FieldMapping.Clear();
                List<string> fields = null;
                var tables = WizardReferences.FieldMappingsDatasource;
                // Only the text before the first '|' is kept, trimmed, so "CustNo | int" gives
                // "CustNo"; the mapping is cleared first, so an unknown table or no cache leaves
                // it empty.
                if (tables != null && tables.TryGetValue(BusinessObject.ConfigFile.Job.Database.DataTable, out fields))
                    foreach (string field in fields)
                        BusinessObject.FieldMapping.Add(field.Split('|')[0].Trim());
            }
        }
    }
}
