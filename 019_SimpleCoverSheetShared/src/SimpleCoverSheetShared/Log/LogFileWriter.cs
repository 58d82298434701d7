/*
 * Appends log entries as text to a single file and implements ILogWriter. Every LogMessage
 * overload formats its text and passes it to WriteToLogFile, which creates the file if needed and
 * then appends. Any failure there is sent to Trace instead of being thrown, so logging never
 * interrupts the caller. The application name and version come from the entry assembly and are
 * cached after the first successful lookup.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Reflection;
using SimpleCoverSheetShared.Localization;


namespace SimpleCoverSheetShared.Log
{
    public class LogFileWriter : ILogWriter
    {
        #region Private Fields
        private const string DefaultLogFileName = "app.log";
        private const char TabSymbol = '\t';
        private string strLogFile;
        private string strAppName;
        private string strAppVersion;
        #endregion

        #region Public Properties
        public string LogFile
        {
            get { return strLogFile; }
            set { strLogFile = value; }
        }

        #endregion

        public LogFileWriter()
        {
            // Places app.log in the folder of the running Windows Forms executable.
            strLogFile = Path.Combine( System.Windows.Forms.Application.StartupPath, DefaultLogFileName );
        }
        public LogFileWriter( string logFilename )
        {
            Trace.Assert( !string.IsNullOrEmpty( logFilename ) );
            strLogFile = logFilename;
        }

        public string ApplicationVersion
        {
            get
            {
                //only lookup the version the first time
                if ( strAppVersion == null )
                {
                    Assembly entryAssembly = Assembly.GetEntryAssembly();
                    // A null entry assembly returns the "unknown" text without caching it, so the
                    // lookup runs again on the next call.
                    if ( entryAssembly == null )
                        return SharedLocalizer.LogFileWriter_Unknown;

                    //get the version of the entry assembly
                    strAppVersion = entryAssembly.GetName().Version.ToString();
                }

                return strAppVersion;
            }
        }

        public string ApplicationName
        {
            get
            {
                if ( strAppName == null )
                {
                    Assembly entryAssembly = Assembly.GetEntryAssembly();
                    if ( entryAssembly == null )
                        return SharedLocalizer.LogFileWriter_Unknown;

                    //get the name of the entry assembly
                    strAppName = entryAssembly.GetName().Name;
                }

                return strAppName;
            }
        }

        private void CheckFile( string filename )
        {
            if ( File.Exists( filename ) )
                return;
            try
            {
                // Creates an empty file. A failure such as a missing folder or no write access is
                // rethrown as IOException with the original as its inner exception, and
                // WriteToLogFile then catches it.
                File.WriteAllText( filename, string.Empty );
            }
            catch ( Exception ex )
            {
                throw new IOException( SharedLocalizer.LogFileWriter_LogFileDoesNotExistAndCannotBeCreated, ex );
            }
        }

        private void WriteToLogFile( string text )
        {
            try
            {
                CheckFile( strLogFile );
                File.AppendAllText( strLogFile, text );
            }
            catch ( Exception ex )
            {
                // Every exception is swallowed, so a logging failure never reaches the caller; the
                // entry is lost and only the error message goes to Trace listeners.
                Trace.WriteLine( SharedLocalizer.Common_UnableToWriteToLog + ": " + ex.Message );
            }
        }

        #region ILogWriter Members

        public void LogMessage( string message )
        {
            LogMessage( message, LogMessageType.Information );
        }

        public void LogMessage( string message, LogMessageType msgType )
        {
            // Writes one tab-separated line per entry. For example, a Warning with the message
            // Saved gives: timestamp, tab, Warning, tab, Saved, CRLF. The timestamp uses the
            // current culture's format, and the enum is written by name.
            WriteToLogFile( DateTime.Now.ToString() + TabSymbol + msgType + TabSymbol + message + "\r\n" );
        }

        public void LogMessage( Exception ex )
        {
            StringBuilder strMsg = new StringBuilder();

            // Builds a multi-line block with a header, timestamp, version, message, target method,
            // source and stack trace; only the outer exception is written.
            strMsg.Append( ApplicationName + " Exception Information\r\n" );
            strMsg.Append( "==========================================================\r\n" );
            strMsg.Append( TabSymbol + "Timestamp: " + DateTime.Now + "\r\n" );
            strMsg.Append( TabSymbol + ApplicationName + " Version : " + ApplicationVersion + "\r\n" );
            strMsg.Append( TabSymbol + "Message : " );
            strMsg.Append( TabSymbol + ex.Message + "\r\n" );
            strMsg.Append( TabSymbol + "TargetSite : " );
            // TargetSite is null for an exception that was never thrown, so the null-conditional
            // writes an empty name instead of failing.
            strMsg.Append( TabSymbol + ex.TargetSite?.Name + "\r\n" );
            strMsg.Append( TabSymbol + "Source: " );
            strMsg.Append( TabSymbol + ex.Source + "\r\n" );
            strMsg.Append( "\r\n" );

            strMsg.Append( TabSymbol + "Stack Trace Information\r\n" );
            strMsg.Append( TabSymbol + "==========================================================\r\n" );


            strMsg.Append( TabSymbol + ex.StackTrace );
            strMsg.Append( "\r\n\r\n" );

            WriteToLogFile( strMsg.ToString() );
        }

        #endregion
    }
}
