using System;
using System.IO;
using System.Text;

using SimpleShared.Utils;

namespace SimpleSend.BLL
{
    /// <summary>
    /// The log of one project run: lines gathered in run order, saved to the project's log file.
    /// </summary>
    public static class SimpleSendLog
    {
        static readonly StringBuilder s_log = new StringBuilder();
        static string s_sLogFile = string.Empty;
        static bool s_bOverwrite;
        static string s_sProject = string.Empty;

        public static void ResetLog()
        {
            s_log.Length = 0;
        }

        public static void SetOptionFromProject(CProject project)
        {
            s_sLogFile = StringHelper.ReplaceStrings(StringHelper.ReplaceJalnoNixFolders(project.Options.LogFile));
            s_bOverwrite = project.Options.OverwriteLog;
            s_sProject = project.FileName;
        }

        public static void AddComponentInfo(string sText)
        {
            s_log.Append(sText);
        }

        public static void AddLogMoveAndRemove(string sText)
        {
            s_log.Append(sText);
        }

        public static void AddLogSuccess(string sText)
        {
            s_log.Append(sText);
        }

        public static void AddLogSync(string sText)
        {
            s_log.Append(sText);
        }

        public static void AddLogError(string sText)
        {
            s_log.Append(sText);
        }

        /// <summary>Writes the run, headed by project and time, to the log file, if one is set.</summary>
        public static void SaveLog()
        {
            if (string.IsNullOrEmpty(s_sLogFile))
            {
                return;
            }

            string sText = string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}\r\n{2}\r\n", DateTime.Now, s_sProject, s_log);
            if (s_bOverwrite)
            {
                File.WriteAllText(s_sLogFile, sText);
            }
            else
            {
                File.AppendAllText(s_sLogFile, sText);
            }
        }

        /// <summary>Shows the run's log on standard output.</summary>
        public static void ReportLog()
        {
            Console.Write(s_log.ToString());
        }
    }
}
