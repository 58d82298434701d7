/*
 * Windows service that, on start, builds one CProjectTimer per project path in
 * RegSettings.SendServiceProject and then checks them once a minute on a timer. Each due project
 * gets a new CProjectRunner that runs it on its own thread, and runners whose threads have
 * finished are dropped on the next tick. A project is never started again while a runner for the
 * same file is still listed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Security.Principal;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using System.Timers;

using SimpleSend.BLL;
using SimpleShared.Utils;

namespace SimpleSendService
{
    public partial class SimpleSendService : System.ServiceProcess.ServiceBase {

        List<CProject> lstProjects = new List<CProject>();
        List<CProjectTimer> lstProjTimers = new List<CProjectTimer>();

        private System.Timers.Timer EventTimer;

        /// <summary>
        /// Runners are added and removed only in the timer handler, which stops the timer while it
        /// works, so one tick finishes before the next is scheduled.
        /// </summary>
        private volatile List<CProjectRunner> lstProjRunners = new List<CProjectRunner>();

        public SimpleSendService() {
            InitializeComponent();
        }

        public List<CProjectRunner> ProjectRunners {
            get {
                return lstProjRunners;
            }
        }

        private string StartupPath {
            get {
                return Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase).Substring(6);
            }
        }

        protected override void OnStart(string[] args) {
           
            try {
                // The setting is split on ';' into paths, so "a;b;" yields three entries, the last
                // one empty. An exception from any entry ends the loop, so later paths get no
                // timer and ServiceRunning stays unset.
                string[] sProjects = RegSettings.Instance.SendServiceProject.Split(';');

                for (int i = 0; i < sProjects.Length; i++) {
                    lstProjTimers.Add(new CProjectTimer(sProjects[i]));
                }

                ExceptionProcessor.ServiceRunning = true;
            }
            catch (Exception e) {
                ExceptionProcessor.Process(e);
            }
            
            DebugLog.ResetLog();
            DebugLog.FileName = RegSettings.Instance.SendDebugLog;

            // A one-minute tick lines up with isRunTime, which tests to the minute.
            EventTimer = new System.Timers.Timer(60 * 1000);
            EventTimer.Elapsed += new ElapsedEventHandler(EventTimer_Elapsed);
            EventTimer.Enabled = true;
            EventTimer.Start();
        }

        protected override void OnStop() {
            EventTimer.Stop();
        }

        private void EventTimer_Elapsed(object sender, ElapsedEventArgs e) {
            // The timer is stopped for the whole handler and restarted at its end, so a slow tick
            // cannot overlap the next one.
            EventTimer.Stop();
            DateTime testTime = DateTime.Now;

            // Walks the list backwards so RemoveAt does not shift entries not yet visited.
            for (int i = ProjectRunners.Count - 1; i >= 0; i--) {
                if (!ProjectRunners[i].IsRunning) {
                    ProjectRunners.RemoveAt(i);
                    GC.Collect();
                }
            }

            foreach (CProjectTimer projTimer in lstProjTimers) {
                // Both tests use the single testTime taken at the start of the tick.
                if (projTimer.isRunDay(testTime) && projTimer.isRunTime(testTime)) {
                    bool alreadyRunning = false;
                    // Matching is by project file path, and a project whose earlier run is still
                    // alive is skipped for this tick rather than queued.
                    foreach (CProjectRunner projRunner in ProjectRunners) {
                        if (projTimer.FileName == projRunner.FileName) {
                            alreadyRunning = true;
                        }
                    }

                    if (!alreadyRunning) {
                        // The runner opens the project file anew, so each run uses the file's
                        // current content while the schedule stays as read at start.
                        CProjectRunner run = new CProjectRunner(projTimer.FileName);
                        ProjectRunners.Add(run);
                        run.SpawnProject();
                    }
                }
            }
            EventTimer.Start();
        }

        private string GetFileName(string sSourceFileName, string sDestenationDirectory) {
            string sFinalName = Path.Combine(sDestenationDirectory, Path.GetFileName(sSourceFileName));

            if (!Directory.Exists(sDestenationDirectory)) {
                try {
                    Directory.CreateDirectory(sDestenationDirectory);
                }
                catch (Exception e) {
                    throw new ApplicationException(string.Format("{0}: {1}", Localizer.GetString("TransferStatusForm_CanotCreateDir"), sDestenationDirectory), e);
                }
            }

            if (File.Exists(sFinalName)) {
                string bestName = string.Empty;
                for (int iCounter = 0; iCounter <= 9999; iCounter++) {
                    string sCounter = iCounter.ToString();
                    for (int iFillZero = 4 - sCounter.Length; iFillZero > 0; iFillZero--) {
                        sCounter = "0" + sCounter;
                    }

                    bestName = Path.Combine(sDestenationDirectory, string.Format("{0}-{1}{2}", Path.GetFileNameWithoutExtension(sSourceFileName), sCounter, Path.GetExtension(sSourceFileName)));

                    if (!File.Exists(bestName)) {
                        break;
                    }
                }

                if (bestName != string.Empty) {
                    sFinalName = bestName;
                }
                else {
                    throw new ApplicationException("Can't create file!");
                }
            }

            return sFinalName;
        }
    }
}
