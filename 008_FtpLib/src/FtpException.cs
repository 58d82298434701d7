using System;

namespace FtpLib
{
    /// <summary>
    /// Represents an FTP exception
    /// </summary>
    public class FtpException : Exception
    {
        private int m_errorCode;
        private string m_command;

        /// <summary>
        /// Returns a new instance of the FtpException class
        /// </summary>
        /// <param name="errorCode">The error code to use</param>
        /// <param name="command">The command that was sent</param>
        /// <param name="message">The error message</param>
        public FtpException(int errorCode, string command, string message)
            : base(message)
        {
            // The reply code is kept as passed; nothing checks that it lies in any reply code
            // range, so zero or negative values are possible.
            m_errorCode = errorCode;
            // Command is stored as given and may be null; the message goes to the base Exception.
            m_command = command;
        }

        /// <summary>
        /// Gets the error code associated with this FTP exception
        /// </summary>
        public int ErrorCode
        {
            get { return m_errorCode; }
        }
        /// <summary>
        /// Gets the command that was sent to the server
        /// </summary>
        public string Command
        {
            get { return m_command; }
        }

    }
}
