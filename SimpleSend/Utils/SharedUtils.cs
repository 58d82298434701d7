using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Resources;
using System.Text;
using Microsoft.Win32;

namespace SimpleShared.Utils
{
    /// <summary>
    /// SimpleSend settings under HKLM\SOFTWARE\JalnoNix\SimpleSend, read each time they are asked for.
    /// </summary>
    public class RegSettings
    {
        const string KeyName = @"HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\SimpleSend";
        static readonly RegSettings s_instance = new RegSettings();

        public static RegSettings Instance
        {
            get { return s_instance; }
        }

        /// <summary>Project files the service runs, separated by ';'.</summary>
        public string SendServiceProject
        {
            get { return GetValue("SendServiceProject", string.Empty); }
        }

        /// <summary>Debug log file; empty keeps no debug log.</summary>
        public string SendDebugLog
        {
            get { return GetValue("SendDebugLog", string.Empty); }
        }

        /// <summary>Name of the lock file a run puts into the folders it reads.</summary>
        public string StopFileName
        {
            get { return GetValue("StopFileName", "SimpleSend.stop"); }
        }

        string GetValue(string sName, string sDefault)
        {
            object value = Registry.GetValue(KeyName, sName, sDefault);
            return value == null ? sDefault : value.ToString();
        }
    }

    /// <summary>
    /// Reports an error: into the debug log, and into the event log while the service runs, else to
    /// standard error.
    /// </summary>
    public static class ExceptionProcessor
    {
        public static bool ServiceRunning { get; set; }

        public static void Process(Exception e)
        {
            DebugLog.AddToLog("Error: " + e);
            if (ServiceRunning)
            {
                EventLog.WriteEntry("SimpleSendService", e.ToString(), EventLogEntryType.Error);
            }
            else
            {
                Console.Error.WriteLine(e);
            }
        }
    }

    /// <summary>
    /// Debug lines collected in memory and appended to FileName by SaveLog.
    /// </summary>
    public static class DebugLog
    {
        static readonly StringBuilder s_log = new StringBuilder();

        public static string FileName { get; set; }

        public static void ResetLog()
        {
            lock (s_log)
            {
                s_log.Length = 0;
            }
        }

        public static void AddToLog(string sText)
        {
            lock (s_log)
            {
                s_log.AppendFormat("{0:yyyy-MM-dd HH:mm:ss} {1}\r\n", DateTime.Now, sText);
            }
        }

        public static void SaveLog()
        {
            lock (s_log)
            {
                if (!string.IsNullOrEmpty(FileName))
                {
                    File.AppendAllText(FileName, s_log.ToString());
                }
            }
        }
    }

    /// <summary>
    /// Strings of a resource of this library in one culture; a key without a string is returned as it is.
    /// </summary>
    public static class Localizer
    {
        static ResourceManager s_manager;
        static CultureInfo s_culture;

        public static void Initialize(CultureInfo culture, string sBaseName)
        {
            s_culture = culture;
            s_manager = new ResourceManager(sBaseName, typeof(Localizer).Assembly);
        }

        public static string GetString(string sKey)
        {
            string sText = s_manager == null ? null : s_manager.GetString(sKey, s_culture);
            return sText ?? sKey;
        }
    }

    /// <summary>
    /// Keywords in paths: the JalnoNix default folders from HKLM\SOFTWARE\JalnoNix\DefaultFolders, and
    /// environment variables.
    /// </summary>
    public static class StringHelper
    {
        static readonly string[,] s_folders = {
            { "%DEFAULTINPUT%", "Input" }, { "%DEFAULTOUTPUT%", "Output" }, { "%DEFAULTLOG%", "Log" },
            { "%DEFAULTCONFIG%", "Config" }, { "%DEFAULTBACKUP%", "Backup" }, { "%DEFAULTTEMP%", "Temp" },
            { "%INSTALLDIR%", "Install" } };

        public static string ReplaceJalnoNixFolders(string sText)
        {
            if (string.IsNullOrEmpty(sText))
            {
                return sText;
            }

            for (int i = 0; i < s_folders.GetLength(0); i++)
            {
                if (sText.Contains(s_folders[i, 0]))
                {
                    object value = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\DefaultFolders", s_folders[i, 1], string.Empty);
                    sText = sText.Replace(s_folders[i, 0], value == null ? string.Empty : value.ToString());
                }
            }
            return sText;
        }

        public static string ReplaceStrings(string sText)
        {
            return string.IsNullOrEmpty(sText) ? sText : Environment.ExpandEnvironmentVariables(sText);
        }
    }
}
