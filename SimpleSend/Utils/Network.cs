using System;

namespace SimpleSend.Utils.Network
{
    /// <summary>
    /// Progress of one transfer: the percentage and the file being sent.
    /// </summary>
    public delegate void ReportProgressDelegate(int iProgressPercentage, CUploadState state);

    /// <summary>
    /// State of the file being sent; FtpLib's progress arguments hold its name, size and bytes sent.
    /// </summary>
    public class CUploadState : FtpLib.ProgressChangedEventArgs
    {
        public CUploadState(string fileName, long fileSize, long bytesSent)
            : base(fileName, fileSize, bytesSent)
        {
        }
    }

    /// <summary>
    /// One line of the dialog with a server; Message is the line as sent or received.
    /// </summary>
    public class BrowserLoggingEventArgs : FtpLib.LogEntryEventArgs
    {
        public BrowserLoggingEventArgs(string text, FtpLib.LogSide logSide)
            : base(text, logSide)
        {
        }

        public string Message
        {
            get { return (LogSide == FtpLib.LogSide.Client ? "> " : "< ") + Text; }
        }
    }
}
