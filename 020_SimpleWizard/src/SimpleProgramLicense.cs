/*
 * Wraps a registration object loaded at run time from SimpleRegister.Net.dll and reports the
 * license state of one program. The constructor finds and loads the assembly and creates the
 * object. It then points the object at that program's license file and passwords through
 * SetLicenseParams, and calls CheckLicense. CheckLicense turns the object's current license type
 * into Status, IsActivated and the IsTrial, IsFull, IsOCR and IsServer flags. All members share
 * fRegister. Once it is null, because the license file was not found or Dispose ran,
 * ShowRegistration and CheckLicense do nothing.
 */
using System;
using System.IO;
using System.Reflection;


using Simple.FileFunctions;
using SimpleRegister;


namespace Simple.Wizard
{
    public class SimpleProgramLicense : IDisposable
    {
        private string AssemblyPath = string.Empty;
        /// <summary>
        /// Cleared by SetLicenseParams when the license file is missing, and by Dispose;
        /// ShowRegistration and CheckLicense check it for null first.
        /// </summary>
        private IRegObject fRegister = null;
        private SimpleProgram _ProgramName;
        /// <summary>
        /// Starts as the default install folder; SetLicenseParams looks here for the program's .exe
        /// to read its version.
        /// </summary>
        private string InstallPath = Reg32.GetDefaultFolder("Install");
        private string _RegFile = string.Empty;
        private LicenseStatus _Status;
        private bool _IsActivated;

        /// <summary>
        /// Capability flags set by CheckLicense; code here only ever sets them to true, so a later
        /// check cannot clear them.
        /// </summary>
        public bool IsServer = false;
        public bool IsOCR = false;
        public bool IsFull = false;
        public bool IsTrial = false;
        public string RegFile
        {
            get { return _RegFile; }
        }

        public SimpleProgram ProgramName
        {
            get { return _ProgramName; }
        }

        public LicenseStatus Status
        {
            get { return _Status; }
        }

        public bool IsActivated
        {
            get { return _IsActivated; }
        }

        /// <summary>
        /// A bare file name is resolved under the common application data folder; a full path is
        /// used as given. For example, "scseng04.dll" for a program whose string is P becomes
        /// &lt;CommonApplicationData&gt;\Simple Software\P\scseng04.dll.
        /// </summary>
        private  void SetLicenseParams(string regFileOrPath, string mainPW, string globalPW)
        {
            string strProgram = fRegister.GetProgramString(ref _ProgramName);
            string exe = strProgram + ".exe";

            //figure out path to license file
            if (Files.IsFullPath(regFileOrPath))
            {
                _RegFile = regFileOrPath;
            }
            else
            {
                _RegFile = System.IO.Path.Combine(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Simple Software"), strProgram + @"\" + regFileOrPath);
            }
            // A missing license file drops the registration object before any password is set, so
            // the status query and registration window are skipped from then on.
            if (!File.Exists(_RegFile))
            {
                fRegister = null;
                return;
            }
 
            //file found, set parameters
            fRegister.MainLicenseFilePassword = mainPW;
            fRegister.GlobalAuthorizationCodePassword = globalPW;

            // ProgramVersion is set only when the program's .exe exists in InstallPath; otherwise
            // it is left untouched.
            exe = Path.Combine(InstallPath, exe);
            if (File.Exists(exe))
            {
                string strVerInfo = Files.GetInfo(exe);
                fRegister.ProgramVersion = strVerInfo;
            }

            //link to license file and active program
            fRegister.FingerPrintOptionsCode = 16512;
            fRegister.MainLicenseFileName = RegFile;
            fRegister.ActiveProgram = ProgramName;
        }
  
        /// <summary>
        /// An empty or nonexistent InstallDir keeps the default install folder. Any SimpleProgram
        /// value without a case below skips SetLicenseParams, so CheckLicense then runs against an
        /// object with no license file set.
        /// </summary>
        public SimpleProgramLicense(SimpleProgram ProgramID, string InstallDir="")
        {
            _ProgramName = ProgramID;
            if (!string.IsNullOrEmpty(InstallDir))
            {
                if (Directory.Exists(InstallDir)) InstallPath = InstallDir;
            }
            if (string.IsNullOrEmpty(InstallPath)) InstallPath = Reg32.GetDefaultFolder("Install");
 
            //load register dll and create the registration object
            AssemblyPath = Files.WhichFileExists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SimpleRegister.Net.dll"), 
                 Path.Combine(Reg32.GetDefaultFolder("Install"), "SimpleRegister.Net.dll"), 
                    Path.Combine(AppDomain.CurrentDomain.BaseDirectory,"Dlls\\SimpleRegister.Net.dll"));

            Assembly idapiWrapper = Assembly.LoadFrom(AssemblyPath);
            Object o = idapiWrapper.CreateInstance("SimpleRegister.RegObject");
            fRegister = (IRegObject)o;
            switch (ProgramID)
            {
                case SimpleProgram.SimpleSend:
                    SetLicenseParams("scseng04.dll", "<MAIN_LICENSE_PASSWORD_SEND>", "<GLOBAL_AUTH_PASSWORD_SEND>");
                    break;
                case SimpleProgram.SimpleExport:
                    SetLicenseParams("seeng03.dll", "<MAIN_LICENSE_PASSWORD_EXPORT>", "<GLOBAL_AUTH_PASSWORD_EXPORT>");
                    break;
                case SimpleProgram.JalnoNix:
                    SetLicenseParams("sieng07.dll", "<MAIN_LICENSE_PASSWORD_INDEX>", "<GLOBAL_AUTH_PASSWORD_INDEX>");
                    break;
                case SimpleProgram.SimpleMID:
                    SetLicenseParams("lieng01.dll", "<MAIN_LICENSE_PASSWORD_MID>", "<GLOBAL_AUTH_PASSWORD_MID>");
                    break;
                case SimpleProgram.SimpleQB:
                    SetLicenseParams("sqbeng03.dll", "<MAIN_LICENSE_PASSWORD_QB>", "<GLOBAL_AUTH_PASSWORD_QB>");
                    break;
                case SimpleProgram.SimpleView:
                    // This program's license file sits under the SimpleQC folder rather than a
                    // folder named by the program string, so the path is built here and passed on
                    // already complete.
                    string regFileName = "sqceng04.dll";
                    string regFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Simple Software\\SimpleQC");
                    regFilePath = Files.WhichFileExists(Path.Combine(regFilePath, regFileName),
                        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Simple Software\\SimpleQC\\" + regFileName), "");
                    SetLicenseParams(regFilePath, "<MAIN_LICENSE_PASSWORD_VIEW>", "<GLOBAL_AUTH_PASSWORD_VIEW>");
                    break;
                case SimpleProgram.SimpleServer:
                    SetLicenseParams("sseng04.dll", "<MAIN_LICENSE_PASSWORD_SERVER>", "<GLOBAL_AUTH_PASSWORD_SERVER>");
                    break;     
            }
            CheckLicense();
        }

        /// <summary>
        /// Force is passed straight through; nothing is shown when no license file was found or
        /// after Dispose.
        /// </summary>
        public void ShowRegistration(bool Force)
        {

            bool bForce = Force;
            if (fRegister != null)
            {
                fRegister.Show(bForce);
            }
        }


        /// <summary>
        /// The first switch maps the license type to Status, counting every type other than expired
        /// trial, invalid, transferred and trial as activated; an exception from the check gives
        /// Invalid. Any type whose numeric value is above zero also sets IsActivated. Server sets
        /// IsOCR as well as IsServer.
        /// </summary>
        public void CheckLicense()
        {
            if (fRegister != null)
            {

                try
                {
                    fRegister.CheckRegistration();
                    switch (fRegister.CurrentLicense)
                    {
                        case LicenseType.ExpiredTrail:
                            _Status = LicenseStatus.Expired;
                            break;
                        case LicenseType.InValid:
                            _Status = LicenseStatus.Invalid;
                            break;
                        case LicenseType.TransferedLicense:
                            _Status = LicenseStatus.Transferred;
                            break;
                        case LicenseType.Trail:
                            _Status = LicenseStatus.Trial;
                            break;
                        default:
                            _Status = LicenseStatus.Activated;
                            _IsActivated = true;
                            break;
                    }
                }
                catch
                {
                    _Status = LicenseStatus.Invalid;
                }

                if ((int)fRegister.CurrentLicense > 0)
                {
                    _IsActivated = true;

                }

                switch (fRegister.CurrentLicense)
                {
                    case LicenseType.Trail:
                        IsTrial = true;
                        break;
                    case LicenseType.Full:
                        IsFull = true;
                        break;
                    case LicenseType.OCR:
                        IsOCR = true;
                        break;
                    case LicenseType.Server:
                        IsServer = true;
                        IsOCR = true;
                        break;
                    default:
                        break;
                }
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Only drops the reference to the registration object; an assembly loaded with LoadFrom
        /// stays loaded in the application domain.
        /// </summary>
        public void Dispose()
        {
            if (fRegister != null) fRegister = null;
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
