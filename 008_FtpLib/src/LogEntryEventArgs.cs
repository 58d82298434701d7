using System;

namespace FtpLib
{
    /// <summary>
    /// The side that item was logged on
    /// </summary>
    public enum LogSide
    {
        /// <summary>
        /// Represents the client
        /// </summary>
        Client,
        /// <summary>
        /// Represents the server
        /// </summary>
        Server
    }

    /// <summary>
    /// Represents a log entry event argument.
    /// </summary>
    public class LogEntryEventArgs : EventArgs
    {
        /// <summary>
        /// Both fields are set only in the constructor and exposed read-only, so a handler cannot
        /// alter an entry seen by later handlers.
        /// </summary>
        private string m_text;
        private LogSide m_logSide;

        /// <summary>
        /// Returns a new instance of the LogEntryEventArgs class
        /// </summary>
        public LogEntryEventArgs(string text, LogSide logSide)
        {
            // Text is stored as given, with no null check or trimming, so handlers may receive
            // null.
            m_text = text;
            m_logSide = logSide;
        }

        /// <summary>
        /// Gets the text of the log entry.
        /// </summary>
        public string Text
        {
            get { return m_text; }
        }

        /// <summary>
        /// Gets the side that the log entry was logged on
        /// </summary>
        public LogSide LogSide
        {
            get { return m_logSide; }
        }
    }
}
