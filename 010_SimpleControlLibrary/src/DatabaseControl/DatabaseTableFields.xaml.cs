/*
 * Reads the table and view names of a database and the columns of each into TableFields, a
 * dictionary from name to a sorted list of "column | type" strings, and copies the current Table's
 * list into FieldsAndTypes. LoadDsnDatabase, LoadSqlDatabase and LoadAccessDatabase each open a
 * connection their own way. All three share GetTableFields, which reads one table's column schema.
 * The DSN and SQL loaders fill columns only for active, selected or current tables and store empty
 * lists for the rest. Choosing a table in the combo box then fetches an empty list through
 * LastConnectionString and strips the types to fill Fields.
 */
using Microsoft.Win32;
using Simple.FileFunctions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Simple.ControlLibrary.DatabaseControl
{
	public partial class DatabaseTableFields : DatabaseBase
	{
		/// <summary>
		/// Empty until a DSN or SQL load stores its connection string; the selection handler skips
		/// the on-demand field lookup while it is still empty.
		/// </summary>
		private string _LastConnectionString = string.Empty;

		public DatabaseTableFields()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Get a Dictionary of database table names and field names
		/// </summary>
		/// <param name="dsnDataSource">DSN or FileDSN to get datasource</param>
		public void LoadDsnDatabase(string dsnDataSource, List<string> activeTables, string activeTable = "", bool readHidden = false)
		{
			// Create dictionary
			TableFields = new Dictionary<string, List<string>>();

			// Create and empty string list
			FieldsAndTypes = new List<string>();

			// Get connection string from dsn or file dsn
			string dsnValue = dsnDataSource;
			// An existing file is treated as a file DSN: "orders.dsn" on disk gives
			// "FILEDSN=orders.dsn", while a name like "Sales" gives "DSN=Sales".
			string connString = string.Empty;
			if (File.Exists(dsnValue))
			{
				connString = @"FILEDSN=" + dsnValue;
			}
			else
			{
				connString = @"DSN=" + dsnValue;
			}

			// ConnectDSN reports failure as a message string instead of throwing, so an empty
			// result means success.
			string result = ConnectDSN(connString, activeTables, activeTable);
			if (result.Length > 0)
			{
				MessageBox.Show(result, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}

		/// <summary>
		/// Returns an empty string on success or the exception message on failure, leaving
		/// TableFields as the caller set it when anything throws.
		/// </summary>
		private string ConnectDSN(string connString, List<string> ActiveTables, string selectedTable = "")
		{
			using (new WaitCursor())
			{
				string errorReturn = string.Empty;
				try
				{
					// Results are gathered here and only assigned to TableFields after the whole
					// load succeeds, so a failure never leaves a half-filled dictionary.
					Dictionary<string, List<string>> newFields = new Dictionary<string, List<string>>();
					// Open connection to database
					using (OdbcConnection conn = new OdbcConnection())
					{
						// Saved before opening, so the selection handler can later fetch fields
						// for tables that were loaded with an empty list.
						LastConnectionString = connString; // store for later
						conn.ConnectionString = connString;
						conn.Open();

						List<string> tableOrviewsList = new List<string>();

						// get schema for tables
						using (DataTable dtTables = conn.GetSchema("TABLES"))
						{
							foreach (DataRow row in dtTables.Rows)
							{
								// A name reported by both TABLES and VIEWS is kept once, so the
								// dictionary Add below cannot meet a duplicate key.
								if (!tableOrviewsList.Contains(row["TABLE_NAME"].ToString()))
									tableOrviewsList.Add(row["TABLE_NAME"].ToString());
							}
						}

						//get schema for views
						using (DataTable dtViews = conn.GetSchema("VIEWS"))
						{
							foreach (DataRow row in dtViews.Rows)
							{
								if (!tableOrviewsList.Contains(row["TABLE_NAME"].ToString()))
									tableOrviewsList.Add(row["TABLE_NAME"].ToString());
							}
						}

						tableOrviewsList.Sort();

						// get schema on selected table for columns
						foreach (string table in tableOrviewsList)
						{
							// Only active tables, the requested table and the current Table get
							// their columns read now; every other name gets a placeholder list.
							if (ActiveTables.Contains(table) || table == selectedTable || table == Table)
							{
								try
								{
									// If reading columns throws, the table is left out of the
									// dictionary entirely rather than stored with an empty list.
									newFields.Add(table, GetTableFields(connString, table));
								}
								catch
								{
									// unable to get list of fields - continue
									continue;
								}
							}
							else
							{
								// Add throws on a duplicate key; the empty catch drops the second
								// entry and keeps the first.
								try
								{
									// table is not active - load empty list
									newFields.Add(table, new List<string>());
								}
								catch { }
							}
						}

						conn.Close();
					}

					// Assign new values to public properties
					TableFields = newFields;
					// An existing Table choice survives a reload; selectedTable is used only when
					// nothing is chosen yet.
					if (string.IsNullOrEmpty(Table))
					{
						Table = selectedTable;
					}

					foreach (KeyValuePair<string, List<string>> table in TableFields)
					{
						if (table.Key == Table)
						{
							// If no key equals Table, FieldsAndTypes keeps the empty list the
							// caller created.
							FieldsAndTypes = new List<string>();
							FieldsAndTypes = table.Value.ToList();
						}
					}
				}
				catch (Exception myError)
				{
					errorReturn = myError.Message;
				}

				return errorReturn;
			}
		}

		/// <summary>
		/// Build dictionary based on Access database (.mdb and accdb)
		/// </summary>
		/// <param name="accessDatabasePath"></param>
		public void LoadAccessDatabase(string accessDatabasePath, string selectedTable = "")
		{
			using (new WaitCursor())
			{
				TableFields = new Dictionary<string, List<string>>();
				FieldsAndTypes = new List<string>();
				string myFile = "";
				// An empty path leaves myFile empty, and the File.Exists test below then skips all
				// loading.
				if (accessDatabasePath.Length > 0)
				{
					myFile = accessDatabasePath;
				}

				Dictionary<string, List<string>> newFields = new Dictionary<string, List<string>>();
				string mdbConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;" + "Data Source=" + myFile + ";User Id=admin;Password=;";
				string accdbConnString = @"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + myFile + ";Persist Security Info=False;";
				if ((myFile.Length > 0) && (File.Exists(myFile)))
				{
					try
					{
						string connString = string.Empty;
						// The extension match is exact and case-sensitive, so ".accdb" and any
						// other extension, including ".MDB", use the ACE provider.
						if (Path.GetExtension(myFile) == ".mdb")
						{
							connString = mdbConnString;
						}
						else
						{
							connString = accdbConnString;
						}

						using (var conn = new OleDbConnection(connString))
						{
							conn.Open();
							// OLE DB Tables restrictions are catalog, schema, table name and table
							// type; only the type is fixed here.
							string[] restrictions = new string[] { null, null, null, "TABLE" };
							var tables = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, restrictions).Rows.Cast<DataRow>().Select(row => row["TABLE_NAME"].ToString()).ToArray();

							restrictions = new string[] { null, null, null, "VIEW" };
							var views = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, restrictions).Rows.Cast<DataRow>().Select(row => row["TABLE_NAME"].ToString()).ToArray();

							List<string> combinedTablesAndViews = new List<string>();
							combinedTablesAndViews.AddRange(tables);
							combinedTablesAndViews.AddRange(views);
							combinedTablesAndViews.Sort();

							// Unlike the DSN and SQL loaders, every table and view gets its
							// columns read now, and a name present as both table and view makes
							// Add throw into the catch below.
							foreach (var tableOrView in combinedTablesAndViews)
							{
								newFields.Add(tableOrView, GetTableFields(connString, tableOrView));
							}

							TableFields = newFields;
							if (string.IsNullOrEmpty(Table))
							{
								Table = selectedTable;
							}

							foreach (KeyValuePair<string, List<string>> table in TableFields)
							{
								if (table.Key == Table)
								{
									FieldsAndTypes = new List<string>();
									FieldsAndTypes = table.Value.ToList();
								}
							}
						}
					}
					catch (Exception myError)
					{
						MessageBox.Show(myError.Message);
					}
				}
			}
		}

		private static List<string> GetTableFields(string connectionString, string item)
		{
			List<string> fields = new List<string>();
			// Strings naming a DSN, a file DSN or MySQL go through ODBC; all others are opened as
			// OLE DB connection strings.
			if ((connectionString.ToLower().StartsWith("dsn=")) || (connectionString.ToLower().StartsWith("filedsn=")) || (connectionString.ToLower().Contains("mysql")))
			{
				// Use ODBC connection - DSN
				using (OdbcConnection connection = new OdbcConnection(connectionString))
				{
					connection.Open();

					using (OdbcCommand command = new OdbcCommand())
					{
						bool isMySql = connection.Driver.Contains("myodbc");
						bool isOracle = (connection.ServerVersion.Contains("Oracle")) || (connection.Driver.Contains("SQORA"));
						command.Connection = connection;
						// MySQL and Oracle get the bare name; other servers get it bracketed with
						// "]" doubled, so "Order]s" becomes "[Order]]s]".
						if ((isMySql) || (isOracle))
						{
							command.CommandText = "SELECT * FROM " + item;
						}
						else
						{
							command.CommandText = "SELECT * FROM [" + item.Replace("]", "]]") + "]";
						}

						// SingleRow keeps the query to at most one row; only the reader's schema
						// table is used.
						using (OdbcDataReader reader = command.ExecuteReader(CommandBehavior.SingleRow))
						{
							foreach (DataRow dataRow in reader.GetSchemaTable().Rows)
							{
								string name = dataRow[0].ToString();
								// In a reader schema table column 0 is ColumnName and column 5 is
								// DataType, so an integer ID column yields "ID | Int32".
								string type = dataRow[5].ToString().Replace("System.", string.Empty);
								fields.Add($"{name} | {type}");
							}
							command.Cancel();
							reader.Close();
						}

						// Sorting the combined string orders entries by column name first.
						fields.Sort();
					}
				}
			}
			else if (!connectionString.ToLower().Contains("mysql"))
			{
				// Use OLEDB connection - Connection String
				using (OleDbConnection connection = new OleDbConnection(connectionString))
				{
					connection.Open();

					using (OleDbCommand command = new OleDbCommand())
					{
						command.Connection = connection;
						// TableDirect hands the name to the provider as a table to open, so no SQL
						// text or quoting is built.
						command.CommandType = CommandType.TableDirect;
						command.CommandText = item;

						using (OleDbDataReader reader = command.ExecuteReader(CommandBehavior.SingleRow))
						{
							foreach (DataRow dataRow in reader.GetSchemaTable().Rows)
							{
								string name = dataRow[0].ToString();
								string type = dataRow[5].ToString().Replace("System.", string.Empty);
								fields.Add($"{name} | {type}");
							}
						}

						fields.Sort();
					}
				}
			}

			// Columns come back sorted, the same shape the loaders store in TableFields.
			return fields;
		}

		public string LastConnectionString
		{
			get
			{
				return _LastConnectionString;
			}
			set
			{
				_LastConnectionString = value;
			}
		}

		/// <summary>
		/// Get a Dictionary of database table names and field names
		/// </summary>
		/// <param name="sqlConnectionString">SQL Server Connection string to get datasource</param>
		public void LoadSqlDatabase(string sqlConnectionString, List<string> ActiveTables, string selectedTable = "")
		{
			using (new WaitCursor())
			{
				// Create dictionary
				TableFields = new Dictionary<string, List<string>>();

				// Determine if mySql
				bool isMySql = sqlConnectionString.Contains("MySQL");

				Dictionary<string, List<string>> newFields = new Dictionary<string, List<string>>();
				try
				{
					LastConnectionString = sqlConnectionString;

					// Open connection to database
					if (isMySql)
					{
						using (OdbcConnection conn = new OdbcConnection(sqlConnectionString))
						{
							conn.Open();

							// get schema for tables
							using (DataTable tabSchema = conn.GetSchema("TABLES", new[] { null, "dbo", null }))
							{
								// get schema for views
								using (DataTable viewSchema = conn.GetSchema("VIEWS", new[] { null, "dbo", null }))
								{
									// create string list
									List<string> combinedTablesAndViews = new List<string>();

									// select all tables in the database
									string[] tables = tabSchema.Rows.Cast<DataRow>()
									   .Select(row => row["TABLE_NAME"].ToString())
									   .ToArray();

									// select all views in the database
									string[] views = viewSchema.Rows.Cast<DataRow>()
									   .Select(row => row["TABLE_NAME"].ToString())
									   .ToArray();

									combinedTablesAndViews.AddRange(tables);
									combinedTablesAndViews.AddRange(views);
									combinedTablesAndViews.Sort();

									// get schema on selected table for columns
									foreach (string table in combinedTablesAndViews)
									{
										if (ActiveTables.Contains(table) || table == selectedTable || table == Table)
										{
											try
											{
												newFields.Add(table, GetTableFields(sqlConnectionString, table));
											}
											catch
											{
												// unable to get list of fields - continue
												continue;
											}
										}
										else
										{
											try
											{
												// table is not active - load empty list
												newFields.Add(table, new List<string>());
											}
											catch { }
										}
									}
								}
							}
						}
					}
					else
					{
						using (OleDbConnection conn = new OleDbConnection(sqlConnectionString))
						{
							conn.Open();

							// Oracle is recognised from the server version or from the provider
							// names MSDAORA or OraOLEDB in the connection string.
							bool isOracle = conn.ServerVersion.ToLower().Contains("oracle") || conn.ConnectionString.ToLower().Contains("msdaora") || conn.ConnectionString.ToLower().Contains("oraoledb");

							List<string> tablesAndViews = new List<string>();
							if (isOracle)
							{
								// Oracle's user_tables lists tables owned by the current user,
								// while all_views lists every view the user can see; Oracle
								// returns the column names in upper case, hence "TABLE_NAME" and
								// "VIEW_NAME".
								using (OleDbCommand tablesCommand = new OleDbCommand("SELECT table_name FROM user_tables", conn))
								{
									using (OleDbDataReader tablesReader = tablesCommand.ExecuteReader())
									{
										DataTable dtTables = new DataTable();
										dtTables.Load(tablesReader);

										foreach (DataRow row in dtTables.Rows)
										{
											try
											{
												tablesAndViews.Add(row["TABLE_NAME"].ToString());
											}
											catch
											{
												//continue
											}
										}
									}
								}

								using (OleDbCommand tablesCommand = new OleDbCommand("SELECT view_name FROM all_views", conn))
								{
									using (OleDbDataReader tablesReader = tablesCommand.ExecuteReader())
									{
										DataTable dtTables = new DataTable();
										dtTables.Load(tablesReader);

										foreach (DataRow row in dtTables.Rows)
										{
											try
											{
												tablesAndViews.Add(row["VIEW_NAME"].ToString());
											}
											catch
											{
												//continue
											}
										}
									}
								}
							}
							else
							{
								// get schema for tables
								DataTable tabSchema = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });

								// get schema for views
								DataTable viewSchema = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "VIEW" });

								// select all tables in the database
								string[] tables = tabSchema.Rows.Cast<DataRow>()
								   .Select(row => row["TABLE_NAME"].ToString())
								   .ToArray();

								// select all views in the database
								string[] views = viewSchema.Rows.Cast<DataRow>()
								   .Select(row => row["TABLE_NAME"].ToString())
								   .ToArray();

								tablesAndViews.AddRange(tables);
								tablesAndViews.AddRange(views);
							}

							// No duplicate check is made here, so a name appearing twice has its
							// second Add swallowed by the empty catch below.
							tablesAndViews.Sort();

							// get schema on selected table for columns
							foreach (string table in tablesAndViews)
							{
								if (ActiveTables.Contains(table) || table == selectedTable || table == Table)
								{
									try
									{
										newFields.Add(table, GetTableFields(sqlConnectionString, table));
									}
									catch (Exception)
									{
										// unable to get list of fields - continue
										continue;
									}
								}
								else
								{
									try
									{
										// table is not active - load empty list
										newFields.Add(table, new List<string>());
									}
									catch { }
								}
							}
						}
					}
				}
				catch (Exception myError)
				{
					// Returning here skips the assignments below, leaving TableFields as the empty
					// dictionary set at the start.
					MessageBox.Show(myError.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
					return;
				}

				// Assign new values to public properties
				TableFields = newFields;
				if (string.IsNullOrEmpty(Table))
				{
					Table = selectedTable;
				}

				foreach (KeyValuePair<string, List<string>> table in TableFields)
				{
					if (table.Key == Table)
					{
						FieldsAndTypes = new List<string>();
						FieldsAndTypes = table.Value.ToList();
					}
				}
			}
		}

		/// <summary>
		/// Shows a background worker's Result as an error message.
		/// </summary>
		private static void ShowErrorMessage(RunWorkerCompletedEventArgs a)
		{
			MessageBox.Show(a.Result.ToString(), "Error", MessageBoxButton.OK, MessageBoxImage.Error);
		}

		#region Dependency properties

		/// <summary>
		/// The default of -1 is the WPF value for no selected item.
		/// </summary>
		public static readonly DependencyProperty TableSelectedIndexProperty = DependencyProperty.Register("TableSelectedIndex", typeof(int), typeof(DatabaseTableFields), new FrameworkPropertyMetadata(-1));

		/// <summary>
		/// Current selected table item index.
		/// </summary>
		public int TableSelectedIndex
		{
			get { return (int)GetValue(TableSelectedIndexProperty); }
			set { SetValue(TableSelectedIndexProperty, value); }
		}

		/// <summary>
		/// The default dictionary instance in the metadata is shared by every control that has not
		/// set its own; the loaders always assign a new dictionary rather than adding to it.
		/// </summary>
		public static readonly DependencyProperty TableFieldsProperty = DependencyProperty.Register("TableFields", typeof(Dictionary<string, List<string>>), typeof(DatabaseTableFields), new FrameworkPropertyMetadata(new Dictionary<string, List<string>>()));

		/// <summary>
		/// Current table.
		/// </summary>
		public Dictionary<string, List<string>> TableFields
		{
			get { return (Dictionary<string, List<string>>)GetValue(TableFieldsProperty); }
			set { SetValue(TableFieldsProperty, value); }
		}

		#endregion Dependency properties

		#region Events

		/// <summary>
		/// Table selection changed event handler.
		/// </summary>
		public event RoutedEventHandler TableSelected;

		#endregion Events

		/// <summary>
		/// Updates Table, FieldsAndTypes and Fields for the chosen dictionary entry, reading
		/// columns from the database when the entry holds only a placeholder list.
		/// </summary>
		private void CboxTables_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (e.AddedItems != null && e.AddedItems.Count > 0)
			{
				KeyValuePair<string, List<string>> item = new KeyValuePair<string, List<string>>();
				try
				{
					item = ((KeyValuePair<string, List<string>>)e.AddedItems[0]);
					Table = item.Key;

					// An empty list marks a table whose columns were not read during the load; the
					// fetched list is not written back, so selecting it again queries the database
					// again.
					if (item.Value.Count == 0)
					{
						// no fields exist - attempt to get it from the database
						if (_LastConnectionString != string.Empty)
							// attempt to get field list
							FieldsAndTypes = GetTableFields(_LastConnectionString, item.Key);
					}
					else
					{
						// A copy keeps later changes to FieldsAndTypes from altering the list
						// stored in TableFields.
						FieldsAndTypes = new List<string>(item.Value);
					}

					List<string> strippedDownFields = new List<string>();
					Fields = new List<string>();
					foreach (var field in FieldsAndTypes)
					{
						// "ID | Int32" splits into "ID " and " Int32", and the trimmed first part
						// "ID" is kept.
						string[] parts = field.Split('|');
						if (parts.Count() > 0)
						{
							strippedDownFields.Add(parts[0].Trim());
						}
					}
					// With no fields, Fields stays the empty list assigned above.
					if (strippedDownFields.Count > 0)
					{
						Fields = strippedDownFields;
					}
				}
				catch { }
			}
		}
	}
}
