using System;

namespace FtpLib
{
    /// <summary>
    /// Represents a progress-changed event argument.
    /// </summary>
    public class ProgressChangedEventArgs : EventArgs
    {
        private string m_fileName;
        private long m_fileSize;
        private long m_bytesSent;
        private float m_percentDone;

        /// <summary>
        /// Returns a new instance of the ProgressChangedEventArgs class
        /// </summary>
        public ProgressChangedEventArgs(string fileName, long fileSize, long bytesSent)
        {
            m_fileName = fileName;
            m_fileSize = fileSize;
            m_bytesSent = bytesSent;
            // Float division means a zero fileSize gives Infinity when bytes were sent (then
            // capped to 100) and NaN when none were, so PercentDone is NaN for an empty file at
            // the start. Example: 1500 of 1000 bytes gives 150, capped to 100.
            m_percentDone = ((float)bytesSent * 100) / (float)fileSize;
            // Only the upper bound is capped; a negative bytesSent or fileSize yields a negative
            // percentage, and NaN passes this check unchanged.
            if (m_percentDone > 100)
                m_percentDone = 100;
        }

        /// <summary>
        /// Gets the name of the file being managed
        /// </summary>
        public string FileName
        {
            get { return m_fileName; }
        }

        /// <summary>
        /// Gets the size of the file being managed
        /// </summary>
        public long FileSize
        {
            get { return m_fileSize; }
        }

        /// <summary>
        /// Gets the amount of bytes managed
        /// </summary>
        public long BytesSent
        {
            get { return m_bytesSent; }
        }

        /// <summary>
        /// Gets the percentage of the file managed
        /// </summary>
        public float PercentDone
        {
            get { return m_percentDone; }
        }
    }
}
