/*
 * Routes the application's log calls to one replaceable ILogWriter, shows message boxes, and
 * parses the process command line into switches and values. SCSLog starts with a LogFileWriter on
 * the default path and forwards each Write call with a severity; the Show methods only display
 * dialogs and log nothing. CommandLine is a lazily created singleton that splits
 * Environment.CommandLine once, on first access, and then serves the parsed results from its
 * fields.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using SimpleCoverSheetShared.Log;
using SimpleCoverSheetShared.Localization;

namespace SimpleCoverSheetShared.Log
{
    public static class SCSLog
    {
        private static ILogWriter ilwLogger;

        /// <summary>
        /// The static constructor runs before first use of SCSLog, so a logger exists even if
        /// LogWriter is never set.
        /// </summary>
        static SCSLog()
        {
            ilwLogger = new LogFileWriter();
        }

        #region Public Properties
        public static ILogWriter LogWriter
        {
            get { return ilwLogger; }
            set
            {
                Trace.Assert( value != null );
                ilwLogger = value;
            }
        }
        #endregion
        #region Public Methods
        public static void WriteInfo( string message )
        {
            Trace.Assert( ilwLogger != null );
            ilwLogger.LogMessage( message, LogMessageType.Information );
        }
        public static void WriteError( string message )
        {
            Trace.Assert( ilwLogger != null );
            ilwLogger.LogMessage( message, LogMessageType.Error );
        }
        public static void WriteError( Exception ex )
        {
            Trace.Assert( ilwLogger != null );
            ilwLogger.LogMessage( ex );
        }
        public static void WriteWarning( string message )
        {
            Trace.Assert( ilwLogger != null );
            ilwLogger.LogMessage( message, LogMessageType.Warning );
        }
        public static void ShowError( string message )
        {
            // While Variables.IsTemplate is true, the dialog is not shown and nothing is logged.
            if ( !Variables.IsTemplate )
            {
                MessageBox.Show( message,
                            SharedLocalizer.ApplicationCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error );
                Variables.IsTemplate = false;
            }
        }
        /// <summary>
        /// Unlike the string overload, this overload ignores Variables.IsTemplate and shows only
        /// ex.Message.
        /// </summary>
        public static void ShowError( Exception ex )
        {
            MessageBox.Show( ex.Message,
                            SharedLocalizer.ApplicationCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error );
        }
        public static void ShowWarning( string message )
        {
            MessageBox.Show( message,
                            SharedLocalizer.ApplicationCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning );
        }
        public static void ShowInfo( string message )
        {
            MessageBox.Show( message,
                            SharedLocalizer.ApplicationCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information );
        }
        #endregion
    }
}

namespace SimpleCoverSheetShared
{
    public sealed class CommandLine
    {
        private const string PRINT = "/print";
        private const string HIDE = "/hide";
        private const string GROUPBY = "/groupby";
        private const string PDF = "/pdf";

        /// <summary>
        /// Marking the field volatile, together with the lock in Instance, keeps another thread
        /// from seeing a partly built object.
        /// </summary>
        private static volatile CommandLine instance;
        private static object syncRoot = new System.Object();

        #region Member Variables
        private List<string> m_lstArgs = new List<string>();
        private List<string> m_filters = new List<string>();
        private List<string> m_params = new List<string>();
        private List<string> m_userfields = new List<string>();
        private string m_filename;
        private string m_groupby;
        private string m_pdfout;
        #endregion
        #region Constructors
        /// <summary>
        /// A space or an ESC character ends a token, and repeated separators produce no empty
        /// tokens. Text between double quotes is appended to the current token without the quotes
        /// and with its spaces kept: a quoted C:\My Docs\a.cfg becomes one token.
        /// </summary>
        private CommandLine()
        {
            string cmdLine = Environment.CommandLine;
            m_groupby = "";
            
            int i;
            string arg = string.Empty;
            for ( i = 0; i < cmdLine.Length; ++i )
            {
                char c = cmdLine[ i ];
                if ( c == '"' )
                {
                    c = cmdLine[ ++i ];
                    while ( c != '"' )
                    {
                        arg += c;
                        c = cmdLine[ ++i ];
                    }
                }
                else if ( c == ' ' || c == 0x1B )
                {
                    if ( arg != string.Empty ) m_lstArgs.Add( arg );
                    arg = string.Empty;
                }
                else
                {
                    arg += c;
                }
            }
            if ( arg != string.Empty ) m_lstArgs.Add( arg );

            // The first token is the executable path, which Environment.CommandLine includes.
            if ( m_lstArgs.Count > 0 ) m_lstArgs.RemoveAt( 0 );

            for ( i = 0; i < m_lstArgs.Count; ++i )
            {
                // Each token not starting with / overwrites m_filename, so the last such token
                // becomes ConfigName; with none, it stays null.
                if ( !m_lstArgs[ i ].StartsWith( "/" ) )
                    m_filename = m_lstArgs[i];
            }

            for ( i = 0; i < m_lstArgs.Count; ++i )
            {
                // The test uses Contains, so the switch can appear anywhere in the token.
                // Substring(9) skips the 8-character /groupby plus one separator: /groupby:Client
                // yields Client. A later match overwrites an earlier one.
                if ( m_lstArgs[ i ].Contains( GROUPBY ) )
                    m_groupby = m_lstArgs[i].Substring( 9, m_lstArgs[i].Length - 9 );
            }

            for ( i = 0; i < m_lstArgs.Count; ++i )
            {
                // Substring(8) drops the 7-character /filter and one separator, so /filter:Status
                // gives Status; every match is added in command-line order.
                if ( m_lstArgs[ i ].Contains( "/filter" ) )
                    m_filters.Add( m_lstArgs[i].Substring( 8, m_lstArgs[i].Length - 8) );
            }
            for ( i = 0; i < m_lstArgs.Count; ++i )
            {
                // Substring(7) removes /param and one separator, so /param:2 gives 2.
                if ( m_lstArgs[ i ].Contains( "/param" ) )
                    m_params.Add( m_lstArgs[i].Substring( 7, m_lstArgs[i].Length - 7 ) );
            }

            for ( i = 0; i < m_lstArgs.Count; ++i )
            {
                // Matches tokens like /3:Smith, with a digit at index 1 and a colon at index 2,
                // and keeps the text after the colon, here Smith; the digit is not stored.
                if ( m_lstArgs[ i ].Contains( "/" ) && char.IsNumber( m_lstArgs[ i ], 1 ) && m_lstArgs[ i ].Substring( 2, 1 ) == ":" )
                    m_userfields.Add( m_lstArgs[i].Substring( 3 ) );
            }

            for ( i = 0; i < m_lstArgs.Count; ++i )
            {
                if ( m_lstArgs[ i ].Contains( "/output" ) )
                {
                    // The token must split on @ into exactly two parts, and the second part must
                    // have an extension. For example, /output@C:\out\a.pdf sets PdfOutput to
                    // C:\out\a.pdf; otherwise PdfOutput stays null.
                    string[] files = m_lstArgs[i].Split( '@' );

                    if ( files.Length == 2 && Path.HasExtension( files[ 1 ] ) )
                    {
                        m_pdfout = files[ 1 ].Replace("\"","");
                    }
                }
            }
        }
        #endregion
        #region Instance Create
        public static CommandLine Instance
        {
            get
            {
                // The unlocked check skips the lock once the instance exists, and the check inside
                // the lock stops two threads that both saw null from parsing twice.
                if ( instance == null )
                {
                    lock ( syncRoot )
                    {
                        if ( instance == null )
                            instance = new CommandLine();
                    }
                }

                return instance;
            }
        }
        #endregion
        #region Properties
        public bool PrintCoversheet
        {
            // Needs an exact, case-sensitive match of a whole token, so /Print and /print:x do not
            // count.
            get { return m_lstArgs.Contains( CommandLine.PRINT ); }
        }
        /// <summary>
        /// Returns the live list, so a caller that modifies it changes what later callers see.
        /// </summary>
        public List<string> GetUserFields
        {
            get { return m_userfields; }
        }
        public bool PrintPDF
        {
            get { return m_lstArgs.Contains( CommandLine.PDF ); }
        }
        public string PdfOutput
        {
            get { return m_pdfout; }
        }
        public bool HideGUI
        {
            get { return m_lstArgs.Contains( CommandLine.HIDE ); }
        }
        public List<string> Filters
        {
            get { return m_filters; }
        }
        public List<string> Params
        {
            get { return m_params; }
        }
        public string ConfigName
        {
            get { return m_filename; }
        }
        public string GroupBy
        {
            get { return m_groupby; }
        }
        #endregion
        #region Methods
        public int Create()
        {
            return 1;
        }

        private int GetFileSet()
        {
            return 1;
        }
        #endregion
    }

    public static class LoaderStatus
    {
        public static bool isLoading = false;
    }
}
