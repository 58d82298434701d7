/*
 * Wraps the native ODBC driver manager through P/Invoke to list data source names, installed
 * drivers and SQL Server instances found by browse-connect, and to build a connection string
 * through a driver's connect dialog. Each public helper allocates an environment handle, sets ODBC
 * version 3, allocates a connection handle where needed, calls the API, and frees the handles in a
 * finally block, connection before environment. Returned lengths are clipped to the StringBuilder
 * capacity passed in. At type initialization the driver list is read once to choose the Access
 * driver prefix.
 */
using System;
using System.Diagnostics;
using System.Collections;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Data.Odbc;
using System.Reflection;

using SimpleCoversheet.Controls.Utils;
using SimpleCoversheet.Controls.Localization;

namespace DataService
{
    // Exposes managed wrapper around ODBC 3.0 API
    // based on structures from Odbc32.h and SqlExt.h
    public class Odbc
    {
        // Connection strings
        public const string CONNECTION_STRING_BASE_SYSTEM_DSN = "DSN=";
        public const string CONNECTION_STRING_BASE_FILE_DSN = "FileDSN=";
        public const string CONNECTION_STRING_BASE_START_ACCESS_FILE = "FIL=MS Access;";

        /// <summary>
        /// Set by GetMsAccessDatabaseString during type initialization. It must stay declared
        /// before CONNECTION_STRING_BASE_ACCESS_FILE, because static initializers run in text
        /// order, and a later false initializer would overwrite the true set there.
        /// </summary>
        public static bool HasACCDB_Access2007Support = false;
        /// <summary>
        /// Computed once when the class is first used, by enumerating drivers; if GetDrivers
        /// returns nothing, for example after a reported failure, the prefix names the .mdb-only
        /// driver.
        /// </summary>
        public static string CONNECTION_STRING_BASE_ACCESS_FILE = GetMsAccessDatabaseString();

        /// <summary>
        /// Picks the .mdb/.accdb driver only when its exact description is among the installed
        /// drivers; the comparison is exact and case-sensitive.
        /// </summary>
        private static string GetMsAccessDatabaseString()
        {
            string[] drivers = GetDrivers();
            var msaccessDriver = Odbc.MSAccess;
            for (int i = 0; i < drivers.Length; i++)
            {
                if (drivers[i] == Odbc.MSAccess2007)
                {
                    msaccessDriver = Odbc.MSAccess2007;
                    HasACCDB_Access2007Support = true;
                    break;
                }
            }

            // The tripled braces emit literal braces around the driver name, giving for example
            // FIL=MS Access;Driver={Microsoft Access Driver (*.mdb)};DBQ= with the database path
            // left to follow DBQ=.
            return $"{CONNECTION_STRING_BASE_START_ACCESS_FILE}Driver={{{msaccessDriver}}};DBQ=";
        }

        // Supported database name defines
        public const string MSAccess        = "Microsoft Access Driver (*.mdb)";
        /// <summary>
        /// These must match driver descriptions from SQLDrivers character for character, since
        /// GetMsAccessDatabaseString compares them with ==.
        /// </summary>
        public const string MSAccess2007    = "Microsoft Access Driver (*.mdb, *.accdb)";
        public const string MSExcel         = "Microsoft Excel Driver (*.xls)";
        public const string MSText          = "Microsoft Text Driver (*.txt; *.csv)";
        public const string MSdBase         = "Microsoft dBase Driver (*.dbf)";
        public const string MSdBaseVFP      = "Microsoft dBase VFP Driver (*.dbf)";
        public const string MSFoxPro        = "Microsoft FoxPro VFP Driver (*.dbf)";
        public const string MSParadox       = "Microsoft Paradox Driver (*.db)";
        public const string MSOracle        = "Microsoft ODBC for Oracle";
        /// <summary>
        /// GetServers also passes this text unchanged as the browse input string.
        /// </summary>
        public const string MSSQLServer     = "SQL Server";

        // Common constant values
        private const short NTS             = -3;         // Nul Terminated String
        private const short BUFFER_SIZE     = 1024;     // Buffer size for string operations
        /// <summary>
        /// Passed to the API as a short buffer length, so these sizes must stay within short's
        /// range; this one is already at its maximum, 32767.
        /// </summary>
        private const short SERVER_SIZE     = 32767;     // Buffer size for Server fetching
        /// <summary>
        /// Message buffer size used by IsSqlError when reading diagnostic records.
        /// </summary>
        private const short ERROR_SIZE      = 512;      // Buffer size for Error fetching

        // Used to store previous error info

        public static ArrayList SqlErrors;

        #region ODBC API & Type definitions
        /// <summary>
        /// Handle kinds for SQLAllocHandle and SQLFreeHandle, with values following the ODBC
        /// headers.
        /// </summary>
        private enum SqlHandle : short
        {
            Env = 1,
            Dbc = 2,
            Stmt = 3,
            Desc = 4
        }

        private enum SqlVersion : int
        {
            Odbc2 = 2,
            Odbc3 = 3
        }

        private enum SqlAttr : int
        {
            OdbcVersion = 200
        }

        /// <summary>
        /// Values mirror the ODBC return codes; NeedData is the normal result of an incomplete
        /// SQLBrowseConnect, and NoData ends the enumeration loops.
        /// </summary>
        private enum SqlReturn : short
        {
            Success = 0,
            SuccessWithInfo = 1,
            NeedData = 99,
            NoData = 100,
            Error = -1,
            InvalidHandle = -2
        }

        /// <summary>
        /// First lists user and system sources together, FirstUser and FirstSystem restrict the
        /// list, and Next continues from the previous call.
        /// </summary>
        public enum SqlFetch : short
        {
            Next = 1,
            First = 2,
            Absolute = 5,
            Relative = 6,
            FirstUser = 31,
            FirstSystem = 32
        }

        /// <summary>
        /// Completion mode for SQLDriverConnect: NoPrompt never shows a dialog, Complete prompts
        /// only when the string lacks needed information, Prompt always prompts, and
        /// CompleteRequired prompts only for required fields.
        /// </summary>
        public enum SqlDriver : int
        {
            NoPrompt = 0,
            Complete = 1,
            Prompt = 2,
            CompleteRequired = 3
        }

        /// <summary>
        /// Declared without a CharSet, so strings and StringBuilders marshal as ANSI text.
        /// </summary>
        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLAllocHandle(SqlHandle HandleType, IntPtr InputHandle, out IntPtr OutputHandle);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLSetEnvAttr(IntPtr EnvironmentHandle, SqlAttr Attribute, IntPtr ValuePtr, int StrLength);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLDataSources(IntPtr EnvironmentHandle, SqlFetch Direction, StringBuilder ServerName,
                                                       short BufferLength1, out short NameLength1Ptr, StringBuilder Description,
                                                       short BufferLength2, out short NameLength2Ptr);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLDrivers(IntPtr EnvironmentHandle, SqlFetch Direction, StringBuilder DriverDescription,
                                                   short BufferLength1, out short DescriptionLengthPtr, StringBuilder DriverAttributes,
                                                   short BufferLength2, out short AttributesLengthPtr);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLBrowseConnect(IntPtr ConnectionHandle, string InConnectionString, short StringLength1,
                                                         StringBuilder OutConnectionString, short BufferLength, out short StringLength2Ptr);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLDriverConnect(IntPtr ConnectionHandle, IntPtr hWnd, string InConnectionString,
                                                         short StringLength1, StringBuilder OutConnectionString, short BufferLength,
                                                         out short StringLength2Ptr, SqlDriver DriverCompletion);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLDisconnect(IntPtr ConnectionHandle);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLFreeHandle(SqlHandle HandleType, IntPtr Handle);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLGetDiagRec(SqlHandle HandleType, IntPtr Handle, short RecNumber,
                                                      StringBuilder SqlState, out int NativeErrorPtr, StringBuilder MessageText,
                                                      short BufferLength, out short TextLengthPtr);

        [DllImport("odbc32.dll")]
        private static extern SqlReturn SQLGetDiagField(SqlHandle HandleType, IntPtr Handle, short RecNumber, short DiagIdentifier,
                                                        IntPtr DiagInfoPtr, short BufferLength, out short StringLengthPtr);

        /// <summary>
        /// Supplies a parent window for the driver dialog when GetConnection receives no handle.
        /// </summary>
        [DllImport("User32.dll")]
        private static extern IntPtr GetDesktopWindow();
        #endregion

        #region Helper Functions

        // Simple call - returns all data sources (user and system)
        public static string[] GetDSN()
        {
            // First makes SQLDataSources return user and system sources together.
            return GetDSN(SqlFetch.First);
        }

        // Return array of system DSN
        // ... or (if parameter required) file DSN or even list of datasources (user or system)
        public static string[] GetDSN(SqlFetch direction)
        {
            // Temporary collection to modify data
            ArrayList DSN = new ArrayList();

            // Is status ok during processing ?
            SqlReturn retcode;

            // Allocate an environment handle
            IntPtr hEnv = IntPtr.Zero;

            // There is no catch here, so an exception from the native calls propagates after the
            // finally frees the handle; the other helpers instead report it and return what they
            // have.
            try
            {
                // ODBC 3.0 reqired
                if (IsSqlSuccess(SQLAllocHandle(SqlHandle.Env, IntPtr.Zero, out hEnv)) &&
                    IsSqlSuccess(SQLSetEnvAttr(hEnv, SqlAttr.OdbcVersion, (IntPtr)SqlVersion.Odbc3, 0)))
                {
                    // Local Variables

                    // Server Names
                    // dynamically sized
                    StringBuilder nameBuffer = new StringBuilder(BUFFER_SIZE);
                    StringBuilder descriptionBuffer = new StringBuilder(BUFFER_SIZE);
                    // The capacities are read back from the builders rather than taken from
                    // BUFFER_SIZE, since StringBuilder may reserve more than requested; the cast
                    // to short matches the API's buffer length type.
                    short nameCapacity = (short)nameBuffer.Capacity, descriptionCapacity = (short)descriptionBuffer.Capacity;

                    // Variables for length retrieval
                    short nameLength, descriptionLength;

                    // Initialize start position of Direction
                    switch (direction)
                    {
                        case SqlFetch.First:
                        case SqlFetch.FirstSystem:
                        case SqlFetch.FirstUser:
                            break;
                        // Any other direction, such as Next, is replaced by First, so the
                        // enumeration always starts from the beginning.
                        default:
                            direction = SqlFetch.First;
                            break;
                    }

                    // Fetch all data source names
                    while (IsSqlSuccess(retcode =
                                        SQLDataSources(hEnv, direction, nameBuffer, nameCapacity, out nameLength,
                                                       descriptionBuffer, descriptionCapacity, out descriptionLength)))
                    {
                        // Every call after the first continues with Next; the loop ends when
                        // SQLDataSources returns NoData or any failure code.
                        direction = SqlFetch.Next;
                        // When the name is longer than the buffer, nameLength exceeds the capacity,
                        // so the whole buffer contents are taken instead of nameLength characters.
                        DSN.Add(nameBuffer.ToString(0, (nameCapacity > nameLength) ? nameLength : nameBuffer.Length));
                    }
                }
            }
            finally
            {
                // Free environment handle
                if (hEnv != IntPtr.Zero)
                {
                    // This also runs when allocation succeeded but setting the version failed,
                    // since hEnv is then non-zero.
                    SQLFreeHandle(SqlHandle.Env, hEnv);
                }
            }

            // Return collection of strings
            return (string[]) DSN.ToArray(typeof (string));
        }

        // Return list of available drivers
        public static string[] GetDrivers()
        {
            // Temporary collection to modify data
            ArrayList ODBCDrivers = new ArrayList();

            // Allocate an environment handle
            var hEnv = IntPtr.Zero;

            // Exceptions are wrapped in an ApplicationException and passed to
            // ExceptionProcessor.Process, and the drivers collected so far are still returned;
            // this also runs during type initialization through GetMsAccessDatabaseString.
            try
            {
                // ODBC 3.0 reqired
                if (IsSqlSuccess(SQLAllocHandle(SqlHandle.Env, IntPtr.Zero, out hEnv)) &&
                    IsSqlSuccess(SQLSetEnvAttr(hEnv, SqlAttr.OdbcVersion, (IntPtr) SqlVersion.Odbc3, 0)))
                {
                    var direction = SqlFetch.First;

                    // Server Names
                    // dynamically sized
                    var nameBuffer = new StringBuilder(BUFFER_SIZE);
                    var srdes = new StringBuilder(BUFFER_SIZE);
                    var nameCapacity = (short) nameBuffer.Capacity;
                    
                    // Variables for length retrieval
                    short nameLength;
                    var sbrec = (short) srdes.Capacity;
                    short slen2;

                    // Fetch all data source names
                    while (IsSqlSuccess(SQLDrivers(hEnv, direction, nameBuffer, nameCapacity, out nameLength, srdes, sbrec, out slen2)))
                    {
                        direction = SqlFetch.Next;
                        // A 35-character description gives nameLength 35, below the capacity, so
                        // exactly 35 characters are kept.
                        ODBCDrivers.Add(nameBuffer.ToString(0, (nameCapacity > nameLength) ? nameLength : nameBuffer.Length));
                    }
                }
            }
            catch(Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_UnexpectedErrorOccured, ex));
            }
            finally
            {
                // Free environment handle
                if (hEnv != IntPtr.Zero)
                {
                    SQLFreeHandle(SqlHandle.Env, hEnv);
                }
            }

            // Return collection of strings
            return (string[]) ODBCDrivers.ToArray(typeof (string));
        }

        // Return collection of servers available via BROWSE
        public static string[] GetServers()
        {
            // Temporary collection to modify data
            ArrayList srvs = new ArrayList();

            // Allocate handles
            IntPtr
                hEnv = IntPtr.Zero,
                hDbc = IntPtr.Zero;

            // The three allocations short-circuit, so a failure at any step skips the browse, and
            // the finally frees whichever handles were created.
            try
            {
                // ODBC 3.0 reqired
                if (IsSqlSuccess(SQLAllocHandle(SqlHandle.Env, IntPtr.Zero, out hEnv)) &&
                    IsSqlSuccess(SQLSetEnvAttr(hEnv, SqlAttr.OdbcVersion, (IntPtr) SqlVersion.Odbc3, 0)) &&
                    IsSqlSuccess(SQLAllocHandle(SqlHandle.Dbc, hEnv, out hDbc))
                    )
                {
                    // Local Variables

                    // Connection String
                    var outBuffer = new StringBuilder(SERVER_SIZE);
                    var outCapacity = (short) outBuffer.Capacity;
                    short outLength = 0;

                    // Status
                    SqlReturn retcode;

                    // The input string is the SQL Server driver description as it stands, with its
                    // length in characters.
                    retcode = SQLBrowseConnect(hDbc, MSSQLServer, (short) MSSQLServer.Length, outBuffer, outCapacity, out outLength);

                    // NeedData is the normal answer to a first browse step, so it counts as
                    // success here; outLength of zero means nothing was returned.
                    if (((IsSqlSuccess(retcode) || retcode == SqlReturn.NeedData)) && (outLength > 0))
                    {
                        string s = outBuffer.ToString(0, (outCapacity > outLength) ? outLength : outBuffer.Length);

                        // Regular expression to find tokens
                        const string tok = @"Server={(?'Server'.*?)}";

                        // Find required info in connection string
                        MatchCollection matches = Regex.Matches(s, tok,
                                                                RegexOptions.Singleline | RegexOptions.IgnoreCase);

                        // The lazy pattern captures the text inside each Server={...} pair, and
                        // splitting on commas with trimming turns Server={A, B} into two entries,
                        // A and B.
                        foreach (Match match in matches)
                        {
                            string[] v = match.Result("${Server}").Split(',');
                            for (int i = 0; i < v.Length; i++)
                                srvs.Add(v[i].Trim());
                        }

                        // Finish browse request
                        SQLDisconnect(hDbc);
                    }
                }
            }
            catch(Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_UnexpectedErrorOccured, ex));
            }
            finally
            {
                // Free all handles
                if (hDbc != IntPtr.Zero)
                {
                    // The connection handle is freed before the environment handle it was
                    // allocated from, as ODBC requires child handles to be released first.
                    SQLFreeHandle(SqlHandle.Dbc, hDbc);
                }

                if (hEnv != IntPtr.Zero)
                {
                    SQLFreeHandle(SqlHandle.Env, hEnv);
                }
            }

            // Return collection of strings
            return (string[]) srvs.ToArray(typeof (string));
        }

        // Return connection string from selected driver
        // Simple call - without parameters
        public static string GetConnection(IntPtr hWnd, string driver)
        {
            // Complete lets the driver prompt only for missing connection details.
            return GetConnection(hWnd, driver, SqlDriver.Complete);
        }

        // Return connection string from selected driver
        public static string GetConnection(IntPtr hWnd, string driver, SqlDriver sd)
        {
            // Local Variables
            string OutCS = string.Empty;

            // Allocate handles
            var hEnv = IntPtr.Zero;
            var hDbc = IntPtr.Zero;

            try
            {
                // ODBC 3.0 reqired
                if (IsSqlSuccess(SQLAllocHandle(SqlHandle.Env, IntPtr.Zero, out hEnv)) &&
                    IsSqlSuccess(SQLSetEnvAttr(hEnv, SqlAttr.OdbcVersion, (IntPtr) SqlVersion.Odbc3, 0)) &&
                    IsSqlSuccess(SQLAllocHandle(SqlHandle.Dbc, hEnv, out hDbc))
                    )
                {
                    // Local Variables

                    // Connection String
                    var outBuffer = new StringBuilder(BUFFER_SIZE);
                    var outCapacity = (short) outBuffer.Capacity;
                    short outLength = 0;

                    // Status
                    SqlReturn retcode;

                    // Fix window handle if not set
                    if (hWnd == IntPtr.Zero) hWnd = GetDesktopWindow();

                    // A null driver becomes an empty string, so its Length can be passed to the
                    // API.
                    if (driver == null)
                        driver = string.Empty;

                    // The result is kept only when the call succeeds and returns text; a cancelled
                    // dialog or any failure leaves OutCS empty.
                    if (
                        IsSqlSuccess(
                            retcode = SQLDriverConnect(hDbc, hWnd, driver, (short) driver.Length, outBuffer, outCapacity, out outLength, sd)) &&
                        (outLength > 0)
                        )
                    {
                        // If the driver reported a length at or beyond the buffer capacity, the
                        // whole buffer is taken instead.
                        OutCS = outBuffer.ToString(0, (outCapacity > outLength) ? outLength : outBuffer.Length);

                        // Finish browse request
                        SQLDisconnect(hDbc);
                    }
                }
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_UnexpectedErrorOccured, ex));
            }
            finally
            {
                // Free all handles
                if (hDbc != IntPtr.Zero)
                {
                    SQLFreeHandle(SqlHandle.Dbc, hDbc);
                }

                if (hEnv != IntPtr.Zero)
                {
                    SQLFreeHandle(SqlHandle.Env, hEnv);
                }
            }

            // An empty string means no connection string was obtained, whether through failure, an
            // exception or cancellation.
            return OutCS;
        }
        #endregion

        #region Util Functions
        // Successful return check
        static bool IsSqlSuccess(SqlReturn sr)
        {
            // Only the two success codes count; NeedData, NoData and error codes all return false.
            return (sr == SqlReturn.Success) || (sr == SqlReturn.SuccessWithInfo);
        }

        // Fetch ODBC error
        static bool IsSqlError(SqlHandle HandleType, IntPtr Handle, SqlReturn sr)
        {
            // Local variables

            SqlReturn retcode; // ODBC API return code
            // Room for the five-character SQLSTATE plus its terminator.
            StringBuilder sqlStateBuffer = new StringBuilder(8); // SQLState
            StringBuilder messageBuffer = new StringBuilder(ERROR_SIZE); // Error Text
            string sqlState = string.Empty; // trimmed sqlStateBuffer
            string sqldesc;

            // Contains the specific error number
            int nativeError = 0;
            short messageCapacity = (short) messageBuffer.Capacity; // Error Text length
            short messageLength = 0; // Actual error info length

            // Counter of total errors occured
            short i = 0;

            // Initialize ArrayList SqlErrors
            SqlErrors = new ArrayList();

            // Must be error
            if (IsSqlSuccess(sr)) return false;

            // Process all avaliable errors
            while (IsSqlSuccess(retcode = SQLGetDiagRec(HandleType, Handle, ++i, sqlStateBuffer, out nativeError, messageBuffer, messageCapacity, out messageLength)))
            {
                // Diagnostic records are numbered from 1, which the pre-increment provides, and
                // the loop stops at the first record SQLGetDiagRec cannot return. SqlErrors was
                // replaced with a new list before the success check, so every call clears the
                // previous errors, even when sr is a success code.
                sqlState = sqlStateBuffer.ToString();
                // The OdbcError is created through reflection with BindingFlags.NonPublic, passing
                // an empty source, the message, the SQLSTATE and the native error number.
                sqldesc = messageBuffer.ToString(0, (messageCapacity > messageLength) ? messageLength : messageBuffer.Length);

                // Save into collection
                SqlErrors.Add(typeof(OdbcError).InvokeMember(null,
                    BindingFlags.CreateInstance | BindingFlags.Instance | BindingFlags.NonPublic, null, null,
                    new object[] {string.Empty, sqldesc, sqlState, nativeError}));
            }

            // Return succeeded status
            return SqlErrors.Count > 0;
        }
        #endregion
    }
}
