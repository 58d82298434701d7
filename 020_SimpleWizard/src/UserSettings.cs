/*
 * Holds the choices made in a setup wizard and carries them out: WPF views bind to its properties
 * and commands, and each setter raises PropertyChanged only when the value actually changes.
 * Folder paths, security options and flags start from registry values read in field initializers,
 * and Finish writes them back, copies sample configs and sets folder context menus and file
 * associations. Separate paths download installers or a config zip with WebClient, report progress
 * through bound properties, and on completion run the installer or unpack and run a config script.
 * CleanUp cancels and disposes whichever of these web clients and background workers were created.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Simple.FileFunctions;
using System.IO;

namespace Simple.Wizard
{
    /// <summary>
    /// Serves as the binding source for the wizard pages; every bound property reports changes
    /// through OnPropertyChanged so the views refresh.
    /// </summary>
    public class UserSettings : System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// Finish skips the registry writes, config copy and context menu steps when this equals
        /// WizardType.Download, and only runs CleanUp and the optional relaunch.
        /// </summary>
        private WizardType _WizType;
        private bool _IsOEM;
        /// <summary>
        /// Kept opposite to _SharePoint2010 by the two setters, so exactly one version is chosen;
        /// 2010 is the starting choice.
        /// </summary>
        private bool _SharePoint2013 = false;
        private int _DownloadProgress;
        private int _DownloadProgressLangPack;
        private bool _FinereaderLangPack;
        private bool _SetOpenTIFFWithSimpleView;
        private bool _SetOpenPDFWithSimpleView;
        private bool _SetBrowseWithSimpleView;
        private bool _IsInstalling;
        private bool _IsDownloading;
        /// <summary>
        /// Caches only a positive result: once the installed check returns true it is never
        /// repeated, while a false value makes every get query again.
        /// </summary>
        private bool _FREngineInstalled = false;
        private bool _FREngineLPInstalled = false;
        /// <summary>
        /// Created by DownloadFinereader and DownloadLanguagePack and null until the first
        /// download; CleanUp cancels a busy client before disposing it.
        /// </summary>
        private System.Net.WebClient wcOCR;
        private System.Net.WebClient wcLP;
        /// <summary>
        /// Started together with the matching download so DownloadProgressChanged can divide bytes
        /// received by elapsed seconds for the speed text.
        /// </summary>
        private System.Diagnostics.Stopwatch swOCR;
        private System.Diagnostics.Stopwatch swLP;
        /// <summary>
        /// Workers that run the downloaded OCR and language pack installers, and the worker that
        /// unzips a downloaded config; each stays null until its step starts.
        /// </summary>
        private System.ComponentModel.BackgroundWorker bgwOCR;
        private System.ComponentModel.BackgroundWorker bgwLP;
        private System.ComponentModel.BackgroundWorker bgw;
        private bool _SIActivated;
        private bool _SIIstalled;
        private bool _SQBActivated;
        private bool _SQBIstalled;
        private bool _SVActivated;
        private bool _SVIstalled;
        private bool _SSActivated;
        private bool _SSIstalled;
        private bool _SCSActivated;
        private bool _SCSIstalled;
        private bool _SEActivated;
        private bool _SEIstalled;
        /// <summary>
        /// Read once per process from the registry default folder named Install; every executable,
        /// DLL and sample-config path below is built on it, and SetOpenWith does nothing when it is
        /// empty.
        /// </summary>
        public static string installPath = Reg32.GetDefaultFolder("Install");
        /// <summary>
        /// Download target for the SharePoint and OCR installers; DownloadFileCompleted,
        /// DownloadConfig and UnzipFile recompute the same folder with the same call instead of
        /// using this field.
        /// </summary>
        private string tempFolder = Folders.TempFolderPath("Sample Vendor");

        public UserSettings()
        {
            // Fills JalnoNixJobs from the folder context menus already in the registry, so jobs
            // registered by an earlier run appear in the list and are written back by SetOpenWith.
            LoadContextJobs();

            //If the config is predefined (for OEM) do not copy sample configs
            string settingConfigFolder = Reg32.GetLMSetting("JalnoNix", "DefaultFolders", "Config", string.Empty);
            // A non-empty Config setting means the config folder was set up in advance, so Finish
            // will not create it, set its permissions or copy the sample jobs unless CopyConfigs
            // is turned on again.
            if (settingConfigFolder.Length > 0) 
                CopyConfigs = false;           
        }

        /// <summary>
        /// Process changes and copy what needs to be copied.
        /// </summary>
        public void Finish()
        {            
            // Nothing is saved for a download-only run; CleanUp below still runs in every case.
            if (_WizType != Wizard.WizardType.Download)
            {
                // All registry writes share one try, so the first failure skips the remaining
                // writes, shows a message and then continues with the config copy.
                try
                {
                    // Reading ConfigFolder here also fills _ConfigFolder with its fallback when
                    // empty, which the directory checks below rely on because they use the field
                    // directly.
                    Reg32.SetDefaultFolder("Config", ConfigFolder);
                    Reg32.SetDefaultFolder("Input", InputFolder);
                    Reg32.SetDefaultFolder("Output", OutputFolder);
                    Reg32.SetDefaultFolder("Log", LogFolder);
                    Reg32.SetDefaultFolder("Backup", BackupFolder);
                    Reg32.SetDefaultFolder("Temp", TempFolder);
                    Reg32.SetLMSetting("JalnoNix", "Security", "AdminPW", AdminPW);
                    Reg32.SetLMSetting("JalnoNix", "Security", "DisableSend", DisableSend.ToString());
                    Reg32.SetLMSetting("JalnoNix", "Security", "MakePermanent", MakePermanent.ToString());
                    Reg32.SetLMSetting("JalnoNix", "DefaultFolders", "ShowOpen", ShowOpen.ToString());
                    Reg32.SetLMSetting("JalnoNix", "Misc", "UsePDFApp", SetDisplayPDFInReader.ToString());
                }
                catch (Exception er)
                {
                    ControlLibrary.Dialogs.MsgBox("Error saving settings! " + er.Message, "Settings Save Error", true);
                }

                // The folder creation and the sample copy both sit under CopyConfigs; with it off,
                // a missing config folder is not created here.
                if (CopyConfigs)
                {
                    try
                    {
                        // Permissions are only changed on a folder this method creates, leaving an
                        // existing folder's access rules as they were.
                        if (Directory.Exists(_ConfigFolder) == false)
                        {
                            Directory.CreateDirectory(_ConfigFolder);

                            //Add write permissions if config folder didn't exist.
                            DirectoryInfo directory = new DirectoryInfo(_ConfigFolder);
                            System.Security.AccessControl.DirectorySecurity ds = directory.GetAccessControl();
                            // Grants the well-known Everyone SID Modify rights, inherited by
                            // subfolders and files below the config folder.
                            ds.AddAccessRule(new System.Security.AccessControl.FileSystemAccessRule(new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, null),
                                System.Security.AccessControl.FileSystemRights.Modify,
                                System.Security.AccessControl.InheritanceFlags.ContainerInherit | System.Security.AccessControl.InheritanceFlags.ObjectInherit,
                                System.Security.AccessControl.PropagationFlags.None,
                                System.Security.AccessControl.AccessControlType.Allow));
                            directory.SetAccessControl(ds);
                        }

                        // Copies the sample configs only when no Samples subfolder exists yet, so
                        // a rerun of the wizard leaves existing samples, including edited ones,
                        // untouched.
                        if (_CopyConfigs && Directory.Exists(Path.Combine(_ConfigFolder, "Samples")) == false)
                            Folders.FolderCopy(Path.Combine(installPath, "Configs"), Path.Combine(_ConfigFolder, "Samples"), true, true);
                    }
                    catch (Exception er)
                    {
                        ControlLibrary.Dialogs.MsgBox("Error copying sample jobs! " + er.Message, "Sample Jobs Error", true);
                    }
                }

                // Runs after the config copy and outside its try; SetOpenWith handles and reports
                // its own errors.
                SetOpenWith();
            }

            // Cancels any download or install still running before the wizard closes.
            CleanUp();

            string[] args = Environment.GetCommandLineArgs();
            // Index 0 holds the executable path, so args[1] is the first user argument; any
            // argument containing run in any letter case, such as /RUN, starts the main program
            // from this assembly's folder, and a failed start is ignored.
            if (args.Length > 1 && args[1].ToLower().Contains("run") == true)
            {
                try
                {
                    System.Diagnostics.Process.Start(Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "JalnoNix.exe"));
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Cleans up background processes, downloads, and installs.
        /// </summary>
        public void CleanUp()
        {
            // Each client and worker is handled the same way: skipped when never created, asked to
            // cancel when busy, then disposed.
            if (wcLP != null)
            {
                if (wcLP.IsBusy == true)
                    wcLP.CancelAsync();

                wcLP.Dispose();
            }

            if (wcOCR != null)
            {
                if (wcOCR.IsBusy == true)
                    wcOCR.CancelAsync();

                wcOCR.Dispose();
            }

            if (bgw != null)
            {
                if (bgw.IsBusy == true)
                    bgw.CancelAsync();

                bgw.Dispose();
            }

            if (bgwLP != null)
            {
                if (bgwLP.IsBusy == true)
                    bgwLP.CancelAsync();

                bgwLP.Dispose();
            }

            if (bgwOCR != null)
            {
                if (bgwOCR.IsBusy == true)
                    bgwOCR.CancelAsync();

                bgwOCR.Dispose();
            }
        }

        #region Public Properties and Commands

        /// <summary>
        /// Job config paths shown in the list; filled by LoadContextJobs and AddJalnoNixJobCommand,
        /// and each entry becomes a folder context menu in SetOpenWith.
        /// </summary>
        private ObservableCollection<string> _JalnoNixJobs = new ObservableCollection<string>();
        public ObservableCollection<string> JalnoNixJobs
        {
            get { return this._JalnoNixJobs; }
        }

        private string _SelectedJob = string.Empty;
        /// <summary>
        /// Job picked in the list; RemoveJalnoNixJobCommand uses it to find both the registry entry
        /// and the list item to remove.
        /// </summary>
        public string SelectedJob
        {
            get { return _SelectedJob; }
            set
            {
                if (value != _SelectedJob)
                {
                    _SelectedJob = value;
                    this.OnPropertyChanged("SelectedJob");
                }
            }
        }       

        /// <summary>
        /// New Install or Upgrade
        /// </summary>
        public WizardType WizType
        {
            get { return _WizType; }
            set
            {
                if (value != _WizType)
                {
                    _WizType = value;
                    OnPropertyChanged("WizType");
                }
            }
        }

        /// <summary>
        /// Returns true if this is an OEM version of software.
        /// </summary>
        public bool IsOEM
        {            
            // Computed on every read: a case-insensitive match of the OEM name with JalnoNix gives
            // false, so a renamed OEM build gives true.
            get {
                if (String.Compare(Reg32.GetOEMName("JalnoNix"), "JalnoNix", true) == 0)
                    _IsOEM = false;
                else
                    _IsOEM = true;

                return _IsOEM;
            }
        }

        /// <summary>
        /// Field initializers read the registry before the constructor body runs, so these defaults
        /// are in place when LoadContextJobs starts.
        /// </summary>
        private string _ConfigFolder = Reg32.GetDefaultFolder("Config");
        public string ConfigFolder
        {
            // An empty registry value falls back to a fixed folder on drive C; the fallback is
            // stored without raising PropertyChanged.
            get
            {
                if (String.IsNullOrEmpty(_ConfigFolder))
                {
                    _ConfigFolder = @"c:\Images";
                }
                return _ConfigFolder;
            }
            set
            {
                if (value != _ConfigFolder)
                {
                    _ConfigFolder = value;
                    OnPropertyChanged("ConfigFolder");
                }
            }
        }

        private string _InputFolder = Reg32.GetDefaultFolder("Input");
        public string InputFolder
        {
            // Falls back to an Input subfolder of ConfigFolder; for example, with no registry
            // values at all ConfigFolder becomes c:\Images and this becomes c:\Images\Input.
            get
            {
                if (String.IsNullOrEmpty(_InputFolder))                
                    _InputFolder = System.IO.Path.Combine(ConfigFolder, "Input");
                
                return _InputFolder;
            }
            set
            {
                if (value != _InputFolder)
                {
                    _InputFolder = value;
                    OnPropertyChanged("InputFolder");
                }
            }
        }

        private string _OutputFolder = Reg32.GetDefaultFolder("Output");
        public string OutputFolder
        {
            // Same fallback as InputFolder, using an Output subfolder of ConfigFolder.
            get
            {
                if (String.IsNullOrEmpty(_OutputFolder))                
                    _OutputFolder = System.IO.Path.Combine(ConfigFolder, "Output");
                
                return _OutputFolder;
            }
            set
            {
                if (value != _OutputFolder)
                {
                    _OutputFolder = value;
                    OnPropertyChanged("OutputFolder");
                }
            }
        }

        private string _LogFolder = Reg32.GetDefaultFolder("Log");
        public string LogFolder
        {
            // Same fallback as InputFolder, using a Logs subfolder of ConfigFolder.
            get
            {
                if (String.IsNullOrEmpty(_LogFolder))                
                    _LogFolder = System.IO.Path.Combine(ConfigFolder, "Logs");
                
                return _LogFolder;
            }
            set
            {
                if (value != _LogFolder)
                {
                    _LogFolder = value;
                    OnPropertyChanged("LogFolder");
                }
            }
        }

        private string _BackupFolder = Reg32.GetDefaultFolder("Backup");
        public string BackupFolder
        {
            // Same fallback as InputFolder, using a Backup subfolder of ConfigFolder.
            get
            {
                if (String.IsNullOrEmpty(_BackupFolder))                
                    _BackupFolder = System.IO.Path.Combine(ConfigFolder, "Backup");
                
                return _BackupFolder;
            }
            set
            {
                if (value != _BackupFolder)
                {
                    _BackupFolder = value;
                    OnPropertyChanged("BackupFolder");
                }
            }
        }

        private string _TempFolder = Reg32.GetDefaultFolder("Temp");
        public string TempFolder
        {
            // Unlike the other subfolders, Temp falls back to a fixed folder on drive C rather
            // than to a folder under ConfigFolder.
            get
            {
                if (String.IsNullOrEmpty(_TempFolder))
                {
                    _TempFolder = @"c:\Temp";
                }
                return _TempFolder;
            }
            set
            {
                if (value != _TempFolder)
                {
                    _TempFolder = value;
                    OnPropertyChanged("TempFolder");
                }
            }
        }

        /// <summary>
        /// Null when the registry has no value; Finish writes whatever this holds back to the same
        /// Security setting.
        /// </summary>
        private string _AdminPW = Reg32.GetLMSetting("JalnoNix", "Security", "AdminPW", null);
        public string AdminPW
        {
            get { return _AdminPW; }
            set
            {
                if (value != _AdminPW)
                {
                    _AdminPW = value;
                    OnPropertyChanged("AdminPW");
                }
            }
        }

        /// <summary>
        /// Starts from the same stored password as AdminPW, so a password saved earlier already
        /// matches its confirmation when the wizard opens.
        /// </summary>
        private string _AdminPWConfirm = Reg32.GetLMSetting("JalnoNix", "Security", "AdminPW", null);
        public string AdminPWConfirm
        {
            get { return _AdminPWConfirm; }
            set
            {
                if (value != _AdminPWConfirm)
                {
                    _AdminPWConfirm = value;
                    OnPropertyChanged("AdminPWConfirm");
                }
            }
        }

        /// <summary>
        /// Stored as text and converted with Strings.CBool, defaulting to "0" when the setting is
        /// missing; Finish writes it back with ToString.
        /// </summary>
        private bool _DisableSend = Strings.CBool(Reg32.GetLMSetting("JalnoNix", "Security", "DisableSend", "0"));
        public bool DisableSend
        {
            get { return _DisableSend; }
            set
            {
                if (value != _DisableSend)
                {
                    _DisableSend = value;
                    OnPropertyChanged("DisableSend");
                }
            }
        }

        /// <summary>
        /// Parsed as an integer with 0 both as the default text and as the fallback for text that
        /// fails to parse.
        /// </summary>
        private int _MakePermanent = Strings.CInt(Reg32.GetLMSetting("JalnoNix", "Security", "MakePermanent", "0"), 0);
        public int MakePermanent
        {
            get { return _MakePermanent; }
            set
            {
                if (value != _MakePermanent)
                {
                    _MakePermanent = value;
                    OnPropertyChanged("MakePermanent");
                }
            }
        }

        /// <summary>
        /// Read from the DefaultFolders section and written back there by Finish.
        /// </summary>
        private bool _ShowOpen = Strings.CBool(Reg32.GetLMSetting("JalnoNix", "DefaultFolders", "ShowOpen", "0"));
        public bool ShowOpen
        {
            get { return _ShowOpen; }
            set
            {
                if (value != _ShowOpen)
                {
                    _ShowOpen = value;
                    OnPropertyChanged("ShowOpen");
                }
            }
        }

        /// <summary>
        /// Source of the config zip; the download uses it at start, and UnzipFile reads it again to
        /// find the file name, so it should stay the same until unzipping ends.
        /// </summary>
        private string _DownloadConfigURL = string.Empty;
        public string DownloadConfigURL
        {
            get { return _DownloadConfigURL; }
            set
            {
                if (value != _DownloadConfigURL)
                {
                    _DownloadConfigURL = value;
                    OnPropertyChanged("DownloadConfigURL");
                }
            }
        }

        private bool _SharePoint2010 = true;
        /// <summary>
        /// Setting this also sets SharePoint2013 to the opposite. For example, setting it to false
        /// stores false, sets SharePoint2013 to true, whose setter tries to set this back to false,
        /// finds no change and stops, so SharePoint2013 is raised first and then SharePoint2010.
        /// </summary>
        public bool SharePoint2010
        {
            get { return _SharePoint2010; }
            set
            {
                if (value != _SharePoint2010)
                {
                    _SharePoint2010 = value;
                    SharePoint2013 = !value;
                    OnPropertyChanged("SharePoint2010");
                }
            }
        }

        public bool SharePoint2013
        {
            get { return _SharePoint2013; }
            set
            {
                // Mirror of the SharePoint2010 setter; the change check on each side is what ends
                // the mutual calls after one round.
                if (value != _SharePoint2013)
                {
                    _SharePoint2013 = value;
                    SharePoint2010 = !value;
                    OnPropertyChanged("SharePoint2013");
                }
            }
        }

        /// <summary>
        /// Hidden at start; shown or hidden by the FinereaderLangPack setter.
        /// </summary>
        private System.Windows.Visibility _ProgressVisibility = System.Windows.Visibility.Hidden;
        public System.Windows.Visibility ProgressVisibility
        {
            get { return _ProgressVisibility; }
            set
            {
                if (value != _ProgressVisibility)
                {
                    _ProgressVisibility = value;
                    OnPropertyChanged("ProgressVisibility");
                }
            }
        }

        /// <summary>
        /// Shared by the OCR engine, SharePoint and config downloads, so only one of them should be
        /// running at a time to keep the bar meaningful.
        /// </summary>
        public int DownloadProgress
        {
            get { return _DownloadProgress; }
            set
            {
                if (value != _DownloadProgress)
                {
                    _DownloadProgress = value;
                    OnPropertyChanged("DownloadProgress");
                }
            }
        }

        public int DownloadProgressLangPack
        {
            get { return _DownloadProgressLangPack; }
            set
            {
                if (value != _DownloadProgressLangPack)
                {
                    _DownloadProgressLangPack = value;
                    OnPropertyChanged("DownloadProgressLangPack");
                }
            }
        }        

        private string _DownloadWizardStatus = string.Empty;
        /// <summary>
        /// Status text for the SharePoint and config downloads: a DownloadStatus name while
        /// working, an error message on failure, or empty once the SharePoint install ends.
        /// </summary>
        public string DownloadWizardStatus
        {
            get { return _DownloadWizardStatus; }
            set
            {
                if (value != _DownloadWizardStatus)
                {
                    _DownloadWizardStatus = value;
                    OnPropertyChanged("DownloadWizardStatus");
                }
            }
        }

        private string _MessageOCR = string.Empty;
        /// <summary>
        /// Status for the OCR engine: a DownloadStatus name during download and install, the error
        /// message on failure, and empty again after installing.
        /// </summary>
        public string MessageOCR
        {
            get { return _MessageOCR; }
            set
            {
                if (value != _MessageOCR)
                {
                    _MessageOCR = value;
                    OnPropertyChanged("MessageOCR");
                }
            }
        }

        private string _MessageOCRSpeed = string.Empty;
        /// <summary>
        /// Speed text such as 200.0 kb/s, written by DownloadProgressChanged and cleared when the
        /// download ends.
        /// </summary>
        public string MessageOCRSpeed
        {
            get { return _MessageOCRSpeed; }
            set
            {
                if (value != _MessageOCRSpeed)
                {
                    _MessageOCRSpeed = value;
                    OnPropertyChanged("MessageOCRSpeed");
                }
            }
        }

        private string _MessageLP = string.Empty;
        /// <summary>
        /// Same role as MessageOCR for the language pack download and install.
        /// </summary>
        public string MessageLP
        {
            get { return _MessageLP; }
            set
            {
                if (value != _MessageLP)
                {
                    _MessageLP = value;
                    OnPropertyChanged("MessageLP");
                }
            }
        }

        private string _MessageLPSpeed = string.Empty;
        public string MessageLPSpeed
        {
            get { return _MessageLPSpeed; }
            set
            {
                if (value != _MessageLPSpeed)
                {
                    _MessageLPSpeed = value;
                    OnPropertyChanged("MessageLPSpeed");
                }
            }
        }

        private bool _CopyConfigs = true;
        /// <summary>
        /// Turned off by the constructor when a config folder setting already exists; Finish skips
        /// folder creation and the sample copy while it is false.
        /// </summary>
        public bool CopyConfigs
        {
            get { return _CopyConfigs; }
            set
            {
                if (value != _CopyConfigs)
                {
                    _CopyConfigs = value;
                    OnPropertyChanged("CopyConfigs");
                }
            }
        }

        public bool FinereaderLangPack
        {
            get
            {
                return _FinereaderLangPack;
            }
            set
            {
                // Showing the progress area follows this choice, so turning the language pack
                // option off hides the progress display again.
                if (value != _FinereaderLangPack)
                {
                    _FinereaderLangPack = value;

                    if (_FinereaderLangPack == true)
                        ProgressVisibility = System.Windows.Visibility.Visible;
                    else
                        ProgressVisibility = System.Windows.Visibility.Hidden;

                    OnPropertyChanged("FinereaderLangPack");
                }
            }
        }

        /// <summary>
        /// Read from the Misc section as UsePDFApp and written back there by Finish.
        /// </summary>
        private bool _SetDisplayPDFInReader = Strings.CBool(Reg32.GetLMSetting("JalnoNix", "Misc", "UsePDFApp", "0"));
        public bool SetDisplayPDFInReader
        {
            get { return _SetDisplayPDFInReader; }
            set
            {
                if (value != _SetDisplayPDFInReader)
                {
                    _SetDisplayPDFInReader = value;
                    OnPropertyChanged("SetDisplayPDFInReader");
                }
            }
        }

        /// <summary>
        /// The three SimpleView options only take effect in SetOpenWith, and any of them being set
        /// requires SimpleView.exe in the install folder.
        /// </summary>
        public bool SetOpenTIFFWithSimpleView
        {
            get
            {
                return _SetOpenTIFFWithSimpleView;
            }
            set
            {
                if (value != _SetOpenTIFFWithSimpleView)
                {
                    _SetOpenTIFFWithSimpleView = value;
                    OnPropertyChanged("SetOpenTIFFWithSimpleView");
                }
            }
        }

        public bool SetOpenPDFWithSimpleView
        {
            get
            {
                return _SetOpenPDFWithSimpleView;
            }
            set
            {
                if (value != _SetOpenPDFWithSimpleView)
                {
                    _SetOpenPDFWithSimpleView = value;
                    OnPropertyChanged("SetOpenPDFWithSimpleView");
                }
            }
        }

        public bool SetBrowseWithSimpleView
        {
            get
            {
                return _SetBrowseWithSimpleView;
            }
            set
            {
                if (value != _SetBrowseWithSimpleView)
                {
                    _SetBrowseWithSimpleView = value;
                    OnPropertyChanged("SetBrowseWithSimpleView");
                }
            }
        }

        /// <summary>
        /// True while an installer process runs; the download commands cannot execute while this or
        /// IsDownloading is set.
        /// </summary>
        public bool IsInstalling
        {
            get { return _IsInstalling; }
            set
            {
                if (value != _IsInstalling)
                {
                    _IsInstalling = value;
                    OnPropertyChanged("IsInstalling");
                }
            }
        }

        private bool _IsSilentInstall = true;
        /// <summary>
        /// On by default; when set, the OCR and language pack installers are started with
        /// silent-install arguments.
        /// </summary>
        public bool IsSilentInstall
        {
            get { return _IsSilentInstall; }
            set
            {
                if (value != _IsSilentInstall)
                {
                    _IsSilentInstall = value;
                    OnPropertyChanged("IsSilentInstall");
                }
            }
        }

        /// <summary>
        /// True from the start of any download until its completion handler runs; used by the
        /// CanExecute checks of the download and install commands.
        /// </summary>
        public bool IsDownloading
        {
            get { return _IsDownloading; }
            set
            {
                if (value != _IsDownloading)
                {
                    _IsDownloading = value;
                    OnPropertyChanged("IsDownloading");
                }
            }
        }

        private string _ButtonDownloadOCR = "Download";
        /// <summary>
        /// The caption doubles as the state of DownloadFinereaderCommand: Download starts a
        /// transfer and Cancel stops it, so these exact strings must match the switch cases.
        /// </summary>
        public string ButtonDownloadOCR
        {
            get { return _ButtonDownloadOCR; }
            set
            {
                if (value != _ButtonDownloadOCR)
                {
                    _ButtonDownloadOCR = value;
                    OnPropertyChanged("ButtonDownloadOCR");
                }
            }
        }

        private string _ButtonDownloadLP = "Download";
        public string ButtonDownloadLP
        {
            get { return _ButtonDownloadLP; }
            set
            {
                if (value != _ButtonDownloadLP)
                {
                    _ButtonDownloadLP = value;
                    OnPropertyChanged("ButtonDownloadLP");
                }
            }
        }

        private string _SetupOCR = string.Empty;
        /// <summary>
        /// Not read or written anywhere else in this class apart from its own setter and binding.
        /// </summary>
        public string SetupOCR
        {
            get { return _SetupOCR; }
            set
            {
                if (value != _SetupOCR)
                {
                    _SetupOCR = value;
                    OnPropertyChanged("SetupOCR");
                }
            }
        }

        private string _SetupLanguage = string.Empty;
        public string SetupLanguage
        {
            get { return _SetupLanguage; }
            set
            {
                if (value != _SetupLanguage)
                {
                    _SetupLanguage = value;
                    OnPropertyChanged("SetupLanguage");
                }
            }
        }

        public bool FREngineInstalled
        {
            // Checked on each read until the installed program list reports the engine;
            // RunWorkerCompleted raises this name after an install so bindings read it again.
            get
            {
                if (_FREngineInstalled == false)
                    _FREngineInstalled = InstalledProgram.IsInstalled("FineReader Engine", false);

                return _FREngineInstalled;
            }
        }        

        public bool FREngineLPInstalled
        {
            // Same caching as FREngineInstalled, for the language pack.
            get
            {
                if (_FREngineLPInstalled == false)
                    _FREngineLPInstalled = InstalledProgram.IsInstalled("FineReader Language Pack", false);

                return _FREngineLPInstalled;
            }
        }

        /// <summary>
        /// Compares password and password confirmation.
        /// </summary>
        /// <returns>True if password and password confirmation are the same</returns>
        public bool IsPasswordMatching()
        {
            // String.Compare with ignoreCase false is a case-sensitive, culture-aware comparison;
            // two null values compare equal, so an unset password and confirmation count as
            // matching.
            bool isMatching = false;
            isMatching = (String.Compare(this.AdminPW, this.AdminPWConfirm, false) == 0) ? true : false;
            // Makes WPF requery CanExecute so controls bound to commands that depend on the match
            // update right away.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
            return isMatching;
        }

        /// <summary>
        /// Command to open a browse dialog for the default config folder.
        /// </summary>
        public System.Windows.Input.ICommand BrowseConfigCommand
        {
            // Each get builds a new SimpleCommand; the command holds no state of its own and reads
            // everything from this object when it runs.
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        string folder = ControlLibrary.Dialogs.BrowseFolder(this.ConfigFolder, "Default Folder for Job Config Files");
                        // An empty result is treated as a cancelled dialog, so the folder stays as
                        // it was.
                        if (folder.Length > 0)
                        {
                            this.ConfigFolder = folder;
                        }
                    },
                };
            }
        }

        /// <summary>
        /// Same pattern as BrowseConfigCommand: the dialog starts at the current folder and only a
        /// non-empty choice replaces it.
        /// </summary>
        public System.Windows.Input.ICommand BrowseInputCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        string folder = ControlLibrary.Dialogs.BrowseFolder(this.InputFolder, "Default Folder for Importing Files");
                        if (folder.Length > 0)
                        {
                            this.InputFolder = folder;
                        }
                    },
                };
            }
        }

        public System.Windows.Input.ICommand BrowseOutputCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        string folder = ControlLibrary.Dialogs.BrowseFolder(this.OutputFolder, "Default Folder for Storing Files");
                        if (folder.Length > 0)
                        {
                            this.OutputFolder = folder;
                        }
                    },
                };
            }
        }

        public System.Windows.Input.ICommand BrowseLogCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        string folder = ControlLibrary.Dialogs.BrowseFolder(this.LogFolder, "Default Folder for Data Files");
                        if (folder.Length > 0)
                        {
                            this.LogFolder = folder;
                        }
                    },
                };
            }
        }

        /// <summary>
        /// Each product command below forwards to its handler, which opens DownloadManager when the
        /// product is missing or the registration window when it is installed.
        /// </summary>
        public System.Windows.Input.ICommand SICommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { SICommand_Click(); },
                };
            }
        }

        public System.Windows.Input.ICommand SVCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { SVCommand_Click(); },
                };
            }
        }

        public System.Windows.Input.ICommand SECommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { SECommand_Click(); },
                };
            }
        }

        public System.Windows.Input.ICommand SCSCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { SCSCommand_Click(); },
                };
            }
        }

        public System.Windows.Input.ICommand SSCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { SSCommand_Click(); },
                };
            }
        }

        public System.Windows.Input.ICommand SQBCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { SQBCommand_Click(); },
                };
            }
        }

        /// <summary>
        /// Same browse pattern as the other folder commands, applied to BackupFolder.
        /// </summary>
        public System.Windows.Input.ICommand BrowseBackupCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        string folder = ControlLibrary.Dialogs.BrowseFolder(this.BackupFolder, "Default Folder for Data Files");
                        if (folder.Length > 0)
                        {
                            this.BackupFolder = folder;
                        }
                    },
                };
            }
        }

        /// <summary>
        /// Same browse pattern, applied to TempFolder.
        /// </summary>
        public System.Windows.Input.ICommand BrowseTempCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        string folder = ControlLibrary.Dialogs.BrowseFolder(this.TempFolder, "Folder for Files Being Processed");
                        if (folder.Length > 0)
                        {
                            this.TempFolder = folder;
                        }
                    },
                };
            }
        }

        public System.Windows.Input.ICommand DownloadConfigCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        // An empty URL does nothing here, so DownloadConfig's own empty check only
                        // matters for other callers.
                        if (!String.IsNullOrEmpty(DownloadConfigURL))
                            DownloadConfig(DownloadConfigURL);
                    },
                };
            }
        }

        /// <summary>
        /// Install the SharePoint client
        /// </summary>
        public System.Windows.Input.ICommand InstallSharePointCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => (IsDownloading == false && IsInstalling == false),
                    ExecuteDelegate = x =>
                    {
                        DownloadSharePoint();
                    }
                };
            }
        }

        private void DownloadSharePoint()
        {
            // The file name part of the URL doubles as the local file name in tempFolder, both for
            // the delete check and for the download target.
            string url = GetSharePointURL();
            if (!Directory.Exists(tempFolder))
                Folders.CreateAnyFolder(tempFolder);

            if (System.IO.File.Exists(Path.Combine(tempFolder, Path.GetFileName(url))))
            {
                // A failed delete of an earlier copy is shown, but the download still starts.
                try
                {
                    System.IO.File.Delete(Path.Combine(tempFolder, Path.GetFileName(url)));
                }
                catch (Exception e)
                {
                    System.Windows.MessageBox.Show(e.Message);
                }
            }

            using (System.Net.WebClient wc = new System.Net.WebClient())
            {
                wc.DownloadProgressChanged += delegate(object o, System.Net.DownloadProgressChangedEventArgs e)
                {
                    DownloadProgress = e.ProgressPercentage;
                };

                // On success the completion handler goes straight to InstallSharePoint, which
                // waits for the installer to exit before returning.
                wc.DownloadFileCompleted += delegate(object o, System.ComponentModel.AsyncCompletedEventArgs e)
                {
                    IsDownloading = false;
                    if (e.Error != null)
                        DownloadWizardStatus = e.Error.Message;
                    else
                        InstallSharePoint(Path.Combine(tempFolder, Path.GetFileName(url)));
                };

                // The status and IsDownloading are set before the transfer starts, so bound
                // controls and command states change before any progress event arrives.
                DownloadWizardStatus = DownloadStatus.Downloading.ToString();
                IsDownloading = true;
                wc.DownloadFileAsync(new Uri(url), Path.Combine(tempFolder, Path.GetFileName(url)));
            }
        }

        private void InstallSharePoint(string sharePointExePath)
        {
            // Returns silently when no downloaded file exists, leaving the status as the download
            // left it.
            if (System.IO.File.Exists(sharePointExePath) == false) return;
            DownloadWizardStatus = DownloadStatus.Installing.ToString();
            IsInstalling = true;

            int exitCode = 0;
            System.Diagnostics.Process p = new System.Diagnostics.Process();
            p.StartInfo.FileName = sharePointExePath;
            p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Minimized;
            p.Start();
            // Waits for the installer to finish so its exit code can decide below whether to
            // register the client DLL.
            p.WaitForExit();
            exitCode = p.ExitCode;
            p.Close();
            IsInstalling = false;
            DownloadWizardStatus = string.Empty;
            DownloadProgress = 0;

            // Only exit code 0 is treated as success; any other code leaves the DLL unchanged and
            // shows no message.
            if (exitCode == 0)
            {
                CopySimpleSharePointDll();
            }
        }

        private void CopySimpleSharePointDll()
        {
            // The chosen version's DLL is copied under one common name, and each version is
            // registered with the regasm of a matching Framework folder under SystemRoot.
            string origDLLName = "SimpleSharePoint2010.dll";
            string dllName = "SimpleSharePoint.dll";

            string environmentSystemRoot = System.Environment.GetEnvironmentVariable("SystemRoot");
            string regasm = Path.Combine(environmentSystemRoot, @"Microsoft.NET\Framework\v2.0.50727\regasm.exe");

            if (Directory.Exists(installPath) == false) return;

            // SharePoint2013 switches both the source DLL and the regasm path; otherwise the 2010
            // pair set above is used.
            if (SharePoint2013 == true)
            {
                origDLLName = "SimpleSharePoint2013.dll";
                regasm = Path.Combine(environmentSystemRoot, @"Microsoft.NET\Framework\v4.0.30319\regasm.exe");
            }

            // Nothing happens without the versioned DLL in the install folder, so an existing
            // common-name DLL stays registered.
            if (System.IO.File.Exists(Path.Combine(installPath, origDLLName)) == false) return;

            try
            {
                // An existing common-name DLL is unregistered before deletion so the registry does
                // not keep entries for the replaced file.
                if (System.IO.File.Exists(Path.Combine(installPath, dllName)) == true)
                {
                    RegisterDll(true, regasm, dllName);
                    System.IO.File.Delete(Path.Combine(installPath, dllName));
                }

                // Overwrites the target if the delete above left it, then registers the new copy.
                System.IO.File.Copy(Path.Combine(installPath, origDLLName), Path.Combine(installPath, dllName), true);
                RegisterDll(false, regasm, dllName);

                // Both message boxes use the OEM name as their caption, so the branding follows
                // Reg32.GetOEMName.
                System.Windows.MessageBox.Show("SharePoint Client has been installed successfully.", Simple.FileFunctions.Reg32.GetOEMName("JalnoNix"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message, Simple.FileFunctions.Reg32.GetOEMName("JalnoNix"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }

        private void RegisterDll(bool unregister, string command, string dllPath)
        {
            System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo();
            psi.FileName = command;
            // The working directory is the install folder because the DLL is passed by file name
            // only.
            psi.WorkingDirectory = installPath;

            // Only the /unregister switch differs between registering and unregistering; the exit
            // code is not checked, so a failure here goes unreported.
            if (unregister)
                psi.Arguments = "/unregister " + dllPath;
            else
                psi.Arguments = dllPath;

            System.Diagnostics.Process prog = System.Diagnostics.Process.Start(psi);
            // Waits so the unregister finishes before the caller deletes the file, and the
            // register finishes before the success message.
            prog.WaitForExit();
        }

        public System.Windows.Input.ICommand DownloadFinereaderCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x =>
                        (ButtonDownloadOCR == "Cancel" || (_IsDownloading == false && _IsInstalling == false)),
                    ExecuteDelegate = x =>
                        {
                            switch (ButtonDownloadOCR)
                            {
                                case "Download":
                                    // The caption switches before the download starts so the
                                    // button shows Cancel while DownloadFinereader sets
                                    // IsDownloading.
                                    ButtonDownloadOCR = "Cancel";
                                    DownloadFinereader();
                                    break;

                                // Cancelling the client makes DownloadFileCompleted run with
                                // Cancelled set, which resets the status, progress and partial
                                // file.
                                case "Cancel":
                                    ButtonDownloadOCR = "Download";
                                    if (wcOCR != null)
                                    {
                                        if (wcOCR.IsBusy)
                                            wcOCR.CancelAsync();
                                    }

                                    if (swOCR != null)
                                    {
                                        // Reset stops the stopwatch and clears its elapsed time.
                                        if (swOCR.IsRunning)
                                            swOCR.Reset();
                                    }

                                    break;
                            }

                            // Requeries CanExecute so the other download button is enabled or
                            // disabled to match the new state.
                            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
                        },
                };
            }
        }

        public System.Windows.Input.ICommand DownloadLanguagePackCommand
        {
            get
            {
                // Mirror of DownloadFinereaderCommand for the language pack, using
                // ButtonDownloadLP, wcLP and swLP.
                return new SimpleCommand
                {
                    CanExecuteDelegate = x =>
                        (ButtonDownloadLP == "Cancel" || (_IsDownloading == false && _IsInstalling == false)),
                    ExecuteDelegate = x =>
                        {
                            switch (ButtonDownloadLP)
                            {
                                case "Download":
                                    ButtonDownloadLP = "Cancel";
                                    DownloadLanguagePack();
                                    break;

                                case "Cancel":
                                    ButtonDownloadLP = "Download";
                                    if (wcLP != null)
                                    {
                                        if (wcLP.IsBusy)
                                            wcLP.CancelAsync();
                                    }

                                    if (swLP != null)
                                    {
                                        if (swLP.IsRunning)
                                            swLP.Reset();
                                    }
                                    break;
                            }

                            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
                        },
                };
            }
        }

        private void SICommand_Click()
        {
            // A product that is not installed opens the download dialog modally and returns
            // without touching the activation flag.
            if (SIIstalled == false)
            {
                DownloadManager DM = new DownloadManager(SimpleProduct.SimpleEndex);
                DM.ShowDialog();
                return;
            }

            // ShowRegWindow true opens the registration window and rechecks the license before
            // SIActivated is set from the result.
            SIActivated = IsLicenseActive(SimpleRegister.SimpleProgram.JalnoNix, true);
        }

        /// <summary>
        /// The remaining product handlers follow the same install-or-register pattern with their
        /// own product values and flags.
        /// </summary>
        private void SVCommand_Click()
        {
            if (SVIstalled == false)
            {
                DownloadManager DM = new DownloadManager(SimpleProduct.SimpleView);
                DM.ShowDialog();
                return;
            }

            SVActivated = IsLicenseActive(SimpleRegister.SimpleProgram.SimpleView, true);
        }

        private void SQBCommand_Click()
        {
            if (SQBIstalled == false)
            {
                DownloadManager DM = new DownloadManager(SimpleProduct.SimpleQB);
                DM.ShowDialog();
                return;
            }

            SQBActivated = IsLicenseActive(SimpleRegister.SimpleProgram.SimpleQB, true);
        }

        private void SECommand_Click()
        {
            if (SEInstalled == false)
            {
                DownloadManager DM = new DownloadManager(SimpleProduct.SimpleExport);
                DM.ShowDialog();
                return;
            }

            SEActivated = IsLicenseActive(SimpleRegister.SimpleProgram.SimpleExport, true);
        }

        private void SSCommand_Click()
        {
            if (SSIstalled == false)
            {
                DownloadManager DM = new DownloadManager(SimpleProduct.SimpleSend);
                DM.ShowDialog();
                return;
            }

            SSActivated = IsLicenseActive(SimpleRegister.SimpleProgram.SimpleSend, true);
        }

        private void SCSCommand_Click()
        {
            if (SCSIstalled == false)
            {
                DownloadManager DM = new DownloadManager(SimpleProduct.SimpleCoversheet);
                DM.ShowDialog();
                return;
            }

            SCSActivated = IsLicenseActive(SimpleRegister.SimpleProgram.SimpleCoversheet, true);
        }

        public System.Windows.Input.ICommand AddJalnoNixJobCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        // The open dialog starts in the config folder and is limited to .sic
                        // files; an empty result means nothing was chosen.
                        string job = ControlLibrary.Dialogs.OpenDialog(_ConfigFolder, "JalnoNix config file (.sic)|*.sic", ".sic");
                        if (job.Length > 0)
                            JalnoNixJobs.Add(job);
                    },
                };
            }
        }

        public System.Windows.Input.ICommand RemoveJalnoNixJobCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        // The registry entry is found from the selected path through
                        // GetContextName, the same naming SetOpenWith uses when adding it.
                        Reg32.DeleteFolderContextMenu(GetContextName(_SelectedJob));
                        _JalnoNixJobs.Remove(_SelectedJob);
                    },
                };
            }
        }

        private string GetContextName(string jobFile)
        {
            // Builds the registry key name from the job file name without extension and with
            // spaces removed; if GetFileNameNoExt yields My Scan Job, the name is
            // JalnoNix.MyScanJob.
            return "JalnoNix." + Files.GetFileNameNoExt(jobFile).Replace(" ", "");
        }

        private void LoadContextJobs()
        {
            // Reads the folder shell verbs under HKEY_CLASSES_ROOT; the key is opened read-only
            // and disposed by the using block.
            using (Microsoft.Win32.RegistryKey rKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(@"Directory\shell\"))
            {
                string[] subKeys = rKey.GetSubKeyNames();

                string jobPath = string.Empty;

                foreach (string subKey in subKeys)
                {
                    // Only verbs with the JalnoNix. prefix written by SetOpenWith count as jobs;
                    // the job path is taken back out of each stored command line.
                    if (subKey.StartsWith("JalnoNix."))
                    {
                        jobPath = Files.GetJobPathFromCommandLine(Reg32.FolderContextCommand(subKey));
                        JalnoNixJobs.Add(jobPath);
                    }
                }
            }
        }

        /// <summary>
        /// Invokes methods to set context menus and file associations, requires admin.
        /// </summary>
        private void SetOpenWith()
        {
            // Without an install folder there is no path for SimpleView or the main executable, so
            // no menus or associations are written.
            if (installPath.Length == 0)
                return;

            string simpleViewPath = Path.Combine(installPath, "SimpleView.exe");

            try
            {
                // If any SimpleView option is on but its executable is missing, this returns
                // before writing the job menus and file associations as well.
                if (_SetOpenPDFWithSimpleView == true ||
                    _SetOpenTIFFWithSimpleView == true ||
                    _SetBrowseWithSimpleView == true)
                {
                    if (File.Exists(simpleViewPath) == false)
                    {
                        ControlLibrary.Dialogs.MsgBox("SimpleView is not installed! File associations will not be changed.", "Cannot Save Settings", true);
                        return;
                    }
                }

                if (SetBrowseWithSimpleView == true)
                {
                    // The shell replaces %1 with the clicked folder, which SimpleView gets as its
                    // argument in quotes.
                    string command = simpleViewPath + " \"%1\"";
                    Reg32.AddFolderContextMenu("Browse with SimpleView", "SimpleView.Browse", command);
                }

                string command2 = null;

                foreach (string context in _JalnoNixJobs)
                {
                    // For a job C:\Jobs\Scan.sic and install folder C:\App the command is
                    // "C:\App\JalnoNix.exe" /c:"C:\Jobs\Scan.sic" /i:"%1", so the clicked folder
                    // becomes the input.
                    command2 = "\"" + System.IO.Path.Combine(installPath, @"JalnoNix.exe") + "\" /c:\"" + context + "\" /i:\"%1\"";
                    // The menu caption is the job name without extension, and the key name comes
                    // from GetContextName, which LoadContextJobs reads back by its prefix.
                    Reg32.AddFolderContextMenu(Files.GetFileNameNoExt(context), GetContextName(context), command2);
                }
            }
            catch (Exception er)
            {
                ControlLibrary.Dialogs.MsgBox("Error setting context menus! " + er.Message, "Context Menu Error", true);
            }

            // The associations sit outside the try above and report failures through
            // AssociateFileExt's false result, each type on its own.
            if (SetOpenTIFFWithSimpleView == true)
            {                
                if (Reg32.AssociateFileExt(".tif", "SimpleView.TIF", "TIF File", null, simpleViewPath) == false)
                    Simple.ControlLibrary.Dialogs.MsgBox("Error registering TIFF file association.", "Cannot Register File Type", true);
            }

            if (SetOpenPDFWithSimpleView == true)
            {
                if (Reg32.AssociateFileExt(".pdf", "SimpleView.PDF", "Adobe Acrobat Document", null, simpleViewPath) == false)
                    Simple.ControlLibrary.Dialogs.MsgBox("Error registering PDF file association.", "Cannot Register File Type", true);
            }
        }

        #region FREngine

        private void DownloadFinereader()
        {
            // Downloads into tempFolder; the file name from the URL must match the FREngine.exe
            // name that DownloadFileCompleted looks for.
            string FileURL = @"http://downloads.example/FREngine.exe";
            string filename = Path.GetFileName(FileURL);

            try
            {                
                if (!Directory.Exists(tempFolder))
                    Folders.CreateAnyFolder(tempFolder);

                // A fresh stopwatch and client are created on every start, and the user state
                // string tells the shared handlers which download an event belongs to.
                swOCR = new System.Diagnostics.Stopwatch();
                wcOCR = new System.Net.WebClient();
                wcOCR.DownloadProgressChanged += new System.Net.DownloadProgressChangedEventHandler(DownloadProgressChanged);
                wcOCR.DownloadFileCompleted += new System.ComponentModel.AsyncCompletedEventHandler(DownloadFileCompleted);

                List<string> urls = new List<string>() { FileURL, Path.Combine(tempFolder, filename) };

                swOCR.Start();
                IsDownloading = true;
                MessageOCR = DownloadStatus.Downloading.ToString();
                // The third argument is the user state; DownloadProgressChanged and
                // DownloadFileCompleted switch on this exact text.
                wcOCR.DownloadFileAsync(new Uri(urls[0]), urls[1], "FREngine.exe");
            }
            catch (Exception ex)
            {
                Simple.ControlLibrary.Dialogs.MsgBox(ex.Message, "Sample Vendor", true);
            }
        }

        private void DownloadLanguagePack()
        {
            // Same flow as DownloadFinereader, with its own client, stopwatch, message and user
            // state.
            string FileURL = @"http://downloads.example/FRLanguagePack.exe";
            string filename = Path.GetFileName(FileURL);

            try
            {                
                if (!Directory.Exists(tempFolder))
                    Folders.CreateAnyFolder(tempFolder);

                swLP = new System.Diagnostics.Stopwatch();
                wcLP = new System.Net.WebClient();
                wcLP.DownloadProgressChanged += new System.Net.DownloadProgressChangedEventHandler(DownloadProgressChanged);
                wcLP.DownloadFileCompleted += new System.ComponentModel.AsyncCompletedEventHandler(DownloadFileCompleted);

                List<string> urls = new List<string>() { FileURL, Path.Combine(tempFolder, filename) };

                swLP.Start();
                IsDownloading = true;
                MessageLP = DownloadStatus.Downloading.ToString();
                wcLP.DownloadFileAsync(new Uri(urls[0]), urls[1], "FRLanguagePack.exe");
            }
            catch (Exception ex)
            {
                Simple.ControlLibrary.Dialogs.MsgBox(ex.Message, "Sample Vendor", true);
            }
        }

        private void DownloadProgressChanged(object sender, System.Net.DownloadProgressChangedEventArgs e)
        {
            // Events with any other user state, including none, fall through the switch and change
            // nothing.
            switch ((string)e.UserState)
            {
                case "FREngine.exe":
                    // Speed is kilobytes received divided by elapsed seconds; for example
                    // 2,048,000 bytes after 10 seconds is 2000 / 10, shown as 200.0 kb/s.
                    if (swOCR != null)
                        MessageOCRSpeed = ((Convert.ToDouble(e.BytesReceived) / 1024) / swOCR.Elapsed.TotalSeconds).ToString("0.0") + " kb/s";
                    else
                        MessageOCRSpeed = string.Empty;
                    DownloadProgress = e.ProgressPercentage;
                    break;

                case "FRLanguagePack.exe":
                    if (swLP != null)
                        MessageLPSpeed = ((Convert.ToDouble(e.BytesReceived) / 1024) / swLP.Elapsed.TotalSeconds).ToString("0.0") + " kb/s";
                    else
                        MessageLPSpeed = string.Empty;
                    DownloadProgressLangPack = e.ProgressPercentage;
                    break;
            }
        }

        private void DownloadFileCompleted(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            // Recomputes the download folder with the same call used for tempFolder, so the
            // completed file is found where it was saved.
            string appFolder = Folders.TempFolderPath("Sample Vendor");

            switch ((string)e.UserState)
            {
                case "FREngine.exe":
                    // Cancelled and failed downloads share one branch; the message is Cancelled
                    // when there is no error and the error text otherwise, and any partial file is
                    // deleted.
                    if (e.Cancelled == true || e.Error != null)
                    {
                        IsDownloading = false;
                        MessageOCRSpeed = string.Empty;
                        MessageOCR = e.Error == null ? DownloadStatus.Cancelled.ToString() : e.Error.Message;
                        ButtonDownloadOCR = "Download";
                        DownloadProgress = 0;
                        swOCR.Stop();
                        if (System.IO.File.Exists(Path.Combine(appFolder, "FREngine.exe")))
                        {
                            try
                            {
                                System.IO.File.Delete(Path.Combine(appFolder, "FREngine.exe"));
                            }
                            catch { }
                        }
                        System.Windows.Input.CommandManager.InvalidateRequerySuggested();
                    }
                    else
                    {
                        MessageOCRSpeed = string.Empty;
                        IsDownloading = false;
                        MessageOCR = DownloadStatus.Ready.ToString();
                        swOCR.Stop();
                        ButtonDownloadOCR = "Download";
                        // The installer only runs if the downloaded file exists; it runs on a
                        // BackgroundWorker so waiting for the process does not hold up the
                        // completion handler.
                        if (System.IO.File.Exists(Path.Combine(appFolder, "FREngine.exe")))
                        {
                            //Begin Install...
                            bgwOCR = new System.ComponentModel.BackgroundWorker();
                            bgwOCR.WorkerSupportsCancellation = true;
                            bgwOCR.DoWork += delegate(object o, System.ComponentModel.DoWorkEventArgs ea)
                            {
                                try
                                {
                                    // These property changes happen on the worker thread, before
                                    // the installer is started.
                                    MessageOCR = DownloadStatus.Installing.ToString();
                                    IsInstalling = true;
                                    System.Diagnostics.Process p = new System.Diagnostics.Process();

                                    p.StartInfo.FileName = Path.Combine(appFolder, "FREngine.exe");
                                    // The silent switches are passed only when IsSilentInstall is
                                    // set; otherwise the installer runs with no arguments.
                                    if (this.IsSilentInstall == true)
                                        p.StartInfo.Arguments = @"/S /v/qn.";

                                    p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Minimized;
                                    p.Start();
                                    p.WaitForExit();
                                    p.Close();
                                }
                                catch { }
                            };

                            // Raising FREngineInstalled makes bindings read the getter again,
                            // which rechecks the installed program list.
                            bgwOCR.RunWorkerCompleted += delegate(object o, System.ComponentModel.RunWorkerCompletedEventArgs ea)
                            {
                                DownloadProgress = 0;
                                MessageOCR = string.Empty;
                                IsInstalling = false;
                                this.OnPropertyChanged("FREngineInstalled");
                                System.Windows.Input.CommandManager.InvalidateRequerySuggested();
                            };
                            bgwOCR.RunWorkerAsync();
                            //End Install
                        }
                    }
                    break;

                case "FRLanguagePack.exe":
                    // Same cancel and error handling as the engine branch; the shared requery at
                    // the end of the method updates the command states.
                    if (e.Cancelled == true || e.Error != null)
                    {
                        IsDownloading = false;
                        MessageLPSpeed = string.Empty;
                        MessageLP = e.Error == null ? DownloadStatus.Cancelled.ToString() : e.Error.Message;
                        ButtonDownloadLP = "Download";
                        DownloadProgressLangPack = 0;
                        swLP.Stop();
                        if (System.IO.File.Exists(Path.Combine(appFolder, "FRLanguagePack.exe")))
                        {
                            try
                            {
                                System.IO.File.Delete(Path.Combine(appFolder, "FRLanguagePack.exe"));
                            }
                            catch { }
                        }
                    }
                    else
                    {
                        MessageLPSpeed = string.Empty;
                        MessageLP = DownloadStatus.Ready.ToString();
                        IsDownloading = false;
                        swLP.Stop();
                        // The language pack stopwatch is cleared after a successful download, so a
                        // later Cancel finds no stopwatch to reset.
                        swLP = null;
                        ButtonDownloadLP = "Download";

                        if (System.IO.File.Exists(Path.Combine(appFolder, "FRLanguagePack.exe")))
                        {
                            //Begin Install...
                            bgwLP = new System.ComponentModel.BackgroundWorker();
                            bgwLP.WorkerSupportsCancellation = true;
                            bgwLP.DoWork += delegate(object o, System.ComponentModel.DoWorkEventArgs ea)
                            {
                                try
                                {
                                    MessageLP = DownloadStatus.Installing.ToString();
                                    IsInstalling = true;
                                    System.Diagnostics.Process p = new System.Diagnostics.Process();

                                    p.StartInfo.FileName = Path.Combine(appFolder, "FRLanguagePack.exe");
                                    if (this.IsSilentInstall == true)
                                        p.StartInfo.Arguments = @"/S /v/qn.";

                                    p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Minimized;
                                    p.Start();
                                    p.WaitForExit();
                                    p.Close();
                                }
                                catch { }
                            };

                            // Raising FREngineLPInstalled makes bindings recheck the language
                            // pack's install state.
                            bgwLP.RunWorkerCompleted += delegate(object o, System.ComponentModel.RunWorkerCompletedEventArgs ea)
                            {
                                DownloadProgressLangPack = 0;
                                MessageLP = string.Empty;
                                IsInstalling = false;
                                this.OnPropertyChanged("FREngineLPInstalled");
                                System.Windows.Input.CommandManager.InvalidateRequerySuggested();
                            };
                            bgwLP.RunWorkerAsync();
                            //End Install
                        }
                    }
                    break;
            }
            // Runs for both downloads so both buttons update once IsDownloading is false again.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
        }

        #endregion

        #region iDownloader

        private void DownloadConfig(string FileURL)
        {
            // Config downloads land in the same temp folder as the installers, under the file name
            // taken from the URL.
            string appFolder = Folders.TempFolderPath("Sample Vendor");
            string URL = FileURL;
            string filename = Path.GetFileName(URL);

            try
            {
                if (!Directory.Exists(appFolder))
                    Folders.CreateAnyFolder(appFolder);

                if (URL.Length == 0)
                    throw new Exception("Please check URL");

                if (System.IO.File.Exists(Path.Combine(appFolder, filename)))
                {
                    try
                    {
                        // A file that cannot be deleted is rethrown to the outer catch, which
                        // shows the message and skips the download.
                        System.IO.File.Delete(Path.Combine(appFolder, filename));
                    }
                    catch (Exception)
                    {
                        throw;
                    }
                }

                using (System.Net.WebClient wc = new System.Net.WebClient())
                {
                    wc.DownloadProgressChanged += new System.Net.DownloadProgressChangedEventHandler(wc_DownloadProgressChanged);
                    wc.DownloadFileCompleted += new System.ComponentModel.AsyncCompletedEventHandler(wc_DownloadFileCompleted);
                    this.DownloadWizardStatus = DownloadStatus.Downloading.ToString();
                    // Completion goes to wc_DownloadFileCompleted, which hands a successful
                    // download to UnzipFile.
                    wc.DownloadFileAsync(new Uri(URL), Path.Combine(appFolder, Path.GetFileName(URL)));
                }
            }
            catch (Exception ex)
            {
                Simple.ControlLibrary.Dialogs.MsgBox(ex.Message, "Sample Vendor", true);
            }
        }

        private void wc_DownloadProgressChanged(object sender, System.Net.DownloadProgressChangedEventArgs e)
        {
            this.DownloadProgress = e.ProgressPercentage;
        }

        private void wc_DownloadFileCompleted(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            DownloadProgress = 0;
            // On error the message replaces the status and nothing is unzipped.
            if (e.Error != null)
            {
                DownloadWizardStatus = e.Error.Message;
                return;
            }
            DownloadWizardStatus = DownloadStatus.Unzipping.ToString();
            UnzipFile();
        }

        /// <summary>
        /// Unzip the archive to temp folder
        /// </summary>
        private void UnzipFile()
        {
            string appFolder = Folders.TempFolderPath("Sample Vendor");
            // The zip name is taken from the current DownloadConfigURL; for a URL ending in
            // jobs.zip the archive is temp\jobs.zip and it is unpacked into temp\jobs.
            string URL = this.DownloadConfigURL;
            string zipFile = Path.GetFileName(URL);
            string zipFileNameNoExt = Path.GetFileNameWithoutExtension(zipFile);
            string zipFileExtractFolder = Path.Combine(appFolder, zipFileNameNoExt);

            bgw = new System.ComponentModel.BackgroundWorker();

            bgw.DoWork += delegate(object sender, System.ComponentModel.DoWorkEventArgs e)
            {
                // Extraction runs on the worker thread and overwrites files left by an earlier
                // unpack of the same archive.
                using (Ionic.Zip.ZipFile z = Ionic.Zip.ZipFile.Read(Path.Combine(appFolder, zipFile)))
                {
                    foreach (Ionic.Zip.ZipEntry zipfile in z)
                    {
                        zipfile.Extract(zipFileExtractFolder, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently);
                    }
                }
            };

            // Runs the config script from the extract folder once the worker finishes.
            bgw.RunWorkerCompleted += delegate(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
            {
                DownloadWizardStatus = DownloadStatus.Installing.ToString();
                RunConfig(zipFileExtractFolder);
            };
            bgw.RunWorkerAsync();
        }

        private void RunConfig(string FolderPath)
        {
            try
            {
                // Only files named config with some extension in the top level of the extract
                // folder are considered, and the first one passing the type check is run.
                string[] files = Directory.GetFiles(FolderPath, "config.*");
                string configFilePath = string.Empty;

                foreach (string file in files)
                {
                    if (FileTypes.IsInType(file, new string[] { "exe,vbs,bat" }) == true)
                    {
                        configFilePath = file;
                        break;
                    }
                }

                System.Diagnostics.Process p = new System.Diagnostics.Process();
                try
                {
                    p.StartInfo.FileName = configFilePath;
                    p.StartInfo.Arguments = "";
                    p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;

                    p.Start();
                    // Waits for the script to finish before the status becomes Completed and the
                    // folder is deleted.
                    p.WaitForExit();
                    p.Close();
                }
                catch (Exception ex)
                {
                    System.Windows.MessageBox.Show(ex.Message);
                }

                this.DownloadWizardStatus = DownloadStatus.Completed.ToString();
                if (Directory.Exists(Path.GetDirectoryName(configFilePath)) == true)
                {
                    try
                    {
                        // Deletes the folder holding the script, which is the extract folder,
                        // along with everything unpacked into it.
                        Directory.Delete(Path.GetDirectoryName(configFilePath), true);
                    }
                    catch (Exception ex)
                    {
                        System.Windows.MessageBox.Show("Deleting folder:" + ex.Message);
                    }
                }
            }
            catch (Exception er)
            {
                // Any failure outside the process start, such as a missing extract folder, ends up
                // as the status text.
                this.DownloadWizardStatus = er.Message;
            }
        }

        #endregion

        #region SimpleView Programs

        public bool ProgramInstalled(SimpleRegister.SimpleProgram progEnum)
        {
            // Each product counts as installed when its executable exists under installPath; the
            // QB program sits in a qb subfolder, and values not listed here give false.
            switch (progEnum)
            {
                case SimpleRegister.SimpleProgram.JalnoNix:
                    return GetFile("JalnoNix.exe");
                case SimpleRegister.SimpleProgram.SimpleExport:
                    return GetFile("SimpleExport.exe");
                case SimpleRegister.SimpleProgram.SimpleSend:
                    return GetFile("SimpleSend.exe");
                case SimpleRegister.SimpleProgram.SimpleCoversheet:
                    return GetFile("SimpleCoversheet.exe");
                case SimpleRegister.SimpleProgram.SimpleView:
                    // SimpleView counts as installed when either SimpleView.exe or SimpleQC.exe is
                    // found, taken as a non-empty result from WhichFileExists.
                    string result = Files.WhichFileExists(Path.Combine(installPath, "SimpleView.exe"), Path.Combine(installPath, "SimpleQC.exe"), string.Empty);
                    return !string.IsNullOrEmpty(result);
                case SimpleRegister.SimpleProgram.SimpleQB:
                    return GetFile(@"qb\SimpleQB.exe");
                case SimpleRegister.SimpleProgram.LoanImporter:
                    return GetFile("LoanImporter.exe");
                default:
                    return false;
            }
        }

        /// <summary>
        /// Determines if the File exists a the specific path.
        /// </summary>
        private bool GetFile(string FileName)
        {
            return System.IO.File.Exists(System.IO.Path.Combine(installPath, FileName));
        }

        public bool SIActivated
        {
            get
            {
                return _SIActivated;
            }
            set
            {
                // Raises PropertyChanged on every set, even when the value is unchanged, so the
                // result of each registration check reaches the view.
                _SIActivated = value;
                OnPropertyChanged("SIActivated");
            }
        }

        public bool SIIstalled
        {
            // Checks the disk on every read and stores the result in the field as a side effect.
            get { return _SIIstalled = ProgramInstalled(SimpleRegister.SimpleProgram.JalnoNix); }
        }

        public bool SQBActivated
        {
            get
            {
                return _SQBActivated;
            }
            set
            {
                _SQBActivated = value;
                OnPropertyChanged("SQBActivated");
            }
        }

        public bool SQBIstalled
        {
            get { return _SQBIstalled = ProgramInstalled(SimpleRegister.SimpleProgram.SimpleQB); }
        }

        public bool SVActivated
        {
            get
            {
                return _SVActivated;
            }
            set
            {
                _SVActivated = value;
                OnPropertyChanged("SVActivated");
            }
        }

        public bool SVIstalled
        {
            get { return _SVIstalled = ProgramInstalled(SimpleRegister.SimpleProgram.SimpleView); }
        }

        public bool SSActivated
        {
            get
            {
                return _SSActivated;
            }
            set
            {
                _SSActivated = value;
                OnPropertyChanged("SSActivated");
            }
        }

        public bool SSIstalled
        {
            get { return _SSIstalled = ProgramInstalled(SimpleRegister.SimpleProgram.SimpleSend); }
        }

        public bool SCSActivated
        {
            get
            {
                return _SCSActivated;
            }
            set
            {
                _SCSActivated = value;
                OnPropertyChanged("SCSActivated");
            }
        }

        public bool SCSIstalled
        {
            get { return _SCSIstalled = ProgramInstalled(SimpleRegister.SimpleProgram.SimpleCoversheet); }
        }

        public bool SEActivated
        {
            get
            {
                return _SEActivated;
            }
            set
            {
                _SEActivated = value;
                OnPropertyChanged("SEActivated");
            }
        }

        public bool SEInstalled
        {
            get { return _SEIstalled = ProgramInstalled(SimpleRegister.SimpleProgram.SimpleExport); }
        }

        /// <summary>
        /// Returns true if the given program has been activated.
        /// </summary>
        public bool IsLicenseActive(SimpleRegister.SimpleProgram ProgramType, bool ShowRegWindow = false)
        {
            bool isActive = false;

            using (SimpleProgramLicense license = new SimpleProgramLicense(ProgramType, installPath))
            {
                // With ShowRegWindow false the current state is just read; with true the
                // registration window is shown and the license rechecked first.
                if (ShowRegWindow == true)
                {
                    license.ShowRegistration(true);
                    license.CheckLicense();
                }

                // Read before the using block ends, because the license object is disposed
                // afterwards.
                isActive = license.IsActivated;
            }

            return isActive;
        }

        #endregion

        #region Application Info

        public bool Is64bit(string host)
        {
            // Opens the machine's LocalMachine hive by host name; the x86 Program Files value
            // exists only on 64-bit Windows, so its presence means 64-bit.
            using (Microsoft.Win32.RegistryKey reg = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, host))
            {
                using (Microsoft.Win32.RegistryKey reg1 = reg.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\"))
                {
                    return (reg1.GetValue("ProgramFilesDir (x86)") != null);
                }
            }
        }

        public string GetSharePointURL()
        {
            string url = string.Empty;
            string URLX64 = @"http://downloads.example/sp2010_x64.msi";
            string URLX86 = @"http://downloads.example/sp2010_x86.msi";
            string URLX64_2013 = @"http://downloads.example/sp2013_x64.msi";
            string URLX86_2013 = @"http://downloads.example/sp2013_x86.msi";

            // Picks the installer by version and by 64-bit Windows; the SharePoint setters keep
            // exactly one version true, so only one branch sets the URL.
            if (SharePoint2010 == true)
            {
                if (Is64bit(System.Environment.MachineName))
                    url = URLX64;
                else
                    url = URLX86;
            }

            if (SharePoint2013 == true)
            {
                if (Is64bit(System.Environment.MachineName))
                    url = URLX64_2013;
                else
                    url = URLX86_2013;
            }
        
            return url;
        }

        #endregion

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        private void OnPropertyChanged(string propertyName)
        {
            // The null check covers the case where no view has subscribed yet.
            if (PropertyChanged != null)
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
