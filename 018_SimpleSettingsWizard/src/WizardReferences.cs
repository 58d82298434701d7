/*
 * Holds the current UserSettings in a static field and lazily loads three table-to-fields maps
 * from the job's database settings for the wizard pages to share. Each map is built by
 * LoadDataSource, which picks an Access, SQL-provider or DSN loader from the data source text and
 * returns null after showing a message when nothing could be read. UserSettingsRef must be
 * assigned before any map, LoadDataSource or GetActiveTables is used, since all of them read it.
 */
using System;
using System.Collections.Generic;
using Simple.ControlLibrary.DatabaseControl;
using Simple.ControlLibrary;
using Simple.FileFunctions;

namespace Simple.Settings.Wizard
{
    public static class WizardReferences
    {
        /// <summary>
        /// Set by the wizard's host; read by every page and by the members below.
        /// </summary>
        public static UserSettings UserSettingsRef;

        private static Dictionary<string, List<string>> _AutofillDatasource = null;
        /// <summary>
        /// Get the source mappings for the Autofill, ListBox, and ComboBox database fields.
        /// </summary>
        public static Dictionary<string, List<string>> AutofillDatasource
        {
            get
            {
                if (_AutofillDatasource == null)
                    _AutofillDatasource = LoadDataSource(UserSettingsRef.ConfigFile.Job.Autofill.MatchSource,
                        selectedTable: UserSettingsRef.ConfigFile.Job.Autofill.MatchTable);
                return _AutofillDatasource;
            }
            set
            {
                _AutofillDatasource = value;
            }
        }

        private static Dictionary<string, List<string>> _FieldMappingsDatasource = null;
        /// <summary>
        /// Get the source mappings for the database index fields.
        /// </summary>
        public static Dictionary<string, List<string>> FieldMappingsDatasource
        {
            get
            {
                // When DatabaseMode is 0 nothing is loaded and the property returns null.
                if (_FieldMappingsDatasource == null && UserSettingsRef.ConfigFile.Job.Database.DatabaseMode != 0)
                    _FieldMappingsDatasource = LoadDataSource(UserSettingsRef.ConfigFile.Job.Database.DataSource,
                        selectedTable: UserSettingsRef.ConfigFile.Job.Database.DataTable);
                return _FieldMappingsDatasource;
            }
            set
            {
                _FieldMappingsDatasource = value;
            }
        }

        private static Dictionary<string, List<string>> _BatchMappingsDatasource = null;
        /// <summary>
        /// Get the source mappings for the batch status database fields.
        /// </summary>
        public static Dictionary<string, List<string>> BatchMappingsDatasource
        {
            get
            {
                if (_BatchMappingsDatasource == null)
                    _BatchMappingsDatasource = LoadDataSource(UserSettingsRef.ConfigFile.Job.Database.DataSource,
                        selectedTable: UserSettingsRef.ConfigFile.Job.Log.BatchLogTable);
                return _BatchMappingsDatasource;
            }
            set
            {
                _BatchMappingsDatasource = value;
            }
        }

        /// <summary>
        /// Returns a map from table name to field names, or null when dataSource is empty or the
        /// connection gives no fields. A passed tableControl is reused unless it was last connected
        /// to a different, non-empty source, in which case a new one is created.
        /// </summary>
        public static Dictionary<string, List<string>> LoadDataSource(string dataSource, DatabaseTableFields tableControl = null, string selectedTable = "")
        {
            if (dataSource.Length == 0)
                return null;

            if (tableControl != null)
            {
                if (tableControl.LastConnectionString != dataSource && !string.IsNullOrEmpty(tableControl.LastConnectionString))
                    tableControl = new DatabaseTableFields();
            }
            else
                tableControl = new DatabaseTableFields();

            // Folder keywords are expanded for the Access and DSN paths, while the SQL-provider
            // path passes dataSource unchanged.
            string convertedSource = Folders.ReplaceDefaultSpecialFolders(dataSource, UserSettingsRef.ConfigFilePath);
            // The file extension is checked case-insensitively, so "JOB.MDB" uses the Access
            // loader.
            if (dataSource.ToLower().EndsWith(".mdb") || dataSource.ToLower().EndsWith(".accdb"))
            {
                tableControl.LoadAccessDatabase(convertedSource, selectedTable);

                if (ConnectFailed(tableControl))
                    System.Windows.MessageBox.Show("Invalid data source: " + convertedSource, "Cannot Connect to Database");
                else
                    return tableControl.TableFields;
            }
            else
            {
                // A source containing any of the six provider strings exposed by
                // DatabaseTableFields goes to the SQL loader with both active tables.
                if (dataSource.Contains(tableControl.ProviderMYSQL51) || dataSource.Contains(tableControl.ProviderMYSQL35) || dataSource.Contains(tableControl.ProviderORACLE) || dataSource.Contains(tableControl.ProviderORAOLEDB) || dataSource.Contains(tableControl.ProviderSQLOleDB) || dataSource.Contains(tableControl.ProviderSQLNative))
                {
                    tableControl.LoadSqlDatabase(dataSource,
                        GetActiveTables(),
                        selectedTable);

                    if (ConnectFailed(tableControl))
                        System.Windows.MessageBox.Show("Invalid data source: " + dataSource, "Cannot Connect to Database");
                    else
                        return tableControl.TableFields;
                }
                else
                {
                    // The DSN loader runs only when the control has no fields yet; a reused
                    // control that already holds fields returns them without reconnecting.
                    if (tableControl.TableFields == null)
                        tableControl.LoadDsnDatabase(convertedSource, activeTables: GetActiveTables(), activeTable: selectedTable,
                            readHidden: false);
                    else if (tableControl.TableFields.Count == 0)
                        tableControl.LoadDsnDatabase(convertedSource, activeTables: GetActiveTables(), activeTable: selectedTable,
                            readHidden: false);

                    if (ConnectFailed(tableControl))
                        System.Windows.MessageBox.Show("Invalid data source: " + dataSource, "Cannot Connect to Database");
                    else
                        return tableControl.TableFields;
                }
            }
            return null;
        }

        public static List<string> GetActiveTables()
        {
            return new List<string>() 
            { 
                UserSettingsRef.ConfigFile.Job.Database.DataTable,
                UserSettingsRef.ConfigFile.Job.Autofill.MatchTable
             };
        }

        /// <summary>
        /// Failure means no field map at all or an empty one; a single table with fields counts as
        /// success.
        /// </summary>
        private static bool ConnectFailed(DatabaseTableFields tableControl)
        {
            if (tableControl.TableFields != null && tableControl.TableFields.Count > 0)
                return false;
            else
                return true;
        }
    }
}
