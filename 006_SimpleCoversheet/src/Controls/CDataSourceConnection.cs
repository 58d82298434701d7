/*
 * Holds a database connection definition as a designer component, with an ODBC connection string
 * builder as its main store and properties such as UserId, Password and DSN reading and writing
 * its keys. Assigning ConnectionString works out the source type from its CNType key and asks the
 * user for a replacement file when a file-based source is missing. For custom strings it then
 * tries OLE DB and then ODBC to set isOleDb. That flag picks the key names for credentials and the
 * provider used by TestConnection and GetConnectionTableNames. ReadXml and WriteXml persist the
 * name, database type and each connection key, passing password values through EncryptionUtility,
 * and the type-descriptor members give designers a property list built once at construction.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Xml;
using System.Drawing;
using System.Windows.Forms;
using System.IO;

using SimpleCoversheet.Controls.PropertyDescriptors;
using SimpleCoverSheet.Designer.Services;
using SimpleCoversheet.Controls.Utils;

namespace SimpleCoversheet.Controls
{
	using DataService = SimpleCoverSheet.Designer.Services.DataService;

	/// <summary>
	/// <para>Represents DataSourceConnection component. Allows you to specify connection properties</para>
	/// </summary>
	[CCustomClassName("ClassName_CDatasourceConnection")]
	[Designer(typeof(ControlsDesigners.CDatasourceConnectionDesigner))]
	[ToolboxBitmap(typeof(SimpleCoversheet.Controls.CDataSourceConnection), "Resources.data_connection16x16.bmp")]
	[CDisplayName("ToolBox_DisplayNameDataSourceConnection")]
	public class CDataSourceConnection : System.ComponentModel.Component, INotifyPropertyChanged, IXmlSerializable, INameableComponent	, ICustomTypeDescriptor
		{
			/// <summary>
			/// CNType key in the ODBC connection string that determines, what DB connection drive will be used
			/// </summary>
			public const string STR_CNTYPE_KEY	 = "CNType";

			/// <summary>
			/// Credential key names differ by provider: UID and PWD are used for ODBC strings,
			/// UserID and Password for OLE DB, and UserId and Password choose between them with
			/// isOleDb.
			/// </summary>
			private const string STR_USERID_KEY		 = "UID";
			private const string STR_OLEDB_USERID_KEY= "UserID";
			private const string STR_PASSWORD_KEY	 = "PWD";
			private const string STR_OLEDB_PASSWORD_KEY= "Password";
			/// <summary>
			/// DSN, FileDSN and DBQ are the keys the DSN property reads and writes for system, file
			/// and Access file sources respectively.
			/// </summary>
			private const string STR_DSN_KEY		 = "DSN";
			private const string STR_FILEDSN_KEY	= "FileDSN";
			private const string STR_ACCESSDBQ_KEY	 = "DBQ";
			private const string STR_ACCESS_DRIVER	 = "{Microsoft Access Driver (*.mdb)}";
			private const string STR_DATASOURCE_KEY  = "DataSource";
			private const string STR_INITCAT_KEY	 = "InitialCatalog";
			/// <summary>
			/// Element name that ReadXml and WriteXml use for DatabaseType; it is not a connection
			/// string key.
			/// </summary>
			private const string STR_DATABASE_TYPE_KEY = "DatabaseType";
		
            /// <summary>
            /// Database type key
            /// </summary>
            private string m_DatabaseType;


			#region Events

			/// <summary>
			/// <para>Occurs when a property value is changed.</para>
			/// </summary>
			public event System.EventHandler DataConnectionChanged;
			/// <summary>
			/// <para>Occurs when the <see cref="CDataSourceConnection.Site">Site</see> property is about to change.</para>
			/// </summary>
			public event System.EventHandler DesignModeChanging;
			/// <summary>
			/// <para>Occurs when the <see cref="CDataSourceConnection.Site">Site</see> property has changed.</para>
			/// </summary>
			public event System.EventHandler DesignModeChanged;
			/// <summary>
			/// <para>Occurs when the component's <see cref="CDataSourceConnection.Name">Name</see> property has changed.</para>
			/// </summary>
			public event System.EventHandler Renamed;

			#endregion 

			#region Properties

			/// <summary>
			/// <para>Gets or sets the site of the component.</para>
			/// </summary>
			public override ISite Site
			{
				get
				{
					return base.Site;
				}
				// Assigning the same site again does nothing. Otherwise DesignModeChanging fires
				// before the site is swapped and DesignModeChanged after it. Renamed fires in
				// between only when the new site carries a different name, which is copied into
				// m_sName first so handlers already see the new Name. Clearing the site to null
				// keeps the last name.
				set
				{
					if (base.Site != value)
					{
						OnDesignModeChanging();
						base.Site = value;
						if (value != null && value.Name != m_sName)
						{
							m_sName = value.Name;
							OnRename();
						}
						OnDesignModeChanged();
					}
				}
			}

			/// <summary>
			/// <para>Gets or sets the name of the component.</para>
			/// </summary>
			[System.ComponentModel.Category("Design")]
			public string Name
			{
				// A stored name wins; when m_sName is null or empty the site's name is used, and
				// an unsited component with no name yields an empty string rather than null.
				get
				{
					string name = m_sName;

					if (string.IsNullOrEmpty(m_sName))
					{
						if (this.Site != null)
						{
							name = this.Site.Name;
						}

						if (name == null)
						{
							name = "";
						}
					}

					return name;
				}
				// On a sited component the site is renamed first; if that throws, the error is
				// shown or processed and the method returns without changing m_sName or raising
				// PropertyChanged. On an unsited component an empty value is stored as null, so
				// the getter can later fall back to a site name.
				set
				{
					if (m_sName != value)
					{
						if (Site != null && Site.Name != value)
						{
							try
							{
								Site.Name = value;
							}
							catch (CNameCreationException nce)
							{
								System.Windows.Forms.MessageBox.Show(nce.Message, Localization.ControlsLocalizer.ApplicationCaption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
								return;
							}
							catch (Exception e)
							{
								ExceptionProcessor.Process(new ApplicationException(Localization.ControlsLocalizer.Error_UnexpectedErrorOccured, e));
								return;
							}
						}
						else if (string.IsNullOrEmpty(value))
						{
							value = null;
						}

						m_sName = value;

						OnPropertyChanged(new PropertyChangedEventArgs("Name"));
					}
				}
			}


			/// <summary>
			/// <para>Gets or sets a value indicating whether the connection uses OLE DB.</para>
			/// </summary>
			[System.ComponentModel.Browsable(false)]
			public bool isOleDb
			{
				// Stores the flag only: no probe runs and the connection string is untouched.
				// SetIsOleDb assigns it only for custom sources, so file and system DSN sources
				// keep the previous value, false by default.
				get { return m_isOleDb; }
				set
				{
					m_isOleDb = value;
				}
			}

			/// <summary>
			/// The getter always ends the text with a semicolon, appending one when the builder's
			/// string lacks it.
			/// </summary>
			[System.ComponentModel.Browsable(false)]
			public string ConnectionString
			{
				get 
				{
					if (m_csbConnectionStringBuilder.ConnectionString.EndsWith(";"))
						return m_csbConnectionStringBuilder.ConnectionString;
                    else
					    return m_csbConnectionStringBuilder.ConnectionString + ";";
				}
				set
				{
					// The work runs only when the text differs from the builder's current string.
					// When DatabaseType is Oracle the incoming text is not stored, yet type
					// detection and PropertyChanged still run against the existing builder
					// contents.
					if (m_csbConnectionStringBuilder.ConnectionString != value)
					{
						try
						{
                            if (DatabaseType != "Oracle")
                            {
                                if (value.EndsWith(";"))
                                    m_csbConnectionStringBuilder.ConnectionString = value;
                                else
                                    m_csbConnectionStringBuilder.ConnectionString = value + ";";
                            }
							
							// Order matters: the DSN type must be derived from the new CNType
							// before the file checks, and SetIsOleDb reads that type, so it runs
							// last.
							SetDSNType();
							//Test DSN
                            if (m_dstDatasourceType == DataService.ESCSDSNType.scsAccessFileDSN || m_dstDatasourceType == DataService.ESCSDSNType.scsFileDSN)
							{
                                if (m_dstDatasourceType == DataService.ESCSDSNType.scsFileDSN)
								{
                                    // A missing FileDSN key yields null, which File.Exists reports
                                    // as absent, so the user is prompted. The path picked in the
                                    // dialog is written back through SetConnectionParametrValue,
                                    // raising PropertyChanged under the key name. A cancelled
                                    // dialog writes an empty string.
                                    if (!System.IO.File.Exists(GetConnectionParametrValue(CDataSourceConnection.STR_FILEDSN_KEY)))
									{
								        SimpleCoverSheetShared.Log.SCSLog.ShowError("Unable to locate DSN file.  Please locate it.");
										SetConnectionParametrValue(STR_FILEDSN_KEY, this.GetNewFileDSN()); 
									}
								}
								else
								{
                                    // Access file sources check the DBQ path the same way and
                                    // prompt in the same manner.
                                    if (!System.IO.File.Exists(GetConnectionParametrValue(CDataSourceConnection.STR_ACCESSDBQ_KEY)))
									{
								        SimpleCoverSheetShared.Log.SCSLog.ShowError("Unable to locate data source.  Please locate it.");
										SetConnectionParametrValue(STR_ACCESSDBQ_KEY, this.GetNewFileDSN()); 
									}
								}
							}
							SetIsOleDb();
						}
						catch( Exception exe)
						{
							// Any failure while parsing, prompting or probing is routed to
							// ExceptionProcessor; the builder may already hold the new string, and
							// PropertyChanged is still raised below.
							ExceptionProcessor.Process(new ApplicationException(Localization.ControlsLocalizer.InvalidConnectionString, exe));
						}

						OnPropertyChanged(new PropertyChangedEventArgs("ConnectionString"));
					}
				}
			}

			/// <summary>
			/// Exposes the live builder. Edits made through it bypass the ConnectionString setter,
			/// so they neither refresh DSNType and isOleDb nor raise PropertyChanged.
			/// </summary>
			[System.ComponentModel.Browsable(false)]
			public OdbcConnectionStringBuilder ConnectionStringBuilder
			{ get { return m_csbConnectionStringBuilder; }}




			/// <summary>
			/// DataSources names array
			/// </summary>
			[System.ComponentModel.Browsable(false)]
			public string[] DataSources
			{
				get
				{
					string[] dsNames = null;

					// GetService goes through the component's site, so an unsited component, or a
					// site without this service, yields null rather than an empty array.
					IDataSourceProviderService lDataSourceService = this.GetService(typeof(IDataSourceProviderService)) as IDataSourceProviderService;

					if (lDataSourceService != null)
					{
						dsNames = lDataSourceService.GetDataSourcesNames(this);
					}

					return dsNames;
				}
			}


			/// <summary>
			/// Read-only view of the type derived by SetDSNType; it changes only when
			/// ConnectionString or DSN is assigned.
			/// </summary>
			[System.ComponentModel.Category("Data"), System.ComponentModel.ReadOnly(true) ]
            public SimpleCoverSheet.Designer.Services.DataService.ESCSDSNType DSNType
			{
				get { return m_dstDatasourceType; }
			}

            /// <summary>
            /// Database type
            /// </summary>
            [System.ComponentModel.Category("Data"), System.ComponentModel.ReadOnly(true)]
            public string DatabaseType 
            {
                get
                {
                    return m_DatabaseType;
                }
                // Plain store with no PropertyChanged; elsewhere it matters only for the Oracle
                // check in the ConnectionString setter.
                set
                {
                    m_DatabaseType = value;
                }
            }


			/// <summary>
			/// UserId for the DataSource ot null
			/// </summary>
			[System.ComponentModel.Category("Data"), System.ComponentModel.ReadOnly(true)]
			public string UserId
			{
				get
				{
					// Reads the ODBC or OLE DB user key according to isOleDb, and a missing key
					// gives null. Because the key depends on the flag, a user id stored while the
					// flag had the other value is not visible here.
					if (this.isOleDb)
						return this.GetConnectionParametrValue(CDataSourceConnection.STR_OLEDB_USERID_KEY);
					else
						return this.GetConnectionParametrValue(CDataSourceConnection.STR_USERID_KEY);
				}
				set
				{
					// Writes through SetConnectionParametrValue, so an unchanged value raises
					// nothing. A new or changed value raises PropertyChanged named after the key,
					// such as UID, not UserId.
					if (this.isOleDb) 
						this.SetConnectionParametrValue(CDataSourceConnection.STR_OLEDB_USERID_KEY, value);
					else
					    this.SetConnectionParametrValue(CDataSourceConnection.STR_USERID_KEY, value);
				}
			}

			/// <summary>
			/// Password for the DataSource or null
			/// </summary>
			[System.ComponentModel.Browsable(false)]
			public string Password
			{
				get
				{
					// Same key selection as UserId, using PWD for ODBC or Password for OLE DB; a
					// missing key gives null.
					if (this.isOleDb)
						return this.GetConnectionParametrValue(CDataSourceConnection.STR_OLEDB_PASSWORD_KEY);
					else
						return this.GetConnectionParametrValue(CDataSourceConnection.STR_PASSWORD_KEY);
				}
				set
				{
					if (this.isOleDb)
						this.SetConnectionParametrValue(CDataSourceConnection.STR_OLEDB_PASSWORD_KEY, value);
					else
						this.SetConnectionParametrValue(CDataSourceConnection.STR_PASSWORD_KEY, value);
				}
			}


			/// <summary>
			/// Gets and sets connection name (DSN or file name)
			/// </summary>
			[System.ComponentModel.Category("Data"), System.ComponentModel.ReadOnly(true)]
			public string DSN
			{
				get
				{
                    // Which key backs the name depends on DSNType; a custom source has no such key
                    // and null is returned.
                    if (m_dstDatasourceType == DataService.ESCSDSNType.scsSystemDSN)
					{
						return m_csbConnectionStringBuilder.Dsn;
					}
                    else if (m_dstDatasourceType == DataService.ESCSDSNType.scsFileDSN)
					{
						return (string)m_csbConnectionStringBuilder[STR_FILEDSN_KEY];
					}
                    else if (m_dstDatasourceType == DataService.ESCSDSNType.scsAccessFileDSN)
					{
						return (string)m_csbConnectionStringBuilder[CDataSourceConnection.STR_ACCESSDBQ_KEY];
					}
					else
						return null;
				}
				set
				{
                    // For a custom source the value is dropped. SetDSNType then reruns, but none
                    // of these keys is CNType, so the type stays the same; no PropertyChanged is
                    // raised.
                    if (m_dstDatasourceType == DataService.ESCSDSNType.scsSystemDSN)
					{
						m_csbConnectionStringBuilder.Dsn = value;
					}
                    else if (m_dstDatasourceType == DataService.ESCSDSNType.scsFileDSN)
					{
						m_csbConnectionStringBuilder[STR_FILEDSN_KEY] = value;
					}
                    else if (m_dstDatasourceType == DataService.ESCSDSNType.scsAccessFileDSN)
					{
						m_csbConnectionStringBuilder[CDataSourceConnection.STR_ACCESSDBQ_KEY] = value;
					}
					this.SetDSNType();
				}
			}


			#endregion

		#region Fields

			/// <summary>
			/// Container created by InitializeComponent and disposed in Dispose.
			/// </summary>
			private IContainer components = null;
			/// <summary>
			/// Holds every connection key. It is created once and never replaced, so
			/// ConnectionStringBuilder always returns the same instance.
			/// </summary>
			OdbcConnectionStringBuilder m_csbConnectionStringBuilder = new OdbcConnectionStringBuilder();
            /// <summary>
            /// Holds the enum's default value until SetDSNType first runs.
            /// </summary>
            SimpleCoverSheet.Designer.Services.DataService.ESCSDSNType m_dstDatasourceType;
			string m_sName;
			bool m_isOleDb;
			/// <summary>
			/// Built once by CreatePropertyDescriptorCollection and returned by both GetProperties
			/// overloads.
			/// </summary>
			PropertyDescriptorCollection m_propsCollection;

		#endregion
			#region Constructors and Destructors
			/// <summary>
			/// <para>Initializes a new instance of the <see cref="CDataSourceConnection"/> class in the default state.</para>
			/// </summary>
			public CDataSourceConnection()
			{ 
				InitializeComponent();
				this.CreatePropertyDescriptorCollection();
			}

			/// <summary>
			/// <para>Initializes a new instance of the <see cref="CDataSourceConnection"/> class.</para>
			/// </summary>
			/// <param name="container">An <see cref="IContainer"/> object, that represents a Container that
			/// represents a control that can contain multiple other controls.</param>
			public CDataSourceConnection(System.ComponentModel.IContainer container)
			{
				// Adding to the container first gives the component a site, so the Site setter and
				// its events run before InitializeComponent.
				container.Add(this);
				InitializeComponent();
				this.CreatePropertyDescriptorCollection();
			}

			/// <summary>
			/// <para>Clean up any resources being used.</para>
			/// </summary>
			/// <param name="disposing">The disposing.</param>
			protected override void Dispose(bool disposing)
			{
				// Only the inner container is disposed here; base.Dispose takes care of removing
				// the component from its site's container.
				if (disposing && (components != null))
				{
					components.Dispose();
				}
				base.Dispose(disposing);
			}

			private void InitializeComponent()
			{
				components = new System.ComponentModel.Container();
			}

			#endregion

		#region Methods

        #region Public Methods
			/// <summary>
			/// <para>Tests Data source connection.</para>
			/// </summary>
			/// <returns>true if the Data Source is initialized correctly; otherwise, false.</returns>
			public bool TestConnection()
			{
				DbConnection conn = null;
				try
				{
					// The provider follows isOleDb. Any exception, such as a malformed string or
					// an unreachable server, is swallowed and reported as false, as is an open
					// that leaves the state other than Open.
					if (!this.isOleDb)
					{
						conn = new OdbcConnection(this.ConnectionString);
						conn.Open();
						if (conn.State == System.Data.ConnectionState.Open)
						{
							conn.Close();
							return true;
						}
					}
					else
					{
						conn = new System.Data.OleDb.OleDbConnection(this.ConnectionString);
						conn.Open();
						if (conn.State == System.Data.ConnectionState.Open)
						{
							conn.Close();
							return true;
						}
					}
				}
				catch {}
				return false;
			}

			/// <summary>
			/// Method that return a names of tables and views in datasource
			/// </summary>
			/// <returns>Table and View names array</returns>
			public string[] GetConnectionTableNames()
			{
				string[] tableAndViewNames = null;
				DbConnection cnn = null;

				try
				{
					// Errors while opening are not caught here, so they reach the caller; the
					// finally block closes the connection on every path.
					if (!this.isOleDb)
					{
						cnn = new OdbcConnection(this.ConnectionString);
						((OdbcConnection)cnn).Open();
					}
					else
					{
						cnn = new System.Data.OleDb.OleDbConnection(this.ConnectionString);
						cnn.Open();
					}

					DataRow[] rowTable = null;

					DataTable dtblSchema = cnn.GetSchema("Tables");
					// The comparison is case-insensitive through ToUpper. Any other source keeps
					// only rows whose TABLE_TYPE is TABLE, and each row set is sorted by
					// TABLE_NAME.
					if (cnn.DataSource.ToUpper() == "EXCEL")		//Problem with Excel, it needs no specify TABLE_TYPE (non standard ODBC featue
					{
						rowTable = dtblSchema.Select("" , "TABLE_NAME", DataViewRowState.CurrentRows);
					}
					else
					{
						rowTable = dtblSchema.Select("TABLE_TYPE='TABLE'" , "TABLE_NAME", DataViewRowState.CurrentRows);
					}
					try
					{
						DataRow[] rowView = null;
						DataTable dtblViews = cnn.GetSchema("Views");
						rowView = dtblViews.Select("TABLE_TYPE='TABLE' or TABLE_TYPE='VIEW'" , "TABLE_NAME", DataViewRowState.CurrentRows);

						// Tables fill the first slots and views follow. With 3 tables and 2 views
						// the array has 5 entries: indices 0 to 2 come from rowTable, and 3 and 4
						// come from rowView[0] and rowView[1].
						tableAndViewNames = new string[rowView.Length + rowTable.Length];
						for (int i = 0; i < rowTable.Length + rowView.Length; i++)
						{
							if (i >= rowTable.Length)
							{
								tableAndViewNames[i] = Convert.ToString(rowView[i - rowTable.Length]["TABLE_NAME"]);
							}
							else
							{
								tableAndViewNames[i] = Convert.ToString(rowTable[i]["TABLE_NAME"]);
							}
						}
					}
					catch (Exception )
					{
						// If the provider has no Views schema or the select fails, the result
						// falls back to table names only.
						tableAndViewNames = new string[rowTable.Length];
						for (int i = 0; i < rowTable.Length; i++)
						{
							tableAndViewNames[i] = Convert.ToString(rowTable[i]["TABLE_NAME"]);
						}

					}

				}
				finally
				{
					if(cnn != null && cnn.State != System.Data.ConnectionState.Closed)
					{
						cnn.Close();
					}
				}
				return tableAndViewNames;
			}


		#endregion

		#region Protected and Private Methods
			/// <summary>
			/// Runs only for custom sources; DSN based types keep the current flag. OLE DB is tried
			/// first and ODBC only if that open throws, so a string both providers accept counts as
			/// OLE DB. If ODBC fails too, its exception goes to the caller, where the
			/// ConnectionString setter passes it to ExceptionProcessor.
			/// </summary>
			private void SetIsOleDb()
			{
				DbConnection conn = null;

                if (m_dstDatasourceType == DataService.ESCSDSNType.scsCustom)
				{
					try
					{
						try
						{
							conn = new System.Data.OleDb.OleDbConnection(this.m_csbConnectionStringBuilder.ConnectionString);
							conn.Open();
							m_isOleDb = true;
						}
						catch
						{
							conn = new OdbcConnection(this.m_csbConnectionStringBuilder.ConnectionString);
							conn.Open();
							m_isOleDb = false;
						}
					}
					finally
					{
						conn.Close();
					}
				}
			}
			/// <summary>
			/// <para>Raises the <see cref="PropertyChanged" /> event.</para>
			/// </summary>
			/// <param name="e">The property changed event args.</param>
			protected void OnPropertyChanged(PropertyChangedEventArgs e)
			{
				// The delegate is copied to a local first, so a handler removed between the null
				// check and the call cannot leave a null to invoke.
				PropertyChangedEventHandler handler = PropertyChanged;

				if (handler != null)
					handler(this, e);
			}

			/// <summary>
			/// <para>Raises the <see cref="DataConnectionChanged" /> event.</para>
			/// </summary>
			protected void OnDataConnectionChanged()
			{
				if (this.DataConnectionChanged != null)
				{
					DataConnectionChanged(this, EventArgs.Empty);
				}
			}

		/// <summary>
			/// <para>Raises the <see cref="Renamed" /> event.</para>
			/// </summary>
			protected void OnRename()
			{
				if (this.Renamed != null)
				{
					Renamed(this, EventArgs.Empty);
				}
			}

			/// <summary>
			/// <para>Raises the <see cref="DesignModeChanging" /> event.</para>
			/// </summary>
			protected void OnDesignModeChanging()
			{
				if (this.DesignModeChanging != null)
				{
					DesignModeChanging(this, EventArgs.Empty);
				}
			}

			/// <summary>
			/// <para>Raises the <see cref="DesignModeChanged" /> event.</para>
			/// </summary>
			protected void OnDesignModeChanged()
			{
				if (this.DesignModeChanged != null)
				{
					DesignModeChanged(this, EventArgs.Empty);
				}
			}

			/// <summary>
			/// <para>Sets the parameter value in the connection string</para>
			/// </summary>
			/// <param name="parametrName">Name of the parameter to set</param>
			/// <param name="parametrValue">Value of the parameter to set</param>
			private void SetConnectionParametrValue(string parametrName, string parametrValue)
			{
				// Raises PropertyChanged, named by the key, only when the key is new or its value
				// changes; setting UID to its current value raises nothing. Values are compared as
				// strings after Convert.ToString.
				bool call = true;
				string oldValue = null;
				if (m_csbConnectionStringBuilder.ContainsKey(parametrName))
				{
					oldValue = Convert.ToString(m_csbConnectionStringBuilder[parametrName]);
					if (oldValue != parametrValue)
					{
						m_csbConnectionStringBuilder[parametrName] = parametrValue;
					}
					else
					{
						call = false;
					}
				}
				else
				{
					m_csbConnectionStringBuilder.Add (parametrName, parametrValue);
				}

				if (call)
				{
					OnPropertyChanged(new PropertyChangedEventArgs(parametrName));
				}
			}

			/// <summary>
			/// Returns connection parameter value for the given parameter name
			/// </summary>
			/// <param name="parametrName">Name of the parameter</param>
			private string GetConnectionParametrValue(string parametrName)
			{
				// TryGetValue leaves the value null when the key is absent, so missing keys come
				// back as null rather than throwing.
				object parametrValue = null;
				m_csbConnectionStringBuilder.TryGetValue(parametrName,out parametrValue);

				return (string)parametrValue;
			}

			/// <summary>
			/// Shows a modal open-file dialog whose filter follows DSNType and which accepts only
			/// existing files. It returns the chosen path, or an empty string when the user cancels
			/// or the dialog fails; errors are reported, not thrown.
			/// </summary>
			public string GetNewFileDSN()
			{
				string filename = string.Empty;

				try
				{
					OpenFileDialog ofd = new OpenFileDialog();
				 	ofd.AddExtension = true;
					ofd.CheckFileExists = true;
					ofd.CheckPathExists = true;
                    if (m_dstDatasourceType == DataService.ESCSDSNType.scsFileDSN)
					{
						ofd.Filter = "ODBC File data source (*.dsn)|*.dsn|All Files (*.*)|*.*";
					}
					else
					{
						ofd.Filter = "Access File data source (*.mdb,*.accdb)|*.accdb|All Files (*.*)|*.*";
					}
					ofd.FilterIndex = 1;
					ofd.RestoreDirectory = true;
					ofd.Title = "Select the location of the File DSN";
					ofd.FileName = string.Empty;
					System.Windows.Forms.DialogResult res = ofd.ShowDialog();
					if (res != System.Windows.Forms.DialogResult.Cancel && !string.IsNullOrEmpty(ofd.FileName))
					{
						filename = ofd.FileName;
					}
				}
				catch(Exception exe)
				{
					ExceptionProcessor.Process(new ApplicationException("Unexpected Error",exe));
				}
				return filename;
			}

			/// <summary>
			/// Sets DSN Type based on the value of CNType parameter in the connection string
			/// </summary>
			private void SetDSNType()
			{
				// CNType is read as an unsigned number and cast to the enum, so a value of 2
				// becomes the member with value 2, and a number matching no member is kept as is.
				// A missing key falls back to scsCustom. So does text such as abc or a negative
				// number, because Convert.ToUInt32 throws on them.
				if (m_csbConnectionStringBuilder.ContainsKey(STR_CNTYPE_KEY))
				{
					try
					{
                        m_dstDatasourceType = (SimpleCoverSheet.Designer.Services.DataService.ESCSDSNType)(Convert.ToUInt32(m_csbConnectionStringBuilder[STR_CNTYPE_KEY]));
					}
					catch
					{
                        m_dstDatasourceType = SimpleCoverSheet.Designer.Services.DataService.ESCSDSNType.scsCustom;
					}
				}
				else
				{
			    	m_dstDatasourceType = SimpleCoverSheet.Designer.Services.DataService.ESCSDSNType.scsCustom;
				}
			}

			/// <summary>
			/// TypeDescriptor is asked with noCustomTypeDesc true, so it reflects over the class
			/// instead of calling back into GetProperties, which would return the still-null
			/// collection. Browsable properties are wrapped in DisplayNamePropertyDescriptor; the
			/// others are added unchanged.
			/// </summary>
			private void CreatePropertyDescriptorCollection()
			{
				m_propsCollection = new PropertyDescriptorCollection(null);

				PropertyDescriptorCollection originalCol = TypeDescriptor.GetProperties(this, true);

				foreach (PropertyDescriptor desc in originalCol)
				{
					PropertyDescriptor descriptor = desc; 
					if (desc.IsBrowsable)
					{
						descriptor = new DisplayNamePropertyDescriptor(desc);
					}

					m_propsCollection.Add(descriptor);
				}
			}
			#endregion
		#endregion

			#region INotifyPropertyChanged Members

			/// <summary>
			/// <para>Occurs when a property value changes.</para>
			/// </summary>
			public event PropertyChangedEventHandler PropertyChanged;

			#endregion

			#region IXmlSerializable Members

			/// <summary>
			/// Returning null is allowed by IXmlSerializable and means no schema is provided.
			/// </summary>
			public XmlSchema GetSchema()
			{
				return null;
			}

			/// <summary>
			/// <para>Creates an object from its XML representation.</para> 
			/// </summary>
			/// <param name="reader">The XmlReader stream from which the object is 
			/// deserialized.</param>
			public void ReadXml(XmlReader reader)
			{
				// The reader arrives on the wrapper element; ReadStartElement consumes it, so Name
				// must be the first child. A document without a DatabaseType element makes the
				// next read throw, and the type becomes an empty string.
				reader.ReadStartElement();
				this.Name = reader.ReadElementString("Name");

                try
                {
                    DatabaseType = reader.ReadElementString(STR_DATABASE_TYPE_KEY);
                }
                catch (Exception )
                {
                    DatabaseType = "";
                }

                OdbcConnectionStringBuilder csbConnectionStringBuilder = new OdbcConnectionStringBuilder();
				reader.ReadStartElement("ConnectionString");
				// Each child element becomes one key, with its local name as the key and its text
				// as the value, until the closing ConnectionString tag.
				while (!(reader.LocalName == "ConnectionString" && reader.NodeType == XmlNodeType.EndElement))
				{
					string parametrName = reader.LocalName;
					string parametrValue = reader.ReadElementString();
					// Password values, matched case-insensitively against PWD or Password, are
					// decrypted when non-empty, undoing the encryption in WriteXml.
					if ((string.Compare(parametrName, STR_PASSWORD_KEY, true) == 0) || (string.Compare(parametrName, STR_OLEDB_PASSWORD_KEY, true) == 0))
					{
						if (!string.IsNullOrEmpty(parametrValue))
						{
							SimpleCoverSheetShared.EncryptionUtility eu = new SimpleCoverSheetShared.EncryptionUtility();
							parametrValue = eu.Decrypt(parametrValue); 
						}
					}
					
					// WriteXml strips spaces from key names, and these three exact lowercase names
					// are mapped back to their spaced forms; for example, initialcatalog becomes
					// initial catalog. The match is case-sensitive, so any other spelling is added
					// as written.
					if (parametrName.Equals("userid"))
						parametrName = "user id";

					if (parametrName.Equals("datasource"))
						parametrName = "data source";

					if (parametrName.Equals("initialcatalog"))
						parametrName = "initial catalog";

					csbConnectionStringBuilder.Add (parametrName, parametrValue);
				}
				reader.ReadEndElement();
				// Assigning through ConnectionString reruns type detection, the file checks and
				// the OLE DB probe, so loading may show dialogs. The setter keeps no incoming
				// string for the "Oracle" type, so the type read above is held back meanwhile.
				string sDatabaseType = DatabaseType;
				DatabaseType = null;
				this.ConnectionString = csbConnectionStringBuilder.ConnectionString;
				DatabaseType = sDatabaseType;
				// Closes the wrapper element entered by the first ReadStartElement.
				reader.ReadEndElement();
			}

			/// <summary>
			/// <para>Converts an object into its XML representation.</para>
			/// </summary>
			/// <param name="writer">The XmlWriter stream to which the object is serialized.</param>
			public void WriteXml(XmlWriter writer)
			{				
				// Writes children in the order ReadXml expects: Name, DatabaseType, then one
				// element per builder key inside ConnectionString. The wrapper element itself is
				// left to the caller.
				writer.WriteElementString("Name", this.Name);
				writer.WriteElementString(STR_DATABASE_TYPE_KEY, this.DatabaseType);
				writer.WriteStartElement("ConnectionString");
				foreach (string key in m_csbConnectionStringBuilder.Keys)
				{
					string keyValue = Convert.ToString(m_csbConnectionStringBuilder[key]);
					// Password values are encrypted before writing when non-empty; every other
					// value is written as plain text.
					if ((string.Compare(key, STR_PASSWORD_KEY, true) == 0) || (string.Compare(key, STR_OLEDB_PASSWORD_KEY, true) == 0))
					{
						if (!string.IsNullOrEmpty(keyValue))
						{
							SimpleCoverSheetShared.EncryptionUtility eu = new SimpleCoverSheetShared.EncryptionUtility();
							keyValue = eu.Encrypt(keyValue);
						}
					}
					// Spaces are removed because XML element names cannot contain them, so user id
					// is written as userid. ReadXml restores only userid, datasource and
					// initialcatalog.
					writer.WriteElementString(key.Replace(" ",""), keyValue);
				}
				writer.WriteEndElement();
			}

			#endregion

			#region ICustomTypeDescriptor Members

			/// <summary>
			/// These members delegate to TypeDescriptor with noCustomTypeDesc true, which skips
			/// this implementation and so avoids recursing into it.
			/// </summary>
			public AttributeCollection GetAttributes()
			{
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

			/// <summary>
			/// The attribute filter is ignored; the same prebuilt collection is returned for any
			/// filter.
			/// </summary>
			public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
			{
				return m_propsCollection;
			}

			public PropertyDescriptorCollection GetProperties()
			{
				return m_propsCollection;
			}

			/// <summary>
			/// Every descriptor is bound to this instance.
			/// </summary>
			public object GetPropertyOwner(PropertyDescriptor pd)
			{
				return this;
			}

			#endregion

	}
}
