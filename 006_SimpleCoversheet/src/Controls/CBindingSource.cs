/*
 * Wraps one database table as a bindable data source for the designer and for runtime controls. A
 * connection, a table name and a column list (set through SetDataSourceConfiguration, or read back
 * from XML) drive Refresh. Refresh checks the saved columns against a one-row preview of the
 * table, then calls LoadData. LoadData builds a SELECT from the columns and the command-line
 * filters and fills m_dtDataTable through ODBC or OLE DB. Controls see that DataTable through
 * IListSource. They learn of table or column changes through BindingSourceChanged, which
 * m_bHandleEvents can suppress so that a nested refresh raises it only once.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Drawing;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Resources;
using SimpleCoversheet.Controls.Localization;
using SimpleCoversheet.Controls.TypeConverters;
using SimpleCoversheet.Controls.PropertyDescriptors;
using SimpleCoversheet.ControlsDesigners;
using SimpleCoversheet.Controls.Utils;
using SimpleCoverSheetShared;

namespace SimpleCoversheet.Controls
{
    #region CBindingSource Class

    /// <summary>
    /// Component that holds the table and column selection, loads the matching rows, and exposes
    /// them as a list while replacing its own property descriptors for the property grid.
    /// </summary>
    [Designer(typeof(CBindingSourceDesigner))] 
    [System.Drawing.ToolboxBitmap(typeof(CBindingSource), "Resources.data_table copy.bmp")]
    [CDisplayName("ToolBox_DisplayNameBindingSource")]
    [CCustomClassName("ClassName_CBindingSource")]
    public class CBindingSource : Component, 
        INotifyPropertyChanged, IListSource, IXmlSerializable, ICustomTypeDescriptor, INameableComponent
    {
        /// <summary>
        /// Raised after the table name, the column list or the connection has changed, but only
        /// while m_bHandleEvents is true.
        /// </summary>
        public event System.EventHandler BindingSourceChanged;
        public event System.EventHandler DesignModeChanging;
        public event System.EventHandler DesignModeChanged;
        public event System.ComponentModel.RefreshEventHandler Refreshed;
        public event System.EventHandler Renamed;

        #region PROPERTIES

        public override ISite Site
        {
            get { return base.Site; }
            set
            {
                // Assigning the same site again is ignored, so the design-mode events and the
                // rename fire only on a real change.
                if (base.Site != value)
                {
                    // Listeners are told before the site is swapped and again after it, so they
                    // can detach from the old site and attach to the new one.
                    OnDesignModeChanging();

                    base.Site = value;

                    //take over the name of the new site
                    if ((value != null) && (value.Name != m_sName))
                    {
                        // The component adopts the site's name. Renamed is raised only when that
                        // name differs from the stored one.
                        m_sName = value.Name;
                        OnRename();
                    }

                    OnDesignModeChanged();
                }
            }
        }

        [Category("Data")]
        public CDataSourceConnection Connection
        {
            get { return m_dscDataSourceConnection; }
            private set 
            {
                // Events are switched off during Refresh so that a column change it detects does
                // not raise BindingSourceChanged a second time. The previous flag is then
                // restored, and the single event below is raised only if that flag allowed events.
                if (m_dscDataSourceConnection != value)
                {
                    bool bCurrentHandleEvents = m_bHandleEvents;
                    m_bHandleEvents = false;

                    try
                    {
                        m_dscDataSourceConnection = value;

                        //refresh table information
                        Refresh();
                    }
                    finally
                    {
                        m_bHandleEvents = bCurrentHandleEvents;
                    }

                    //raise event if needed
                    if (m_bHandleEvents)
                        OnBindingSourceChanged();
                }
            }
        }

        /// <summary>
        /// Get the bindingsource from here
        /// </summary>
        [Browsable(false)]
        public DataTable BindingSource
        {
            get { return m_dtDataTable; }
        }

        [ReadOnly(true)]
        [Category("Data")]
        public string DatabaseType
        {
            get 
            {
                // The type is taken from the connection only while no value is stored. ReadXml
                // stores an empty string when the element is missing, which stops this lookup.
                if (m_DatabaseType == null)
                    m_DatabaseType = Connection.DatabaseType;

                return m_DatabaseType; 
            }
            set { m_DatabaseType = value; }
        }

        /// <summary>
        /// Returns or sets the name of the item as stored in the container if it is a veteran componenet, 
        /// else, variable name of the item in the form
        /// </summary>
        [Category("Design")]
        public string Name
        {
            get
            {
                // An empty stored name falls back to the site's name, and then to an empty string.
                // The getter therefore never returns null.
                string sResult = m_sName;
                if (string.IsNullOrEmpty(m_sName))
                {
                    if (Site != null)
                        sResult = Site.Name;

                    if (sResult == null)
                        sResult = "";
                }

                return sResult;
            }
            set
            {
                if (m_sName != value)
                {                    
                    // With a site present, renaming goes through the site first. If the site
                    // rejects the name, an error is shown and the stored name and property-changed
                    // event are left untouched.
                    if ((Site != null) && (Site.Name != value))
                    {
                        try
                        {
                            Site.Name = value;
                        }
                        catch(CNameCreationException exError)
                        {
                            MessageBox.Show(exError.Message, ControlsLocalizer.ApplicationCaption, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            return;
                        }
                        catch(Exception e)
                        {
                            ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_UnexpectedErrorOccured, e));
                            return;
                        }
                    }
                    else
                    {
                        // Without a site, an empty name is stored as null so the getter falls back
                        // to the site name if a site is set later.
                        if (string.IsNullOrEmpty(value))
                            value = null;
                    }

                    //assign simple property value
                    m_sName = value;

                    //raise property changed
                    OnPropertyChanged(new PropertyChangedEventArgs("Name"));
                }
            }
        }

        [ReadOnly(true)]
        [Category("Data")]
        [TypeConverter(typeof(ReadOnlyArrayConverter))]        
        public string[] DataSourceColumns
        {
            get 
            {
                return m_saTableColumns; 
            }
        }

        [Category("Data")]
        public string TableName { get { return m_sTableName; } }

        [ReadOnly(true)]
        [Category("Data")]
        public bool ChildBindingSource
        {
            get { return bChildBindingSource; }
            set { bChildBindingSource = value; }
        }

        [Category("Data")]
        [ReadOnly(true)]
        public object PrimaryBinderHelper
        {
            get { return m_objPrimaryBinderHelper; }
            set { m_objPrimaryBinderHelper = value; }
        }

        [ReadOnly(true)]
        [Category("Data")]
        public bool PrimaryBindingSource
        {
            get { return bPrimaryBindingSource; }
            set { bPrimaryBindingSource = value; }
        }

        [Browsable(false)]
        public string ConnectionName
        {
            // Before a connection object is attached, for example right after ReadXml, the name
            // read from XML is reported instead.
            get 
            {
                if (m_dscDataSourceConnection == null)
                    return m_sConnectionName;

                return m_dscDataSourceConnection.Name; 
            }
        }

        #endregion

        #region VARIABLES

        //bindingsource and table metadata
        DataTable m_dtDataTable = new DataTable();
        CDataSourceConnection m_dscDataSourceConnection;
        string m_sTableName;
        string[] m_saTableColumns;
        string m_sName;
        string m_sConnectionName;
        string m_DatabaseType;
        /// <summary>
        /// Gate for BindingSourceChanged. It is cleared temporarily while a change made of several
        /// steps runs, so listeners are notified once at the end.
        /// </summary>
        bool m_bHandleEvents = true; //current value to handle events 
        bool m_FilterUnique;
        /// <summary>
        /// Stays true after the first load error has been reported, so later failed loads on this
        /// instance show no further messages.
        /// </summary>
        bool m_tableDataLoaded;

        //MODIFICATION FOR THE OLD BINDINGSOURCE (DO NOT DELETE)
        bool bExShown;
        bool bPrimaryBindingSource;
        bool bChildBindingSource;
        object m_objPrimaryBinderHelper;

        /// <summary>
        /// Built once in the constructor and returned by both GetProperties overloads.
        /// </summary>
        private PropertyDescriptorCollection m_propsCollection;

        #endregion

        #region CONSTRUCTOR

        public CBindingSource()
        {
            InitializeComponent();

            //replace properties with custom property descriptor
            CreatePropertyDescriptorCollection();
        }

        public CBindingSource(System.ComponentModel.IContainer container)
        {
            // Adding to the container sets Site, which runs the Site setter, so the component
            // takes the container's name before its own initialisation.
            container.Add(this);
            
            InitializeComponent();

            //replace properties with custom property descriptor
            CreatePropertyDescriptorCollection();
        }
        #endregion

        #region METHODS

        /// <summary>
        /// Set database source data configuration for data loading
        /// </summary>
        /// <param name="connection">Data source connection </param>
        /// <param name="tableName">Table name</param>
        /// <param name="columnNames">Columns to be included in binding source</param>
        public void SetDataSourceConfiguration(CDataSourceConnection connection, string tableName, string[] columnNames)
        {
            //If the binding source is changed in anyway, raise event to notify controls
            //that are using this connection to refresh; danger of nested refresh
            bool bTableChanged = false;
            // A table or column change turns events off for the connection switch and Refresh
            // below, then raises one BindingSourceChanged at the end. If only the connection
            // differs, events stay on and the Connection setter raises the event itself.
            if (m_sTableName != tableName)
            {
                bTableChanged = true;
                m_sTableName = tableName;
            }

            //Check if the column is similar to the current column
            if (CompareStringArrays(m_saTableColumns, columnNames) == false)
            {
                bTableChanged = true;
                m_saTableColumns = columnNames;
            }

            try
            {
                //change connection
                if (bTableChanged == true)
                    m_bHandleEvents = false;

                // Assigning a different connection refreshes through its setter. With the same
                // connection, Refresh is called directly so the new table or columns still take
                // effect.
                if (Connection != connection)
                    Connection = connection;
                else
                {
                    //connection has not changed but tablename or columnnames has
                    Refresh();
                }
            }
            catch { } //ignore all errors!!
            finally
            {
                // The flag is set to true here, not restored, so events are always enabled once
                // this method returns.
                m_bHandleEvents = true;
            }

            //if table changed, raise event
            if (bTableChanged == true)
                OnBindingSourceChanged();
        }

        /// <summary>
        /// Opens a connection for this one query and fills a new DataTable. Any failure gives null
        /// rather than an exception, and the connection is closed in every case.
        /// </summary>
        private static DataTable GetTableData(CDataSourceConnection connection, String sqlString, bool isPreview)
        {
            //input check
            if (connection == null)
            {
                throw new ArgumentNullException(String.Format(ControlsLocalizer.Error_InputParameterCouldNotBeNull, "connection"));
            }
            if (string.IsNullOrEmpty(sqlString))
            {
                throw new System.ArgumentException("SqlString should be specified.");
            }

            DataTable result = null;
            OdbcConnection dbconnection = null;
            OleDbConnection oledbconnect = null;
            try
            {
                if (!connection.isOleDb)
                {
                    dbconnection = new System.Data.Odbc.OdbcConnection(connection.ConnectionStringBuilder.ConnectionString);
                    dbconnection.Open();
                    // Bracketed identifiers are rewritten for Oracle to double quotes and for
                    // MySQL to backticks; other types keep the brackets.
                    switch (connection.DatabaseType)
                    {
                        case "Oracle":
                            sqlString = sqlString.Replace("[", "\"").Replace("]", "\"");
                            break;
                        case "MySQL":
                            sqlString = sqlString.Replace("[", "`").Replace("]", "`");
                            break;
                    }
                    OdbcCommand sqlSelect = new OdbcCommand(sqlString, dbconnection);
                    if (CommandLine.Instance.Params.Count > 0)
                    {
                        // Each command-line parameter of the form name=value is split at its first
                        // '='. For example "ID=5" adds parameter "ID" with value "5". An entry
                        // without '=' makes Substring throw, and the catch below turns that into a
                        // null result.
                        for (int p = 0; p < CommandLine.Instance.Params.Count; p++)
                        {
                            sqlSelect.Parameters.AddWithValue(CommandLine.Instance.Params[p].Substring(0, CommandLine.Instance.Params[p].IndexOf("=")),
                                CommandLine.Instance.Params[p].Substring(CommandLine.Instance.Params[p].IndexOf("=") + 1));
                        }
                    }
                    OdbcDataAdapter dataAdapter = new OdbcDataAdapter(sqlSelect);
                    result = new DataTable();
                    dataAdapter.Fill(result);
                }
                else
                {
                    oledbconnect = new System.Data.OleDb.OleDbConnection(connection.ConnectionStringBuilder.ConnectionString);
                    oledbconnect.Open();
                    OleDbCommand sqlSelect = new OleDbCommand(sqlString, oledbconnect);
                    if (CommandLine.Instance.Params.Count > 0)
                    {
                        for (int p = 0; p < CommandLine.Instance.Params.Count; p++)
                        {
                            sqlSelect.Parameters.AddWithValue(CommandLine.Instance.Params[p].Substring(0, CommandLine.Instance.Params[p].IndexOf("=")),
                                CommandLine.Instance.Params[p].Substring(CommandLine.Instance.Params[p].IndexOf("=") + 1));
                        }
                    }
                    OleDbDataAdapter dataAdapter = new OleDbDataAdapter(sqlSelect);
                    result = new DataTable();
                    dataAdapter.Fill(result);
                }
            }
            catch (System.Exception)
            {
                // Callers such as LoadData and Refresh treat a null table as a failed load.
                result = null;
            }
            finally
            {
                if (!connection.isOleDb)
                {
                    if ((dbconnection != null) && (dbconnection.State != ConnectionState.Closed))
                        dbconnection.Close();
                }
                else
                {
                    if ((oledbconnect != null) && (oledbconnect.State != ConnectionState.Closed))
                        oledbconnect.Close();
                }
            }

            return result;
        }

        /// <summary>
        /// Builds a row-limited SELECT * in the dialect of the connection and runs it through
        /// GetTableData. The result is null on failure.
        /// </summary>
        public static DataTable GetTableDataPreview(CDataSourceConnection connection, string tableName, int numberOfRowsToReturn)
        {
            if (numberOfRowsToReturn < 0)
            {
                // Zero rows is accepted; only negative counts are rejected.
                throw new ArgumentOutOfRangeException("Number of returned rows could not be negative value.");
            }
            //create sql command
            String sqlString = "SELECT TOP " + numberOfRowsToReturn.ToString() + " * FROM [" + tableName + "]";
            
            //Support for obtaining table data from oracle and mysql connections
            String tempSqlString = sqlString;
            bool bDatabaseSpecific = false;
            // For 1 row of table Orders the default is "SELECT TOP 1 * FROM [Orders]". Oracle
            // gives "Select * from Orders where rownum <= 1" and MySQL gives "Select * from Orders
            // limit 1".
            switch (connection.DatabaseType)
            {
                case "Oracle":
                    tempSqlString = "Select * from " + tableName + " where rownum <= " + numberOfRowsToReturn.ToString();
                    bDatabaseSpecific = true;
                    break;
                case "MySQL":
                    tempSqlString = "Select * from " + tableName + " limit " + numberOfRowsToReturn.ToString();
                    bDatabaseSpecific = true;
                    break;
            }

            if (!bDatabaseSpecific)
            {
                // For a driver name containing this text the query has no row limit, so every row
                // of the table is read.
                if (connection.ConnectionStringBuilder.Driver.Contains("SQORA"))
                {
                    tempSqlString = "SELECT * FROM " + tableName;
                }
                // This override runs after the driver check, so it wins when both match; the table
                // name is wrapped in double quotes instead of brackets.
                if (connection.ConnectionString.ToUpper().Contains("FILEMAKER"))
                {
                    tempSqlString = "SELECT * FROM \"" + tableName + "\"";
                }
                if (connection.ConnectionString.ToUpper().Contains("SHOWSQL"))
                {
                    // When the connection string contains this marker, the final query is shown to
                    // the user before it runs.
                    MessageBox.Show("The SQL String is as follows:\r\n" + tempSqlString);
                }
            }
            //get the data
            return GetTableData(connection, tempSqlString, true);
        }

        /// <summary>
        /// Returns true when both arrays are the same reference (including both null), or have
        /// equal length and every item of the first occurs somewhere in the second, in any order.
        /// </summary>
        public static bool CompareStringArrays(String[] array1, String[] array2)
        {
            //same reference or both null
            if (array1 == array2)
                return true;

            //if null, they arent equal
            if ((array1 == null) || (array2 == null))
                return false;

            //if length are different they cant be same
            if (array1.Length != array2.Length)
                return false;

            //result of the comparison
            bool bReturn = false;

            //compare each item
            for (int i = 0; i < array1.Length; i++)
            {
                bReturn = false;
                // Linear search for array1[i] in array2; the outer loop stops at the first item
                // that is not found.
                for (int z = 0; z < array2.Length; z++)
                {
                    if (array1[i] == array2[z])
                    {
                        bReturn = true;
                        break;
                    }
                }

                if (bReturn == false)
                    break;
            }

            // If array1 is empty, the loop never runs and bReturn stays false. Because of the
            // length check above, two distinct empty arrays therefore compare as different.
            return bReturn;
        }
       
        #region LOADING DATA

        /// <summary>
        /// Load binding source
        /// </summary>
        public void LoadData()
        {
            //connect to db =====================================
            try
            {
                //Now filter column
                string sqlString = GetSelectSQLString(); 

                // While LoaderStatus reports loading, only a one-row preview of the whole table is
                // fetched, not the filtered column query.
                if (LoaderStatus.isLoading == false)
                    m_dtDataTable = GetTableData(Connection, sqlString, false);
                else
                    m_dtDataTable = GetTableDataPreview(Connection, m_sTableName, 1);
            }
            catch (Exception e)
            {
                //show to user the error message
                if (bExShown == false)
                {
                    // Exceptions come from building the SQL, for instance when no columns are set,
                    // since GetTableData itself swallows database errors.
                    ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_ErrorWhileRetrievingDataFromConnection, e));
                    bExShown = true;
                }
            }

            //if failed to load data
            if ((m_dtDataTable == null) && (bExShown == false))
            {
                // Covers the path where GetTableData returned null without throwing. The bExShown
                // check keeps the user from seeing the error twice.
                ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_ErrorWhileRetrievingDataFromConnection));
                bExShown = true;
            }
        }

        #endregion

        public void Refresh()
        {
            Refresh(false);
        }
        
        public void Refresh(bool Unique)
        {
            //Get current table and columns names
            String sCurrentTableName = m_sTableName;
            // The old columns are copied before the caches are cleared, so they can be checked
            // against the table again.
            List<string>  PrevColumns = new List<String>(m_saTableColumns ?? new string[0]);

            //clear current schema
            m_dtDataTable = null;

            //no connection, no refresh
            if (m_dscDataSourceConnection == null)
                return;

            //Clear table and colum names cache
            m_sTableName = null;
            m_saTableColumns = null;

            //get table names for connection
            StringCollection scTableNames = new StringCollection();

            //attempt to get table names from connection
            try
            {
                // The table names are fetched with all errors ignored; the list is not used
                // further here.
                scTableNames.AddRange(m_dscDataSourceConnection.GetConnectionTableNames());
            }
            catch { }

            m_sTableName = sCurrentTableName;

            // A single row is enough to read the column set of the table. A null preview (failed
            // query) leaves every previous column in place.
            DataTable dataPreview = GetTableDataPreview(m_dscDataSourceConnection, m_sTableName, 1); 

            //check each column if exists in new table
            int i = 0;
            bool bRefresh = false;
            // Columns missing from the preview are dropped in place, and i advances only when a
            // column is kept. For previous columns A,B,C and a preview with A,C: B is removed, i
            // stays at 1 and then checks C, giving A,C with bRefresh set.
            while (i < PrevColumns.Count)
            {
                if (dataPreview != null)
                {
                    if (!dataPreview.Columns.Contains(PrevColumns[i]))
                    {
                        bRefresh = true;
                        PrevColumns.RemoveAt(i);
                    }
                    else
                    {
                        i++;
                    }
                }
                else
                {
                    i++;
                }
            }


            //create columns
            m_saTableColumns = new string[PrevColumns.Count];
            PrevColumns.CopyTo(m_saTableColumns);
             
            //now table name and columns have been set, reload table schema and set binding source
            LoadData(); 


            // Listeners are notified only when columns were dropped, and only if m_bHandleEvents
            // is currently true.
            if (bRefresh)
                OnBindingSourceChanged();
        }

        public bool ContainsColumn(string columnName)
        {
            bool bResult = false;
            if (m_saTableColumns != null)
            {
                for (int i = 0; i < m_saTableColumns.Length; i++)
                {
                    // Exact, case-sensitive string match; returns false when no column list is
                    // set.
                    if (m_saTableColumns[i] == columnName)
                    {
                        bResult = true;
                        break;
                    }
                }
            }
            return bResult;
        }
        #endregion

        #region EVENT HANDLER METHODS
        /// <summary>
        /// Raise binding source changed event
        /// </summary>
        protected void OnBindingSourceChanged()
        {
            // Suppressed while a caller has turned m_bHandleEvents off for a change made of
            // several steps.
            if (m_bHandleEvents == true)
            {
                //invalidate if needed
                if (BindingSourceChanged != null)
                {
                    BindingSourceChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Raise OnPropertyChanged events
        /// </summary>
        /// <param name="eArgs">Event arguments for arising event OnPropertyChanged</param>
        protected void OnPropertyChanged(PropertyChangedEventArgs eArgs)
        {
            //raise event OnPropertyChanged
            if (PropertyChanged != null)
            {
                PropertyChanged(this, eArgs);
            }
        }

        protected void OnRefresh(RefreshEventArgs e)
        {
            if (Refreshed != null)
                Refreshed(e);
        }

        protected void OnRename()
        {
            if (Renamed != null)
                Renamed(this, EventArgs.Empty);
        }

        /// <summary>
        /// Raise OnDesignModeChanging Event
        /// </summary>
        protected void OnDesignModeChanging()
        {
            if (DesignModeChanging != null)
                DesignModeChanging(this, EventArgs.Empty);
        }

        /// <summary>
        /// Raise OnDesignModeChanged Event
        /// </summary>
        protected void OnDesignModeChanged()
        {
            if (DesignModeChanged != null)
                DesignModeChanged(this, EventArgs.Empty);
        }
        #endregion

        #region Helper Methods

        /// <summary>
        /// Get select statement for datasource connection
        /// </summary>
        /// <returns></returns>
        private string GetSelectSQLString()
        {
            return GetSelectSQLString(false);
        }

        /// <summary>
        /// Builds "SELECT [A], [B] FROM [T]" from the current columns and table, with "UNIQUE "
        /// after SELECT when requested. It appends a WHERE clause from the command-line filters.
        /// </summary>
        private string GetSelectSQLString(bool Unique)
        {
            //generate string for the table
            StringBuilder sbColumns = new StringBuilder("SELECT ");

            //add unique
            if (Unique == true)
                sbColumns.Append("UNIQUE ");

            //parse each column
            for (int i = 0; i < m_saTableColumns.Length; i++)
            {
                // Each column gets a trailing ", " and the final one is cut off by the Remove
                // below. For example "[A], [B], " becomes "[A], [B]".
                sbColumns.Append("[").Append(m_saTableColumns[i]).Append("], ");
            }

            //remove last comma
            sbColumns.Remove(sbColumns.Length - 2, 2);

            //add table name
            sbColumns.Append(" FROM [").Append(m_sTableName).Append("]");

            //add filters
            //"where [USERNO] = 1 AND [BATCHID] = 23"

            if (CommandLine.Instance.Filters.Count > 0)
            {
                sbColumns.Append(" WHERE ");

                // Each filter "name=value" is split at its first '=' into "[name] = value", and
                // filters are joined with AND. For example "USERNO=1" and "BATCHID=23" give "
                // WHERE [USERNO] = 1 AND [BATCHID] = 23".
                for (int i = 0; i < CommandLine.Instance.Filters.Count; i++)
                {
                    sbColumns.Append("[").Append(CommandLine.Instance.Filters[i].Substring(0, CommandLine.Instance.Filters[i].IndexOf("=")));
                    sbColumns.Append("] = ");
                    sbColumns.Append(CommandLine.Instance.Filters[i].Substring(CommandLine.Instance.Filters[i].IndexOf("=") + 1));

                    if (i + 1 < CommandLine.Instance.Filters.Count)
                        sbColumns.Append(" AND ");
                }
            }
            // For these connections every bracket, including those around filter names, becomes a
            // double quote.
            if (this.Connection.ConnectionString.ToUpper().Contains("FILEMAKER"))
            {
                //ADDED to remove the fields names brackets.
                return (sbColumns.ToString().Replace("[", "\"").Replace("]", "\""));
            }
            else
                return sbColumns.ToString();
        }
        #endregion

        #region Creation Methods

        /// <summary>
        /// Create a property descriptor collection
        /// </summary>
        private void CreatePropertyDescriptorCollection()
        {
            m_propsCollection = new PropertyDescriptorCollection(null);
            // Passing true skips this class's own ICustomTypeDescriptor, so the standard reflected
            // properties are read instead of recursing into GetProperties.
            PropertyDescriptorCollection collection = TypeDescriptor.GetProperties(this, true);
            PropertyDescriptor descriptor;
            foreach (PropertyDescriptor toAdd in collection)
            {
                descriptor = toAdd;
                //if is browsable then replace
                if (toAdd.IsBrowsable)
                    descriptor = new DisplayNamePropertyDescriptor(toAdd);

                m_propsCollection.Add(descriptor);
            }
        }

        #endregion

        #region PROPERTY CHANGED

        /// <summary>
        /// Property changed event handler
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region IListSource Members

        bool IListSource.ContainsListCollection
        {
            // List binding is delegated to the current DataTable, which Refresh and LoadData
            // replace and may set to null.
            get { return ((IListSource)m_dtDataTable).ContainsListCollection; }
        }

        IList IListSource.GetList()
        {
            return ((IListSource)m_dtDataTable).GetList();
        }
        #endregion

        #region IXmlSerializable Members

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            // Reads elements in the order WriteXml writes them: Name, TableName, column array,
            // ConnectionName, DatabaseType. ReadStartElement consumes the enclosing element, which
            // WriteXml does not write itself.
            reader.ReadStartElement();
            // Assigned through the Name property, so a sited component also renames its site and
            // PropertyChanged is raised.
            this.Name = reader.ReadElementString("Name");
            
            //----------------------------
            m_sTableName = reader.ReadElementString("TableName");
            m_saTableColumns = SerializeHelper.DeserializeStringArray(reader);
            try
            {
                // ConnectionName and DatabaseType may be missing from the XML. A failed read
                // stores an empty string instead of aborting the whole read.
                m_sConnectionName = reader.ReadElementString("ConnectionName");
            }
            catch(Exception)
            {
                m_sConnectionName = "";
            }
            //Read DataBase Type
            try
            {
                m_DatabaseType = reader.ReadElementString("DatabaseType");
            }
            catch
            {
                m_DatabaseType = "";
            }
            //----------------------------
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            // Only the connection's name is written, not the connection itself. The same element
            // names must be kept for ReadXml to read them back.
            writer.WriteElementString("Name", this.Name);
            
            //----------------------------
            writer.WriteElementString("TableName", m_sTableName);
            SerializeHelper.SerializeStringArray(writer, m_saTableColumns, "DataSourceColumns");
            writer.WriteElementString("ConnectionName", ConnectionName);
            // A live connection's type takes precedence over the value read earlier from XML.
            writer.WriteElementString("DatabaseType", Connection != null ? Connection.DatabaseType : m_DatabaseType);
            //----------------------------
        }
        #endregion

        #region ICustomTypeDescriptor Members

        public AttributeCollection GetAttributes()
        {
            // These members return the default reflected metadata. Passing true again avoids
            // calling back into this descriptor.
            return TypeDescriptor.GetAttributes(this, true);
        }

        public string GetClassName()
        {
            return TypeDescriptor.GetClassName(this, true);
        }

        public string GetComponentName()
        {
            return TypeDescriptor.GetComponentName(this, true);
        }

        public TypeConverter GetConverter()
        {
            return TypeDescriptor.GetConverter(this, true);
        }

        public EventDescriptor GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }

        public PropertyDescriptor GetDefaultProperty()
        {
            return TypeDescriptor.GetDefaultProperty(this, true);
        }

        public object GetEditor(Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(this, editorBaseType, true);
        }

        public EventDescriptorCollection GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }

        public EventDescriptorCollection GetEvents()
        {
            return TypeDescriptor.GetEvents(this, true);
        }

        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            // The attribute filter is ignored; the same cached collection from
            // CreatePropertyDescriptorCollection is returned.
            return m_propsCollection;
        }

        public PropertyDescriptorCollection GetProperties()
        {
            return m_propsCollection;              
        }

        public object GetPropertyOwner(PropertyDescriptor pd)
        {
            // Every descriptor acts on this instance, including the wrapped ones.
            return this;
        }

        #endregion

        #region IDisposable Members

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The container created in InitializeComponent is disposed along with this
                // component.
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Component Designer generated code

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }

        #endregion
    } 
    #endregion
}
