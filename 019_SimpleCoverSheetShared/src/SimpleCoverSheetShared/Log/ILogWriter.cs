/*
 * Contract for log sinks: plain messages, messages tagged with a LogMessageType severity, and
 * exception reports.
 */
using System;

namespace SimpleCoverSheetShared.Log
{
    public interface ILogWriter
    {
        void LogMessage( string message );
        void LogMessage( string message, LogMessageType msgType );
        void LogMessage( Exception ex );
    }

    public enum LogMessageType
    {
        Information = 0,
        Warning = 1,
        Error = 2
    }
}
