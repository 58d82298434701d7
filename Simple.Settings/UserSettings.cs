using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml.Serialization;
using Simple.ControlLibrary.Wizard.Models;
using Simple.FileFunctions;

namespace Simple.Settings
{
    public enum WizardMode { New, Modify, Integrated }

    /// <summary>How a job takes its input; the order is that of Job.ConfigType (0, 1, 2).</summary>
    public enum WizardType { [Description("Scanner")] Scan, [Description("Folder")] Full, Both }

    /// <summary>
    /// A job's settings (ConfigFile.Job) with the job file they come from, and the state the
    /// settings wizard keeps beside them. The job file is ConfigFile as XML. Paths in the job keep
    /// their folder keywords; callers resolve them with Folders.ReplaceDefaultSpecialFolders
    /// against ConfigFilePath.
    /// </summary>
    public class UserSettings : INotifyPropertyChanged
    {
        static readonly XmlSerializer Serializer = new XmlSerializer(typeof(ConfigFile));

        /// <summary>The barcode type names the barcode reader knows.</summary>
        static readonly string[] BarcodeNames =
        {
            "Unknown or all", "Australian Post 4 State", "Aztec", "BCD Matrix", "Codabar", "Code 11", "Code 128", "Code 32",
            "Code 39", "Code 39 (3 of 9)", "Code 39 Extended", "Code 93", "Code 93 Extended", "DataMatrix", "Datalogic 2 of 5",
            "EAN 13", "EAN 8", "IATA 2 of 5", "Industry 2 of 5", "IntelligentMail", "Interleaved 2 of 5", "Matrix 2 of 5",
            "Micro QRCode", "Patch Code", "PDF417", "Planet", "Add 2", "Add 5", "PostNet", "QR Code", "Royal Post 4 State",
            "RSS14", "RSSLimited", "Telepen", "UPC-A", "UPC-E"
        };

        ConfigFile _ConfigFile = new ConfigFile();
        string _ConfigFilePath = string.Empty;
        WizardType _WizType;
        bool _IsConfigFileLoaded, _IsConfigFileSaved, _IsFileTypesEnabled;
        List<BarcodeChoice> _BarcodeList;

        public ConfigFile ConfigFile { get { return _ConfigFile; } set { Set(ref _ConfigFile, value); } }
        public string ConfigFilePath { get { return _ConfigFilePath; } set { Set(ref _ConfigFilePath, value); } }
        public WizardType WizType { get { return _WizType; } set { Set(ref _WizType, value); } }
        public bool IsConfigFileLoaded { get { return _IsConfigFileLoaded; } set { Set(ref _IsConfigFileLoaded, value); } }
        public bool IsConfigFileSaved { get { return _IsConfigFileSaved; } set { Set(ref _IsConfigFileSaved, value); } }
        public bool IsFileTypesEnabled { get { return _IsFileTypesEnabled; } set { Set(ref _IsFileTypesEnabled, value); } }

        public WizardMode WizMode { get; set; }
        public string IntegratedMode { get; set; } = string.Empty;
        public string AppName { get; set; } = Reg32.GetOEMName("JalnoNix");
        /// <summary>The wizard that edits these settings, and its first page.</summary>
        public WizardViewModel<UserSettings> WizModel { get; set; }
        public WizardStepViewModelBase<UserSettings> Page1VM { get; set; }

        /// <summary>The database fields the index fields can be mapped to (filled by the wizard).</summary>
        public ObservableCollection<string> FieldMapping { get; set; } = new ObservableCollection<string>();

        /// <summary>The names of the job's index fields.</summary>
        public List<string> OcrFullTextFieldList
        {
            get { return ConfigFile.Job.Index.FieldList.Select(f => f.Name).ToList(); }
        }

        /// <summary>Every barcode type name, those of Job.Barcode.BarcodeType selected.</summary>
        public List<BarcodeChoice> BarcodeList
        {
            get
            {
                if (_BarcodeList == null)
                {
                    var selected = ConfigFile.Job.Barcode.BarcodeType.Split('|');
                    _BarcodeList = BarcodeNames.Select(n => new BarcodeChoice { Name = n, IsSelected = selected.Contains(n) }).ToList();
                }
                return _BarcodeList;
            }
        }

        /// <summary>The selected barcode types as Job.Barcode.BarcodeType holds them.</summary>
        public string BarcodeGetSelected()
        {
            return string.Join("|", BarcodeList.Where(b => b.IsSelected).Select(b => b.Name));
        }

        /// <summary>
        /// Reads a job file. A missing file or one that is not a job file throws, and these
        /// settings stay as they were.
        /// </summary>
        public void OpenConfigFile(string FilePath)
        {
            ConfigFile config;
            using (var stream = File.OpenRead(FilePath))
                config = (ConfigFile)Serializer.Deserialize(stream);
            ConfigFile = config;
            ConfigFilePath = FilePath;
            WizType = (WizardType)config.Job.ConfigType;
            _BarcodeList = null;
            IsConfigFileLoaded = true;
            IsConfigFileSaved = true;
        }

        /// <summary>
        /// Writes the job to FilePath, asking for the file first when SaveAs is set or no path is
        /// given (nothing is saved if that is cancelled). Paths under a keyword folder are stored
        /// with the keyword, %CONFIGFILEFOLDER% being the new job file's folder.
        /// </summary>
        public void SaveConfigFile(string FilePath, bool SaveAs)
        {
            if (SaveAs || string.IsNullOrEmpty(FilePath))
                FilePath = AskConfigFile(string.IsNullOrEmpty(FilePath) ? ConfigFilePath : FilePath);
            if (string.IsNullOrEmpty(FilePath))
                return;

            string oldPath = ConfigFilePath;
            Func<string, string> keywords = path => Folders.InsertKeywordsForDefaultFolders(Folders.ReplaceDefaultSpecialFolders(path, oldPath), FilePath);
            Job job = ConfigFile.Job;
            job.Batch.Input = keywords(job.Batch.Input);
            job.Log.TransformLog = keywords(job.Log.TransformLog);
            job.Database.DataSource = keywords(job.Database.DataSource);
            job.Autofill.MatchSource = keywords(job.Autofill.MatchSource);
            foreach (IndexField field in job.Index.FieldList)
                field.DictFile = keywords(field.DictFile);

            using (var stream = File.Create(FilePath))
                Serializer.Serialize(stream, ConfigFile);
            ConfigFilePath = FilePath;
            IsConfigFileSaved = true;
        }

        // Kept apart so that only a save that asks loads the WPF dialogs.
        [MethodImpl(MethodImplOptions.NoInlining)]
        static string AskConfigFile(string FilePath)
        {
            return Simple.ControlLibrary.Dialogs.SaveDialog(FilePath, "JalnoNix config file (.sic)|*.sic", ".sic");
        }

        public event PropertyChangedEventHandler PropertyChanged;

        void Set<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value))
                return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    /// <summary>One barcode type of the wizard's list and whether the job reads it.</summary>
    public class BarcodeChoice
    {
        public string Name { get; set; }
        public bool IsSelected { get; set; }
    }
}
