/*
 * Runs one saved project from start to finish on a background thread. The constructor opens the
 * project, then SpawnProject starts RunProject, which does the following in order: refreshes the
 * file sets, gathers the FTP, email, automailer and file-sync transfers, waits on stop files and
 * expected files, and runs each transfer with this class's callbacks attached. The callbacks log
 * each file's outcome to SimpleSendLog and collect failed paths in m_TransferErrorFiles. The
 * move/remove pass then reads that list, so a file that failed stays where it is. A finally block
 * deletes the stop files this run created and saves both logs, and IsRunning tells the scheduling
 * service when the thread has ended.
 */
using System;
using System.IO;
using System.Threading;
using System.Collections.Generic;

using SimpleSend;
using SimpleSend.BLL;
using SimpleShared.Utils;

namespace SimpleSendService
{
    /// <summary>
    /// Each instance serves a single run: the service creates a new runner each time a schedule
    /// fires and drops it once IsRunning turns false.
    /// </summary>
    public class CProjectRunner
    {
        SimpleSend.BLL.CProject m_project;
        string m_sProjectFileName;

        /// <summary>
        /// Holds the full paths that failed during this run, filled by TransferErrorFile and by the
        /// catch around each transfer. A path in this list is neither moved nor deleted afterwards,
        /// and the list is recreated at the start of every RunProject.
        /// </summary>
        List<string> m_TransferErrorFiles;

        long m_lProjectSize=0;
        long m_lComponentSize=0;
        long m_lFileSetSize=0;
        string sTransferLog = string.Empty;

        /// <summary>
        /// The project is opened here, on the caller's thread, before any worker thread exists.
        /// FileName keeps the path so the service can match this runner against its schedules.
        /// </summary>
        public CProjectRunner(string projFileName)
        {
            bool encrypt = false;

            Project = SimpleSend.BLL.CProject.Open(projFileName, ref encrypt);
            FileName = projFileName;
        }

        public SimpleSend.BLL.CProject Project
        {
            set
            {
                m_project = value;
            }
            get
            {
                return m_project;
            }
        }

        /// <summary>
        /// Reads the worker thread directly, so SpawnProject must have run first; once RunProject
        /// returns this turns false and the service removes the runner on its next tick.
        /// </summary>
        public bool IsRunning
        {
            get
            {
                return m_Thread.IsAlive;
            }
        }

        public string FileName
        {
            get
            {
                return m_sProjectFileName;
            }
            set
            {
                m_sProjectFileName = value;
            }
        }

        Thread m_Thread;
        /// <summary>
        /// Starts RunProject on a new single-threaded-apartment thread and returns at once. A
        /// failure to create or start the thread goes to ExceptionProcessor instead of being thrown
        /// to the caller.
        /// </summary>
        public void SpawnProject()
        {
            try
            {
                m_Thread = new Thread(new ThreadStart(RunProject));
                m_Thread.Name = "Run Project thread";
                m_Thread.SetApartmentState(ApartmentState.STA);
                m_Thread.Start();
            }
            catch (Exception e)
            {
                ExceptionProcessor.Process(e);
            }
        }

        /// <summary>
        /// The move/remove step must come after all transfers because it relies on
        /// m_TransferErrorFiles being complete by then.
        /// </summary>
        void RunProject()
        {
            List<ITransfer> lstTransfers = new List<ITransfer>();
            List<CFileSet> lstFileSets = new List<CFileSet>();

            m_lProjectSize = Project.SizeAllFileSets;

            // Both logs are cleared so this run's report holds only its own entries, and the debug
            // log path is read again from RegSettings on every run.
            SimpleSendLog.ResetLog();
            SimpleSendLog.SetOptionFromProject(Project);

            DebugLog.ResetLog();
            DebugLog.FileName = RegSettings.Instance.SendDebugLog;

            m_TransferErrorFiles = new List<string>();

            DebugLog.AddToLog("Started running project " + Project.FileName);

            // Fixes the localizer to en-GB resources before any message text below is fetched.
            InitializeLocalizer();

            try
            {
                // Every file set is refreshed first, because the stop-file wait, the transfers and
                // the move/remove pass all read these file lists.
                for (int iIndex = 0; iIndex < Project.FileSets.Count; iIndex++)
                {
                    Project.FileSets[iIndex].RefreshFiles();
                }

                // Transfers run in this order: all FTP transfers, then email, then automailers,
                // then file syncs. Only the FTP transfers get the logging hook, which copies their
                // dialog into the debug log.
                for (int iIndex = 0; iIndex < Project.FTPTransfers.Count; iIndex++)
                {
                    CFtpTransfer ftpTransfer = Project.FTPTransfers[iIndex];
                    ftpTransfer.LoggingEvent += new EventHandler<SimpleSend.Utils.Network.BrowserLoggingEventArgs>(ftpTransfer_LoggingEvent);
                    lstTransfers.Add(ftpTransfer);
                }

                for (int iIndex = 0; iIndex < Project.EMailTransfers.Count; iIndex++)
                {
                    lstTransfers.Add(Project.EMailTransfers[iIndex]);
                }

                for (int iIndex = 0; iIndex < Project.Automailers.Count; iIndex++)
                {
                    lstTransfers.Add(Project.Automailers[iIndex]);
                }

                for (int iIndex = 0; iIndex < Project.FileSyncs.Count; iIndex++)
                {
                    lstTransfers.Add(Project.FileSyncs[iIndex]);
                }
            }
            catch (Exception e)
            {
                // A failure while collecting returns before the try/finally below, so no stop file
                // exists yet and neither log is saved for this run.
                ExceptionProcessor.Process(e);
                return;
            }

            // Maps each stop-file path this run created to its writer. The key set also marks
            // folders already claimed, so the run never waits on its own stop file, and the
            // finally block deletes every key.
            Dictionary<string, TextWriter> textWriters = new Dictionary<string, TextWriter>();

            try
            {
                lstFileSets = Project.FileSets;
                for (int iIndex = 0; iIndex < lstFileSets.Count; iIndex++)
                {
                    // For file sets loaded from an index with a non-empty Prefix, the prefix
                    // folder gets the same stop-file handling as the file folders below.
                    if (lstFileSets[iIndex].Options.LoadFilesFromIndex && lstFileSets[iIndex].Options.Prefix.Length > 0 && !textWriters.ContainsKey(Path.Combine(lstFileSets[iIndex].Options.Prefix, RegSettings.Instance.StopFileName)))
                    {
                        // Waits while another stop file exists in that folder, checking every 5
                        // seconds for at most 60 checks (5 minutes), then continues whether or not
                        // the file has gone.
                        for (int iwhile = 0; File.Exists(Path.Combine(lstFileSets[iIndex].Options.Prefix, RegSettings.Instance.StopFileName)) && iwhile < 60; iwhile++)
                        {
                            Thread.Sleep(5000);
                        }

                        // The stop file is created, and later deleted, only when UseStopFiles is
                        // set. Otherwise the folder is not added to textWriters, and a later file
                        // set in the same folder waits on it again.
                        if (lstFileSets[iIndex].Options.UseStopFiles)
                        {
                            TextWriter writer;
                            // Writes a single space so the file exists with content; the writer is
                            // closed at once and kept only as the dictionary value.
                            writer = new StreamWriter(Path.Combine(lstFileSets[iIndex].Options.Prefix, RegSettings.Instance.StopFileName));
                            writer.Write(" ");
                            writer.Close();

                            textWriters.Add(Path.Combine(lstFileSets[iIndex].Options.Prefix, RegSettings.Instance.StopFileName), writer);
                        }
                    }

                    List<string> fileNames = lstFileSets[iIndex].FileNames;
                    // Each file's folder is checked separately: files spread over two folders
                    // claim two stop files, while ten files in one folder claim one.
                    for (int iWaitingFor = 0; iWaitingFor < fileNames.Count; iWaitingFor++)
                    {
                        string directory = Path.GetDirectoryName(fileNames[iWaitingFor]);
                        
                        if (!textWriters.ContainsKey(Path.Combine(directory, RegSettings.Instance.StopFileName)))
                        {
                            for (int iwhile = 0; File.Exists(Path.Combine(directory, RegSettings.Instance.StopFileName)) && iwhile < 60; iwhile++)
                            {
                                Thread.Sleep(5000);
                            }

                            if (lstFileSets[iIndex].Options.UseStopFiles)
                            {
                                TextWriter writer;
                                writer = new StreamWriter(Path.Combine(directory, RegSettings.Instance.StopFileName));
                                writer.Write(" ");
                                writer.Close();

                                textWriters.Add(Path.Combine(directory, RegSettings.Instance.StopFileName), writer);
                            }
                        }

                        // With WaitOnFiles set, each listed file that is not yet present gets up
                        // to 5 minutes (60 checks, 5 seconds apart), and the run goes on
                        // regardless.
                        if (lstFileSets[iIndex].Options.WaitOnFiles)
                        {
                            for (int iwhile = 0; !File.Exists(fileNames[iWaitingFor]) && iwhile < 60; iwhile++)
                            {
                                Thread.Sleep(5000);
                            }
                        }
                    }
                }

                for (int iTransfer = 0; iTransfer < lstTransfers.Count; iTransfer++)
                {
                    try
                    {
                        DebugLog.AddToLog("Processing Transfer: " + lstTransfers[iTransfer].Name);

                        // Callbacks are set on each transfer before it runs, so its per-file
                        // outcomes land in this run's logs and error list.
                        lstTransfers[iTransfer].SetHandlerFileUploaded(new UploadedFileDelegate(FileUploaded));
                        lstTransfers[iTransfer].SetHandlerFileNotUploaded(new UploadedFileDelegate(FileNotUploaded));
                        lstTransfers[iTransfer].SetHandlerFileDownloaded(new UploadedFileDelegate(FileDownloaded));
                        lstTransfers[iTransfer].SetHandlerRemoteFileRemoved(new UploadedFileDelegate(RemoteFileRemoved));
                        lstTransfers[iTransfer].SetHandlerTransferError(new TransferErrorFileDelegate(TransferErrorFile));

                        SimpleSendLog.AddComponentInfo(string.Format("{0}{1}", lstTransfers[iTransfer].TransferLogName, "\r\n"));

                        string sMessage = string.Format("{0} {1} ({2} {3} {4})", Localizer.GetString("TransferStatusForm_CurrentlyTransferring"), lstTransfers[iTransfer].Name, iTransfer + 1, Localizer.GetString("TransferStatusForm_Of"), lstTransfers.Count);

                        // A transfer that asks for file sets by name gets them resolved from this
                        // project through GetFileSetHandler.
                        if (lstTransfers[iTransfer].FileSetExtracter != null)
                        {
                            lstTransfers[iTransfer].FileSetExtracter.GetFileSetEvent += new CFileSetExtracter.GetFileSetEventDelegate(GetFileSetHandler);
                        }

                        m_lComponentSize = lstTransfers[iTransfer].Size;

                        // When a transfer has items, ProcessTransfer is called once per item;
                        // otherwise it is called once with a null item.
                        if (lstTransfers[iTransfer].TransferItems != null)
                        {
                            // process the transfers
                            List<CTransferItem> lstTransferItems = lstTransfers[iTransfer].TransferItems;
                            string sCopyTo = string.Empty;
                            for (int i = 0; i < lstTransferItems.Count; i++)
                            {
                                CTransferItem item = lstTransferItems[i];
                                DebugLog.AddToLog("Beginning to Transfer " + item.FileSet.Name + ". FileSet " + i + " of " + lstTransferItems.Count + ".");

                                List<string> fileNames = item.FileSet.FileNames;
                                m_lFileSetSize = item.FileSet.Size;

                                // The destination header is logged only when it differs from the
                                // previous item's destination. For example, items A and B going to
                                // one folder and C to another produce two headers, and because
                                // sCopyTo starts empty, the first non-empty destination is always
                                // logged.
                                if (item.Destination != sCopyTo)
                                {
                                    SimpleSendLog.AddComponentInfo(string.Format("  {0}{1}", item.Destination, "\r\n"));
                                }

                                sCopyTo = item.Destination;

                                lstTransfers[iTransfer].ProcessTransfer(new SimpleSend.Utils.Network.ReportProgressDelegate(ReportProgress), item, true, lstFileSets);
                            }
                        }
                        else
                        {
                            lstTransfers[iTransfer].ProcessTransfer(new SimpleSend.Utils.Network.ReportProgressDelegate(ReportProgress), null, true, lstFileSets);
                        }

                    }
                    catch (Exception err)
                    {
                        // An exception from one transfer is logged and the loop goes on to the
                        // next transfer. However, every file of every file set is then marked
                        // failed, so the move/remove pass below leaves all files in place.
                        DebugLog.AddToLog("Caught error attempting to run transfer: " + lstTransfers[iTransfer].Name);
                        ExceptionProcessor.Process(err);
                        foreach (CFileSet fileSet in lstFileSets)
                        {
                            foreach (CFileSet.CFileInfo fileInfo in fileSet.FileInfos)
                            {
                                m_TransferErrorFiles.Add(fileInfo.FullPath);
                            }
                        }
                    }

                }

                // process move and remove options
                for (int iFileSet = 0; iFileSet < Project.FileSets.Count; iFileSet++)
                {
                    // MoveFiles is checked first, so a file set with both MoveFiles and
                    // RemoveFiles has its files moved, not deleted.
                    if (Project.FileSets[iFileSet].Options.MoveFiles)
                    {
                        DebugLog.AddToLog("Moving files for " + Project.FileSets[iFileSet].Name);

                        SimpleSendLog.AddLogMoveAndRemove(string.Format("{0} {1}{2}", Localizer.GetString("TransferStatusForm_Moving"), Project.FileSets[iFileSet].Name, "\r\n"));

                        // lstFileSets was assigned from Project.FileSets above, so the same index
                        // picks the same set.
                        List<CFileSet.CFileInfo> fileInfos = lstFileSets[iFileSet].FileInfos;

                        for (int iFileName = 0; iFileName < fileInfos.Count; iFileName++)
                        {
                            // Files that are already gone are skipped without a log entry, and
                            // files listed in m_TransferErrorFiles are kept and noted in the log.
                            if (File.Exists(fileInfos[iFileName].FullPath))
                            {
                                // check if file had an error
                                if (!m_TransferErrorFiles.Contains(fileInfos[iFileName].FullPath))
                                {
                                    // MovePath goes through StringHelper.ReplaceJalnoNixFolders,
                                    // then GetFileName picks a name in that folder that is not
                                    // already taken.
                                    string sNewFileName = GetFileName(fileInfos[iFileName].FullPath, StringHelper.ReplaceJalnoNixFolders(Project.FileSets[iFileSet].Options.MovePath));

                                    File.Move(fileInfos[iFileName].FullPath, sNewFileName);

                                    DebugLog.AddToLog(fileInfos[iFileName].FullPath + " moved to " + sNewFileName);

                                    SimpleSendLog.AddLogMoveAndRemove(string.Format("  {0} {1}{2}", Localizer.GetString("TransferStatusForm_Moved"), fileInfos[iFileName].FullPath, "\r\n"));
                                }
                                else
                                {
                                    SimpleSendLog.AddLogMoveAndRemove(string.Format("  {0} was not moved due to a previous error.\n", fileInfos[iFileName].FullPath));
                                }
                            }
                        }
                    }
                    else if (Project.FileSets[iFileSet].Options.RemoveFiles)
                    {
                        DebugLog.AddToLog("Removing files for " + Project.FileSets[iFileSet].Name);

                        SimpleSendLog.AddLogMoveAndRemove(string.Format("{0} {1}{2}", Localizer.GetString("TransferStatusForm_Removing"), Project.FileSets[iFileSet].Name, "\r\n"));

                        List<CFileSet.CFileInfo> fileInfos = lstFileSets[iFileSet].FileInfos;

                        for (int iIndex = 0; iIndex < fileInfos.Count; iIndex++)
                        {
                            if (File.Exists(fileInfos[iIndex].FullPath))
                            {
                                // Deletion follows the same rules as moving: a file is deleted
                                // only if it still exists and is not in m_TransferErrorFiles.
                                if (!m_TransferErrorFiles.Contains(fileInfos[iIndex].FullPath))
                                {
                                    File.Delete(fileInfos[iIndex].FullPath);

                                    SimpleSendLog.AddLogMoveAndRemove(string.Format("  {0} {1}{2}", Localizer.GetString("TransferStatusForm_Deleted"), fileInfos[iIndex].FullPath, "\r\n"));

                                    DebugLog.AddToLog("Removed " + fileInfos[iIndex].FullPath);
                                }
                                else
                                {
                                    SimpleSendLog.AddLogMoveAndRemove(string.Format("  {0} was not removed due to a previous error.\n", fileInfos[iIndex].FullPath));
                                }
                            }
                        }
                    }
                }

                // make sure the log folder exists
                string sLogFileName = StringHelper.ReplaceStrings(StringHelper.ReplaceJalnoNixFolders(Project.Options.LogFile));

                if (!Directory.Exists(Path.GetDirectoryName(sLogFileName)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(sLogFileName));
                }
            }
            catch (Exception e)
            {
                ExceptionProcessor.Process(e);
            }
            finally
            {
                // Runs even when a step above threw. Each stop file created by this run is
                // deleted; its writer was already closed after writing, so Close here has no
                // further effect.
                foreach (KeyValuePair<string, TextWriter> pair in textWriters)
                {
                    TextWriter writer = pair.Value;
                    string filename = pair.Key;
                    writer.Close();
                    File.Delete(filename);
                }

                // The logs are saved after the stop files are removed, and the debug log is
                // cleared after saving.
                SimpleSendLog.SaveLog();
                SimpleSendLog.ReportLog();
                DebugLog.AddToLog("Finished processing project.");
                DebugLog.SaveLog();
                DebugLog.ResetLog();
            }
        }

        /// <summary>
        /// Builds the target path in the destination folder, creating the folder if needed; a
        /// creation failure becomes an ApplicationException with the localized message. If the name
        /// is taken, it tries name-0000.ext, name-0001.ext and so on up to 9999, taking the first
        /// that does not exist. For example, report.txt with report.txt and report-0000.txt already
        /// present becomes report-0001.txt.
        /// </summary>
        private string GetFileName(string sSourceFileName, string sDestenationDirectory)
        {
            string sFinalName = Path.Combine(sDestenationDirectory, Path.GetFileName(sSourceFileName));

            if (!Directory.Exists(sDestenationDirectory))
            {
                try
                {
                    Directory.CreateDirectory(sDestenationDirectory);
                }
                catch (Exception e)
                {
                    throw new ApplicationException(string.Format("{0}: {1}", Localizer.GetString("TransferStatusForm_CanotCreateDir"), sDestenationDirectory), e);
                }
            }

            if (File.Exists(sFinalName))
            {
                string bestName = string.Empty;
                for (int iCounter = 0; iCounter <= 9999; iCounter++)
                {
                    string sCounter = iCounter.ToString();
                    // Left-pads the counter with zeros to four digits, so 7 becomes "0007" and 123
                    // becomes "0123".
                    for (int iFillZero = 4 - sCounter.Length; iFillZero > 0; iFillZero--)
                    {
                        sCounter = "0" + sCounter;
                    }

                    bestName = Path.Combine(sDestenationDirectory, string.Format("{0}-{1}{2}", Path.GetFileNameWithoutExtension(sSourceFileName), sCounter, Path.GetExtension(sSourceFileName)));

                    if (!File.Exists(bestName))
                    {
                        break;
                    }
                }

                if (bestName != string.Empty)
                {
                    sFinalName = bestName;
                }
                else
                {
                    throw new ApplicationException("Can't create file!");
                }
            }

            return sFinalName;
        }

        private void InitializeLocalizer()
        {
            System.Globalization.CultureInfo info = new System.Globalization.CultureInfo("en-GB");
            Localizer.Initialize(info, "SimpleSend.SimpleSendResource");
        }

        /// <summary>
        /// A FileName that exists on disk is logged as a succeeded or failed transfer depending on
        /// e.Ex. A name that is not a file but contains "@" is taken as an email recipient, and
        /// anything else is not logged.
        /// </summary>
        private void FileUploaded(object sender, UploadedFileEventArgs e)
        {
            if (File.Exists(e.FileName))
            {
                string sResult = e.Ex != null ? Localizer.GetString("TransferStatusForm_Failed") : Localizer.GetString("TransferStatusForm_Succeeded");

                SimpleSendLog.AddLogSuccess(string.Format("    {0} {1} {2}.\n", Localizer.GetString("TransferStatusForm_TransferOf"), e.FileName, sResult));
            }
            else if (e.FileName.Contains("@"))
            {
                SimpleSendLog.AddLogSuccess(string.Format("    Email sent to {0}.\n", e.FileName));
            }
        }

        /// <summary>
        /// Not-uploaded, downloaded and remote-removed events go to the sync section of the log and
        /// never touch the error list.
        /// </summary>
        private void FileNotUploaded(object sender, UploadedFileEventArgs e)
        {
            SimpleSendLog.AddLogSync(string.Format("    {0} {1}.\n", e.FileName, Localizer.GetString("TransferStatusForm_NotUploaded")));
        }

        private void FileDownloaded(object sender, UploadedFileEventArgs e)
        {
            SimpleSendLog.AddLogSync(string.Format("    {0} {1}.\n", e.FileName, Localizer.GetString("TransferStatusForm_Downloaded")));
        }

        private void RemoteFileRemoved(object sender, UploadedFileEventArgs e)
        {
            SimpleSendLog.AddLogSync(string.Format("    {0} {1}.\n", e.FileName, Localizer.GetString("TransferStatusForm_RemoteRemoved")));
        }

        /// <summary>
        /// Email failures are logged by recipient and mark no file. Otherwise FileName may hold
        /// several paths joined by '|', and each non-empty part is recorded; for example,
        /// "a.txt|b.txt|" adds a.txt and b.txt. Recorded paths are later kept from moving and
        /// removal, and the exception message is added whenever one is present.
        /// </summary>
        private void TransferErrorFile(object sender, TransferErrorFileEventArgs e)
        {
            if (e.EmailTo.Length > 0)
            {
                SimpleSendLog.AddLogError(string.Format("    Email to {0} failed.\n", e.EmailTo));
            }
            else if (e.FileName.Contains("|"))
            {
                string[] files = e.FileName.Split('|');
                foreach (string fileName in files)
                {
                    if (fileName.Length > 0)
                    {
                        m_TransferErrorFiles.Add(fileName);

                        SimpleSendLog.AddLogError(string.Format("    Error while transferring {0}.\n", fileName));
                    }
                }
            }
            else
            {
                m_TransferErrorFiles.Add(e.FileName);

                SimpleSendLog.AddLogError(string.Format("    Error while transferring {0}.\n", e.FileName));
            }

            if (e.Ex != null)
            {
                SimpleSendLog.AddLogError(string.Format("        Error: {0}.\n", e.Ex.Message));
            }
        }

        void ftpTransfer_LoggingEvent(object sender, SimpleSend.Utils.Network.BrowserLoggingEventArgs e)
        {
            DebugLog.AddToLog("FTP Dialog: " + e.Message);
        }

        /// <summary>
        /// Answers a file-set extracter's request by looking the name up in this project and
        /// setting the result on the event args.
        /// </summary>
        private void GetFileSetHandler(object sender, CGetFileSetEventArgs e)
        {
            e.FileSet = Project.GetFileSetByName(e.FileSetName);
        }

        public void ReportProgress(int iProgressPercentage, SimpleSend.Utils.Network.CUploadState state)
        {
        }
    }
}
