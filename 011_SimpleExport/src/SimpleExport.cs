using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using Microsoft.Win32;
using Simple.FileFunctions;

namespace Simple.Export
{
    /// <summary>
    /// Exposed to COM through the iSimpleExport interface; ClassInterfaceType.None means no class
    /// interface is generated, so COM clients reach only the members that iSimpleExport declares.
    /// </summary>
    [Guid("350095E6-684D-4838-AD69-B9495A6184A3"), ComVisible(true), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(typeof(iSimpleExport))]
    public class SimpleExport :  iSimpleExport
	{
        /// <summary>
        /// Keys for GetDefaultFolder. Every entry except ConfigFileFolder is read from a registry
        /// value of the same name; ConfigFileFolder is the directory of the current JobFile.
        /// </summary>
        public enum DefaultFolders
        {
            Backup,
            Config,
            Input,
            Install,
            Log,
            Output,
            Temp,
            ConfigFileFolder
        }

        /// <summary>
        /// Keys for GetSpecialFolder, which maps each entry to an Environment folder, an
        /// environment variable or a registry value; ReplacePath uses them to expand the matching
        /// %TOKEN% placeholders.
        /// </summary>
        public enum SpecialFolders
        {
            AppData,
            CommonAppData,
            Windows,
            System,
            MyDocuments,
            MyPictures,
            CommonDocuments,
            MyDesktop,
            UserTemp,
            ProgramFiles
        }

        /// <summary>
        /// Scratch file that FileTransform writes the XSLT result into before moving it onto the
        /// real target, so a failed transform leaves an existing output file untouched. JobFileRead
        /// assigns a fresh value for every job.
        /// </summary>
        private string _tempFile = Files.TempFileExt("tmp");
        /// <summary>
        /// Per-instance marker used to drop SKIP columns. The skipped positions are first
        /// overwritten with this value and then removed by value, so the indexes of the other
        /// positions do not shift during the overwrite pass, and real data is very unlikely to
        /// match the marker and be removed by mistake.
        /// </summary>
        private string _guid = Guid.NewGuid().ToString();
        /// <summary>
        /// Set only by IncrementMaxFiles when the group number variable is bumped. It makes RunJob
        /// and ProcessOutputFile rebuild the output path from OutputFile, makes LoadSettings leave
        /// AppendTo blank, and makes FileTransform move an existing output aside instead of
        /// deleting it.
        /// </summary>
        private bool _isGroupIncreased;
        /// <summary>
        /// The DataSet name becomes the root element of the XML that the stylesheet receives, and
        /// each table name below becomes the element name of that table's rows.
        /// </summary>
        private DataSet _dataSet = new DataSet("myDataSet");
        private DataTable _tableVariables = new DataTable("Variables");
        private DataTable _tableSettings = new DataTable("Settings");
        private DataTable _tableFields = new DataTable("Fields");
        private DataTable _tableIndex = new DataTable("Index");
        private DataTable _tableImages = new DataTable("Images");
        /// <summary>
        /// Count of data lines found by ValidateIndexFile, header excluded, and published to the
        /// stylesheet as Settings.IndexLines.
        /// </summary>
        private int _indexLines;
        /// <summary>
        /// Row cursor into _tableIndex while LoadImages fills it; it advances only for lines that
        /// are kept.
        /// </summary>
        private int _indexLine;
        /// <summary>
        /// Position of the IMAGEPATH field in the field list after SKIP fields are removed, set by
        /// LoadFields. It stays at 0 when no field is named IMAGEPATH, so the first kept column is
        /// then treated as the image path.
        /// </summary>
        private int _imageSource;
        /// <summary>
        /// Row cursor into _tableImages; it advances once per kept index line. LoadImages does not
        /// reset it; JobFileRead does.
        /// </summary>
        private int _imageRow;
        /// <summary>
        /// The underscored path fields hold token-expanded copies made by ReplacePath(), while the
        /// public properties keep the configured text. JobFileSave writes the public values, so
        /// tokens such as %DEFAULTOUTPUT% survive a save.
        /// </summary>
        private string _xsltFile = String.Empty;
        private string _imageFolder = String.Empty;
        private string _indexFile = string.Empty;
        private string _outputFile = String.Empty;
        private string _outputFileName = String.Empty;
        private string _outputFileExt = String.Empty;
        private string _outputDirectory = String.Empty;
        /// <summary>
        /// Shared reader used in turn by ValidateIndexFile, LoadIndex and LoadImages; each of them
        /// opens and closes its own instance.
        /// </summary>
        private StreamReader _streamReader;
        private List<string> _arrayFieldNames = new List<string>();
        private List<string> _arrayFieldTypes = new List<string>();
        /// <summary>
        /// Positions in the full, unreduced field list whose name is SKIP. LoadIndex and LoadImages
        /// use the same positions to drop matching columns from index lines, so field names and
        /// index columns stay aligned.
        /// </summary>
        private List<int> _arraySkipFields = new List<int>();
        private List<string> _arrayIndexFileLine = new List<string>();
        private List<string> _arrayIndexFileColumns = new List<string>();
        /// <summary>
        /// One-element separator array built by ProcessDelimiter as quote + delimiter + quote. When
        /// a line does not split with it, several readers strip the quotes from element 0 in place,
        /// and the bare delimiter then stays in effect for every later split in the job.
        /// </summary>
        private String[] _splitSeparators;

        /// <summary>
        /// Name/Value/Type rows of job variables. JobFileRead fills it; LoadVariables,
        /// ParseOutputPath, AppendAutomatically and ValidateFileds read it; IncrementMaxFiles
        /// updates it; JobFileSave writes it back. It is separate from _tableVariables, the
        /// reshaped copy placed into the DataSet.
        /// </summary>
        public DataTable TableVariables
        {
            get { return tableVariables; }
            set { tableVariables = value; }
        }

        DataTable tableVariables = new DataTable();
        /// <summary>
        /// Once true, either because the user answered Yes or because silent mode is on, later
        /// missing source images are skipped without asking again.
        /// </summary>
        public bool UserMissingSourceImage = false;
        /// <summary>
        /// Read by LoadImages when mDuplicatesPrompt is set: true gives an image that already
        /// exists in the output a numbered name, false keeps the name as is.
        /// </summary>
        public bool UserSaveBoth = false;
        /// <summary>
        /// When true, ShowErrorMessage never opens a message box, even if EnableErrorMessageBox is
        /// set.
        /// </summary>
        public bool RunningAsService = false;

        /// <summary>
        /// Result of the JobFileRead run triggered by the last assignment to JobFile; false also
        /// when that file did not exist and the name did not contain "xml".
        /// </summary>
        public bool IsJobFileParsed
        {
            get
            {
                return isJobFileParsed;
            }
        }

        private bool isJobFileParsed = false;

        /// <summary>
        /// Gate for ShowErrorMessage; with the default false, errors reach only ErrorMessage and
        /// the log.
        /// </summary>
        public bool EnableErrorMessageBox
        {
            get { return enableErrorMessageBox; }
            set { enableErrorMessageBox = value; }
        }
        bool enableErrorMessageBox = false;

        /// <summary>
        /// WriteProcessingLog prepends every log entry, so during a run this holds all entries,
        /// newest first, separated by "\n\r". When RunJob stops early it overwrites the text with a
        /// single summary line.
        /// </summary>
        public string ErrorMessage
        {
            get { return errorMessage; }
        }
        string errorMessage = String.Empty;

        /// <summary>
        /// The m-prefixed flags below are plain job settings. Each is saved by JobFileSave and
        /// restored by SettingsRead under the key string those two methods share, so a key changed
        /// in one method must be changed in the other.
        /// </summary>
        public bool mAppendAutomatically
        {
            get { return _mAppendAutomatically;}
            set { _mAppendAutomatically = value;}
        }
        private bool _mAppendAutomatically;

        public bool mBackupSourceFile
        {
            get { return _mBackupSourceFile; }
            set { _mBackupSourceFile = value; }
        }
        private bool _mBackupSourceFile;

        public bool mRemoveProcessedIndexFiles
        {
            get { return _mRemoveProcessedIndexFiles; }
            set { _mRemoveProcessedIndexFiles = value; }
        }
        private bool _mRemoveProcessedIndexFiles;

        public bool mMoveProcessedIndexFiles
        {
            get { return _mMoveProcessedIndexFiles; }
            set { _mMoveProcessedIndexFiles = value; }
        }
        private bool _mMoveProcessedIndexFiles;

        public bool mLeaveProcessedIndexFiles
        {
            get { return _mLeaveProcessedIndexFiles; }
            set { _mLeaveProcessedIndexFiles = value; }
        }
        private bool _mLeaveProcessedIndexFiles;

        public bool mSourceFilesCopy
        {
            get { return _mSourceFilesCopy; }
            set { _mSourceFilesCopy = value; }
        }
        private bool _mSourceFilesCopy;

        public bool mSourceFilesMove
        {
            get { return _mSourceFilesMove; }
            set { _mSourceFilesMove = value; }
        }
        private bool _mSourceFilesMove;

        public bool mSourceFilesLeave
        {
            get { return _mSourceFilesLeave; }
            set { _mSourceFilesLeave = value; }
        }
        private bool _mSourceFilesLeave;

        public bool mSourceFilesToBase64
        {
            get { return _mSourceFilesToBase64; }
            set { _mSourceFilesToBase64 = value; }
        }
        private bool _mSourceFilesToBase64;

        public bool mDuplicatesOverwrite
        {
            get { return _mDuplicatesOverwrite; }
            set { _mDuplicatesOverwrite = value; }
        }
        private bool _mDuplicatesOverwrite;

        public bool mDuplicatesSaveBoth
        {
            get { return _mDuplicatesSaveBoth; }
            set { _mDuplicatesSaveBoth = value; }
        }
        private bool _mDuplicatesSaveBoth;

        public bool mDuplicatesPrompt
        {
            get { return _mDuplicatesPrompt; }
            set { _mDuplicatesPrompt = value; }
        }
        private bool _mDuplicatesPrompt;

        public bool mSkipHeaderRow
        {
            get { return _mSkipHeaderRow; }
            set { _mSkipHeaderRow = value; }
        }
        private bool _mSkipHeaderRow;

        public bool mEnableProcessingLog
        {
            get { return _mEnableProcessingLog; }
            set { _mEnableProcessingLog = value; }
        }
        private bool _mEnableProcessingLog;

        public bool mSilentMode
        {
            get { return _mSilentMode; }
            set { _mSilentMode = value; }
        }
        private bool _mSilentMode;

        public bool mSeparateOutput
        {
            get { return _mSeparateOutput; }
            set { _mSeparateOutput = value; }
        }
        private bool _mSeparateOutput;

        public bool mForceXmlClosingTag
        {
            get { return _mForceXmlClosingTag; }
            set { _mForceXmlClosingTag = value; }
        }
        private bool _mForceXmlClosingTag;

        /// <summary>
        /// Encoding for the transform output; Encoding.Default unless the job asks for UTF8.
        /// </summary>
        private Encoding _TextEncoding = Encoding.Default;

        /// <summary>
        /// String face of _TextEncoding, used by the job file. The getter returns only "UTF8" or
        /// "DEFAULT". The setter compares case-insensitively against "UTF8" alone, so "utf8"
        /// selects UTF-8 while "UTF-8" or any other text selects Encoding.Default; a null value
        /// throws from ToUpper.
        /// </summary>
        public string TextEncoding
        {
            get
            {
                if (this._TextEncoding == Encoding.UTF8) return "UTF8";
                return "DEFAULT";
            }
            set
            {
                if (value.ToUpper() == "UTF8") this._TextEncoding = Encoding.UTF8;
                else this._TextEncoding = Encoding.Default;
            }
        }

        /// <summary>
        /// Literal delimiter text, comma by default; ProcessDelimiter turns the word Tab into a tab
        /// character.
        /// </summary>
        public string Delimiter
        {
            get { return delimiter; }
            set { delimiter = value; }
        }
        string delimiter = ",";

        /// <summary>
        /// Configured output path. It may hold path tokens expanded by ReplacePath and
        /// %VariableName% tokens expanded by ParseOutputPath.
        /// </summary>
        public string OutputFile
        {
            get { return outputFile; }
            set { outputFile = value; }
        }
        string outputFile = string.Empty;

        /// <summary>
        /// Configured index file path, possibly holding path tokens.
        /// </summary>
        public string IndexFile
        {
            get { return indexFile; }
            set { indexFile = value; }
        }
        string indexFile = string.Empty;

        /// <summary>
        /// When not blank, JobFileSave writes this value as IndexFile instead of the IndexFile
        /// property.
        /// </summary>
        private string _OriginalIndexFile = String.Empty;

        public string OriginalIndexFile
        {
            get { return _OriginalIndexFile; }
            set { _OriginalIndexFile = value; }
        }

        /// <summary>
        /// Stylesheet path. ValidateFileds requires the expanded path to exist as a file.
        /// </summary>
        public string XsltFile
        {
            get { return xsltFile; }
            set { xsltFile = value; }
        }
        string xsltFile = string.Empty;

        /// <summary>
        /// Base folder for relative image paths in the index file; it also becomes
        /// Settings.ImageFolder and the input folder for FilesCopyMove.
        /// </summary>
        public string ImageFolder
        {
            get { return imageFolder; }
            set { imageFolder = value; }
        }
        string imageFolder = string.Empty;

        /// <summary>
        /// Pipe-separated field names in index column order. A name equal to IMAGEPATH, in any
        /// case, marks the image column; a name equal to SKIP, trimmed and in any case, drops that
        /// column.
        /// </summary>
        public string FieldNames
        {
            get { return fieldNames; }
            set { fieldNames = value; }
        }
        string fieldNames = string.Empty;

        /// <summary>
        /// Pipe-separated field types matching FieldNames one to one; ValidateFileds rejects
        /// differing counts.
        /// </summary>
        public string FieldTypes
        {
            get { return fieldTypes; }
            set { fieldTypes = value; }
        }
        string fieldTypes = string.Empty;

        /// <summary>
        /// Assigning a job file parses it at once, which resets the per-job tables and overwrites
        /// every property the file names; the parse result is exposed through IsJobFileParsed.
        /// </summary>
        public string JobFile
        {
            get { return jobFile; }
            set 
            { 
                jobFile = value;
                isJobFileParsed = JobFileRead(JobFile);
            }
        }
        string jobFile = string.Empty;

        /// <summary>
        /// Root element name of the job file: JobFileRead takes it from the DataSet name and
        /// JobFileSave writes it back as the root.
        /// </summary>
        public string TemplateType
        {
            get { return templateType; }
            set { templateType = value; }
        }
        string templateType = string.Empty;

        /// <summary>
        /// Has no body; the instance is usable straight after construction.
        /// </summary>
        public void New()
        {
        }

        /// <summary>
        /// Runs the whole export using the current properties. It returns without throwing on every
        /// handled failure and leaves the reason in ErrorMessage; later steps depend on fields set
        /// by earlier ones, so the call order below must be kept.
        /// </summary>
        public void RunJob()
        {
            // Must run first: every later step reads the token-expanded copies (_indexFile,
            // _outputFile, _imageFolder, _xsltFile), not the public properties.
            ReplacePath();
            // The separator has to exist before ValidateFileds, which reads the index file through
            // ValidateIndexFile.
            ProcessDelimiter();

            // Sets _outputDirectory, _outputFileName and _outputFileExt; ValidateFileds checks the
            // extension, and the output numbering and datagrp checks later rely on the other two.
            if (!ProcessOutputFile())
            {
                errorMessage = "Error reading Output File";
                return;
            }

            // Besides validating, this splits the field lists, empties the skip list, counts the
            // index lines for LoadSettings and can rename the output through the OutputRename
            // variable.
            if (!ValidateFileds())
            {
                errorMessage = "One of the fields has an error, check processing log file for more details";
                return;
            }

            WriteProcessingLogHeader();

            // May raise the Number variable and save the job file when the existing output plus
            // the new lines reach MaxFiles, which sets _isGroupIncreased.
            if (mAppendAutomatically)             
            {
                AppendAutomatically();
            }

            // After a group increase the path is rebuilt from OutputFile with the new Number
            // value; for example out_%Number%.xml with Number raised from 3 to 4 becomes
            // out_4.xml.
            if (_isGroupIncreased)
            {
                ProcessOutputFile();
            }

            if (!CreateOutputDirectory())
            {
                errorMessage = "Error creating Output Directory";
                return;
            }

            // Variables, Settings and Fields add themselves to the DataSet in this order, which is
            // also their order in the XML the stylesheet sees; Index and Images are added further
            // down.
            if (!LoadVariables())
            {
                errorMessage = "Error loading Variables";
                return;
            }

            if (!LoadSettings())
            {
                errorMessage = "Error loading Settings";
                return;
            }
            
            // Must run before LoadFields so _imageSource is computed on the reduced field list,
            // and before LoadIndex and LoadImages, which drop the same positions from each index
            // line.
            if (!FindSkipFields())
            {
                errorMessage = "Error removing SKIP fields";
                return;
            }

            if (!LoadFields())
            {
                errorMessage = "Error loading FIELDS";
                return;
            }

            // Creates the Col_1..Col_n columns that LoadImages fills, so it must come first.
            if (!LoadIndex())
            {
                errorMessage = "Error loading INDEX";
                return;
            }

            // The argument is true when the output base name is datagrp in any case.
            if (!LoadImages(_outputFileName.ToLower() == "datagrp"))
            {
                errorMessage = "Error loading IMAGES";
                return;
            }

            // An empty index only adds a log entry; the job still runs and transforms empty Index
            // and Images tables.
            if (_tableIndex.Rows.Count == 0)
            {
                WriteProcessingLog("Image Folders Are Empty. Job Cancelled.");
            }

            try
            {
                WriteProcessingLog("Creating INDEX Data Table");

                // Adding a table whose name is already in the DataSet throws; the catch only logs
                // it and the job carries on.
                _dataSet.Tables.Add(_tableIndex);
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Failed Creating INDEX Data Table", ex.Message);
            }

            try
            {
                WriteProcessingLog("Creating IMAGES Data Table");

                _dataSet.Tables.Add(_tableImages);
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Creating IMAGES Data Table", ex.Message);
            }

            // The snapshot of the complete DataSet is written only when the processing log is
            // enabled.
            if (mEnableProcessingLog)
            {
                DatasetTakeSnapshot();
            }

            WriteProcessingLog("Loading Data Tables Into A DATASET");

            // Runs after both tables are in the DataSet because FilesCopyMove reads Settings and
            // Images from _dataSet by name.
            if (mSourceFilesCopy || mSourceFilesMove)
            {
                FilesCopyMove();
            }
          
            // Without append mode an existing output is never overwritten: the first free numbered
            // name is used, so if out.xml and out-0001.xml exist the result goes to out-0002.xml.
            if (!mAppendAutomatically)
            {
                WriteProcessingLog("Output File Exists: " + _outputFile);

                int j = 0;
                while (File.Exists(_outputFile))
                {
                    j++;
                    _outputFile = _outputDirectory + "\\" + _outputFileName + "-" + string.Format("{0:0000}", j) + _outputFileExt;
                }

                Transform(_dataSet, _outputFile, _TextEncoding);
            }
            else if (mAppendAutomatically)
            {
                // In append mode the existing output is backed up first, because FileTransform
                // replaces it with the new transform result.
                if (mBackupSourceFile)
                {
                    FileBackup(_outputFile);
                }

                WriteProcessingLog("Appending To Existing Output File: " + _outputFile);

                // The stylesheet gets the existing file name in Settings.AppendTo and document()
                // is enabled, so it can read the current output while producing the replacement.
                Transform(_dataSet, _outputFile, _TextEncoding);
            }
            else
            {
                Transform(_dataSet, _outputFile, _TextEncoding);
            }

            WriteProcessingLog("Job Completed");

            // Runs only after the transform, so the index file is kept when an earlier step
            // returned early.
            if (mRemoveProcessedIndexFiles || mMoveProcessedIndexFiles)
            {
                RemoveProcessedIndexFiles();
            }
        }

        /// <summary>
        /// Writes the job file in the shape JobFileRead expects: a root element named after the
        /// template type, and for each variable, setting and field one element holding a Type child
        /// (Variable, Settings or Fields) and a Value child. Returns false only when creating or
        /// writing the file throws.
        /// </summary>
        public bool JobFileSave(string JobFile, string sTemplateType)
        {
            // An existing file is deleted first; if that fails the error is reported and writing
            // is still attempted.
            if (File.Exists(JobFile))
            {
                try
                {
                    WriteProcessingLog("Deleting Existing Job File: " + JobFile);

                    File.Delete(JobFile);
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Deleting Existing Job File: " + JobFile + " " + ex.Message);
                    WriteProcessingLog("Failed Deleting Existing Job File: " + JobFile, ex.Message);
                }
            }

            var writerSettings = new XmlWriterSettings();
         
            writerSettings.Indent = true;
            writerSettings.CheckCharacters = true;

            try
            {
                using (XmlWriter tw = XmlWriter.Create(JobFile, writerSettings))
                {
                    WriteProcessingLog("Creating New Job File: " + JobFile);

                    // Writes the XML declaration with standalone="yes".
                    tw.WriteStartDocument(true);
                    tw.WriteStartElement(sTemplateType);

                    // Variables are written first, each under its own name, so every variable name
                    // must be a valid XML element name.
                    for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                    {
                        InsertElement(tw, TableVariables.Rows[i]["Name"].ToString(), "Variable", TableVariables.Rows[i]["Value"].ToString());
                    }

                    InsertElement(tw, "mAppendAutomatically", "Settings", Convert.ToString(mAppendAutomatically));
                    // The key strings here, including mBakupSourceFile and the
                    // FiledNames/FiledTypes keys below, are the ones SettingsRead and FieldsRead
                    // match, so they must stay identical on both sides for the job file to
                    // round-trip.
                    InsertElement(tw, "mBakupSourceFile", "Settings", Convert.ToString(mBackupSourceFile));
                    InsertElement(tw, "mRemoveProcessedIndexFiles", "Settings", Convert.ToString(mRemoveProcessedIndexFiles));
                    InsertElement(tw, "mMoveProcessedIndexFiles", "Settings", Convert.ToString(mMoveProcessedIndexFiles));
                    InsertElement(tw, "mLeaveProcessedIndexFiles", "Settings", Convert.ToString(mLeaveProcessedIndexFiles));
                    InsertElement(tw, "mSourceFilesCopy", "Settings", Convert.ToString(mSourceFilesCopy));
                    InsertElement(tw, "mSourceFilesMove", "Settings", Convert.ToString(mSourceFilesMove));
                    InsertElement(tw, "mSourceFilesLeave", "Settings", Convert.ToString(mSourceFilesLeave));
                    InsertElement(tw, "mSourceFilesToBase64", "Settings", Convert.ToString(mSourceFilesToBase64));
                    InsertElement(tw, "mDuplicatesOverwrite", "Settings", Convert.ToString(mDuplicatesOverwrite));
                    InsertElement(tw, "mDuplicatesSaveBoth", "Settings", Convert.ToString(mDuplicatesSaveBoth));
                    InsertElement(tw, "mDuplicatesPrompt", "Settings", Convert.ToString(mDuplicatesPrompt));
                    InsertElement(tw, "mSkipHeaderRow", "Settings", Convert.ToString(mSkipHeaderRow));
                    InsertElement(tw, "mEnableProcessingLog", "Settings", Convert.ToString(mEnableProcessingLog));
                    InsertElement(tw, "mSilentMode", "Settings", Convert.ToString(mSilentMode));
                    InsertElement(tw, "mSeparateOutput", "Settings", Convert.ToString(mSeparateOutput));
                    InsertElement(tw, "mForceXmlClosingTag", "Settings", Convert.ToString(mForceXmlClosingTag));
                    // Writes "UTF8" or "DEFAULT", the only values the TextEncoding getter returns.
                    InsertElement(tw, "mTextEncoding", "Settings", Convert.ToString(this.TextEncoding));

                    // Saves the configured index path from before any substitution when one was
                    // recorded, otherwise the current IndexFile.
                    if (!string.IsNullOrWhiteSpace(OriginalIndexFile))
                    {
                        InsertElement(tw, "IndexFile", "Fields", OriginalIndexFile);
                    }
                    else
                    {
                        InsertElement(tw, "IndexFile", "Fields", IndexFile);
                    }

                    InsertElement(tw, "OutputFile", "Fields", OutputFile);
                    InsertElement(tw, "ImageFolder", "Fields", ImageFolder);
                    InsertElement(tw, "XsltFile", "Fields", XsltFile);
                    InsertElement(tw, "FiledNames", "Fields", FieldNames);
                    InsertElement(tw, "FiledTypes", "Fields", FieldTypes);
                    InsertElement(tw, "Delimiter", "Fields", Delimiter);

                    tw.WriteEndElement();
                    
                    WriteProcessingLog("Creating New Job File: " + JobFile);

                    // Flush and Close finish the document before the method returns true; the
                    // using block then disposes the already closed writer.
                    tw.Flush();
                    tw.Close();

                    return true;
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Creating New Job File: " + JobFile + " " + ex.Message);
                WriteProcessingLog("Failed Creating New Job File: " + JobFile, ex.Message);
                return false; 
            }
        }

        /// <summary>
        /// Reads the whole input file as Base64 text and writes the decoded bytes to imageOut.
        /// Invalid Base64 or I/O errors are reported and swallowed, so the caller gets no failure
        /// signal.
        /// </summary>
        public void ImageFromBase64(string imageIn, string imageOut)
        {
            try
            {
                WriteProcessingLog("Converting From Base64 String");

                var bytes = Convert.FromBase64String(File.ReadAllText(imageIn));
                File.WriteAllBytes(imageOut, bytes);
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Converting From Base64 String. " + ex.Message);
                WriteProcessingLog("Failed Converting From Base64 String", ex.Message);
            }
        }

        /// <summary>
        /// Returns the Base64 text of the file's bytes, or an empty string when reading fails, so a
        /// failed image leaves an empty Index cell rather than stopping the job.
        /// </summary>
        public string ImageToBase64(string imagePath)
        {
            string outputText = string.Empty;

            try
            {
                WriteProcessingLog("Converting Image to base64 String: " + imagePath);

                byte[] byteArray = File.ReadAllBytes(imagePath);
                outputText =  Convert.ToBase64String(byteArray);
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Converting Image to Base64 String: " + imagePath + " " + ex.Message);
                WriteProcessingLog("Failed Converting Image to Base64 String: " + imagePath, ex.Message);                
            }

            return outputText;
        }

        /// <summary>
        /// Checks that every line has the same field count as the first data line and stores the
        /// data line count in _indexLines. Returns false for a missing file, a count mismatch, or
        /// any read error such as an empty file.
        /// </summary>
        public bool ValidateIndexFile(string IndexFilePath)
        {
            bool returnStatus = false;

            if (File.Exists(IndexFilePath))
            {
                try
                {
                    // The first pass reads only up to the first data line to find the expected
                    // field count.
                    _streamReader = new StreamReader(IndexFilePath);

                    if (mSkipHeaderRow)
                    {
                        _streamReader.ReadLine();
                    }

                    // With the default quoted separator "\",\"", the line "a","b","c" splits into
                    // three parts (the outer quotes stay on the first and last part); an empty
                    // file or a lone header makes ReadLine return null and the Split throws into
                    // the catch.
                    List<string> firstLineFields = _streamReader.ReadLine().Split(_splitSeparators, StringSplitOptions.None).ToList();

                    // A single part means the line is not quoted, so element 0 of the shared
                    // separator is reduced to the bare delimiter and the line is split again; for
                    // a,b,c the "," separator then gives three parts.
                    if (firstLineFields.Count == 1)
                    {
                        _splitSeparators[0] = _splitSeparators[0].Replace(@"""", "");
                        firstLineFields = firstLineFields[0].Split(_splitSeparators, StringSplitOptions.None).ToList();
                    }

                    _streamReader.Close();
                    _streamReader.Dispose();

                    // The second pass reopens the file and checks every line, the header included,
                    // so the header must have the same field count as the data lines.
                    _streamReader = new StreamReader(IndexFilePath);

                    int FieldCount = 0;
                    FieldCount = firstLineFields.Count;

                    int n = 0;
                    int m = 0;
                    while (_streamReader.Peek() != -1)
                    {
                        n++;
                        // Blank lines are counted too; one splits into a single empty part, so it
                        // fails the check whenever the file has more than one field.
                        List<string> tempList = _streamReader.ReadLine().Split(_splitSeparators, StringSplitOptions.None).ToList();

                        if (tempList.Count == 1)
                        {
                            _splitSeparators[0] = _splitSeparators[0].Replace(@"""", "");
                            tempList = tempList[0].Split(_splitSeparators, StringSplitOptions.None).ToList();
                        }
                      
                        m = tempList.Count;

                        if (FieldCount != m)
                        {
                            ShowErrorMessage("Index File Line " + n.ToString() + " " + IndexFilePath);
                            WriteProcessingLog("Error in Index File Line " + n.ToString() + " " + IndexFilePath);
                            return false;
                        }
                    }

                    _streamReader.Close();
                    _streamReader.Dispose();

                    // n counted every line, so the header is subtracted: a header plus 3 data
                    // lines gives n = 4 and _indexLines = 3.
                    if (mSkipHeaderRow)
                        _indexLines = n-1;
                    else
                        _indexLines = n;

                    returnStatus = true;
                }
                catch (Exception ex)
                {
                    ShowErrorMessage(ex.Message);
                    return false;
                }
            }
            else
            {
                ShowErrorMessage("Index file is missing. " + IndexFilePath);
                return false;
            }

            return returnStatus;
        }

        /// <summary>
        /// Loads a job file into the properties. A name that is not an existing file is still
        /// accepted when it contains "xml" and is then read through XmlTextReader. Before reading,
        /// all per-job tables, counters, the temp file and the marker GUID are reset. Returns false
        /// when nothing was read or parsing threw.
        /// </summary>
        public bool JobFileRead(String JobFile)
        {
            bool returnStatus = false;
           
            if (File.Exists(JobFile) || JobFile.Contains("xml"))
            {
                try
                {
                    _dataSet = new DataSet("myDataSet");
                    _tableVariables = new DataTable("Variables");
                    _tableSettings = new DataTable("Settings");
                    _tableFields = new DataTable("Fields");
                    _tableIndex = new DataTable("Index");
                    _tableImages = new DataTable("Images");
                    _isGroupIncreased = false;
                    _tempFile = Files.TempFileExt("tmp");
                    _indexLines = 0;
                    _indexLine = 0;
                    _imageSource = 0;
                    _imageRow = 0;
                    _guid = Guid.NewGuid().ToString();

                    // With the shape JobFileSave writes, each child element of the root becomes
                    // its own DataSet table, named after the element and with Type and Value
                    // columns, and the root name becomes the DataSet name.
                    XmlDataDocument xmldoc = new XmlDataDocument();

                    if (File.Exists(JobFile))
                    {
                        xmldoc.DataSet.ReadXmlSchema(JobFile);
                        xmldoc.Load(JobFile);
                    }
                    else
                    {
                        xmldoc.DataSet.ReadXmlSchema(new XmlTextReader(JobFile));
                        xmldoc.Load(new XmlTextReader(JobFile));
                    }

                    if (xmldoc != null)
                    {
                        TemplateType = xmldoc.DataSet.DataSetName;
                    }

                    if (tableVariables != null)
                    {
                        tableVariables = null;
                    }

                    // TableVariables is replaced by a new empty table each time, so variables from
                    // an earlier job never carry over.
                    tableVariables = new DataTable();
                    tableVariables.Columns.Add("Name");
                    tableVariables.Columns.Add("Value");
                    tableVariables.Columns.Add("Type");

                    string VarType = string.Empty;
                    string VarValue = string.Empty;
                    string VarName = string.Empty;

                    // Only the first row of each table is read; a table without rows throws into
                    // the catch, leaving the properties read so far in place and returning false.
                    for (int i = 0; i <= xmldoc.DataSet.Tables.Count - 1; i++)
                    {
                        VarType = xmldoc.DataSet.Tables[i].Rows[0]["Type"].ToString();
                        VarValue = xmldoc.DataSet.Tables[i].Rows[0]["Value"].ToString();
                        VarName = xmldoc.DataSet.Tables[i].TableName.ToString();

                        // Singular and plural type names are both accepted; a Type matching none
                        // of the three groups is ignored.
                        if ((VarType == "Variable") || (VarType == "Variables"))
                        {
                            tableVariables.Rows.Add();
                            tableVariables.Rows[tableVariables.Rows.Count - 1]["Name"] = VarName;
                            tableVariables.Rows[tableVariables.Rows.Count - 1]["Value"] = VarValue;
                        }

                        if ((VarType == "Settings") || (VarType == "Setting"))
                        {
                            SettingsRead(VarName, VarValue);
                        }

                        if ((VarType == "Fields") || (VarType == "Field"))
                        {
                            FieldsRead(VarName, VarValue);
                        }
                    }
                    returnStatus = true;
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Reading Job File: " + JobFile + " " + ex.Message);
                    WriteProcessingLog("Error:", "Failed Reading Job File: " + JobFile + " " + ex.Message);
                }
            }

            return returnStatus;
        }

        /// <summary>
        /// Expands path tokens in the four configured paths into the private copies; the public
        /// properties are left as configured.
        /// </summary>
        public void ReplacePath()
        {
            _indexFile = ReplacePath(IndexFile);
            _outputFile = ReplacePath(OutputFile);
            _imageFolder = ReplacePath(ImageFolder);
            _xsltFile = ReplacePath(XsltFile);
        }

        /// <summary>
        /// Builds the separator as the delimiter wrapped in double quotes: "," becomes "\",\"" and
        /// Tab becomes quote, tab character, quote. The quotes let quoted fields that contain the
        /// bare delimiter split correctly.
        /// </summary>
        private void ProcessDelimiter()
        {
            string tempDelimiter = Delimiter.ToString().Replace("Tab", "\t");
            _splitSeparators = new string[] { @""""+tempDelimiter+@"""" };
        }

        /// <summary>
        /// Writes the complete DataSet as XML to a fixed file under the common application data
        /// folder, overwriting the previous snapshot. A failure is only logged and reported as
        /// false.
        /// </summary>
        private bool DatasetTakeSnapshot()
        {
            try
            {
                WriteProcessingLog("Taking DATASET snapshot: " + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Simple Software\SimpleExport\SimpleExportDataSet.xml");

                _dataSet.WriteXml(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Simple Software\SimpleExport\SimpleExportDataSet.xml");
                return true;
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Failed Taking DATASET snapshot: " + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Simple Software\SimpleExport\SimpleExportDataSet.xml", ex.Message);
                return false;
            }
          }

        /// <summary>
        /// Reads every data line of the index file, drops SKIP columns, checks that the image file
        /// exists, and fills one Index row and one Images row (Source, Target) per kept line,
        /// applying the duplicate and Base64 options. Returns true once any line has been parsed;
        /// lines skipped for a missing image add no rows but do not change that result.
        /// </summary>
        private bool LoadImages(bool HTMLEscape = false)
        {
            bool returnStatus = false;
            _indexLine = 0;

            if (_dataSet.Tables.Contains(_tableImages.TableName))
            {
                _dataSet.Tables.Remove(_tableImages.TableName);
                _tableImages.Dispose();
                _tableImages = new DataTable();
            }

            // Opened with Encoding.Default whatever TextEncoding is set to.
            _streamReader = new StreamReader(_indexFile, Encoding.Default);
            _tableImages.Columns.Add("Source");
            _tableImages.Columns.Add("Target");
            _arrayIndexFileLine = new List<string>();
            // Local copy so only the first line is skipped, without changing the setting itself.
            bool skipHeaderRow = mSkipHeaderRow;

            try
            {
                while (!_streamReader.EndOfStream)
                {
                    try
                    {
                        if (skipHeaderRow)
                        {
                            skipHeaderRow = false;
                            _streamReader.ReadLine();
                            continue;
                        }

                        string outputIndexFileLine;
                        
                        outputIndexFileLine = (_streamReader.ReadLine());
                        // Empty lines are skipped and add no rows.
                        if (string.IsNullOrEmpty(outputIndexFileLine))
                            continue;

                        _arrayIndexFileLine = outputIndexFileLine.Split(_splitSeparators, StringSplitOptions.None).ToList();

                        // With a single configured field name the shared separator loses its
                        // quotes and the field name list is split again on the bare delimiter.
                        if (_arrayFieldNames.Count == 1)
                        {
                            _splitSeparators[0] = _splitSeparators[0].Replace(@"""", "");
                            _arrayFieldNames = _arrayFieldNames[0].Split(_splitSeparators, StringSplitOptions.None).ToList();
                        }

                        // Two passes remove the SKIP columns: marking first keeps every stored
                        // position valid, then one marker is removed per skipped position.
                        // Example: [a, SKIP, b, SKIP, c] with positions 1 and 3 becomes [a, M, b,
                        // M, c] and then [a, b, c]; removing by index in a single pass would shift
                        // the second position.
                        foreach (var t in _arraySkipFields)
                        {
                            _arrayIndexFileLine[t] = _guid;
                        }

                        foreach (int t in _arraySkipFields)
                        {
                            _arrayIndexFileLine.Remove(_guid);
                        }
                        returnStatus = true;
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage("Reading Index File. " + ex.Message);
                        WriteProcessingLog("Error Reading Index File", ex.Message);
                        return false;
                    }

                    // Stops the job when the reduced line is too short to reach the image column.
                    if (_imageSource > _arrayIndexFileLine.Count)
                    {
                        ShowErrorMessage("Check IMAGEPATH field in Index File");
                        WriteProcessingLog("Please check IMAGEPATH field in Index File");
                        return false;
                    }

                    try
                    {
                        bool sourceFound = false;
                        string sourceFile = "";

                        // A cell holding a full path, with quotes removed, is used directly when
                        // that file exists.
                        if (Files.IsFullPath(_arrayIndexFileLine[_imageSource].ToString().Replace(@"""", "")))
                        {
                            sourceFile = _arrayIndexFileLine[_imageSource].ToString().Replace(@"""", "");
                            sourceFound = File.Exists(sourceFile);
                        }

                        // Otherwise the cell is treated as relative to the image folder. A leading
                        // backslash is removed first because Path.Combine returns a rooted second
                        // part unchanged; so \scan\1.tif with folder C:\img gives
                        // C:\img\scan\1.tif.
                        if (!sourceFound)
                        {
                            sourceFile = _arrayIndexFileLine[_imageSource].ToString().Replace(@"""", "");
                            if (sourceFile.StartsWith(@"\"))
                            {
                                sourceFile = sourceFile.Substring(1);
                            }
                            sourceFile = Path.Combine(_imageFolder, sourceFile);
                            sourceFound = File.Exists(sourceFile);
                        }

                        // Missing image: in normal mode an error is shown and, unless the user
                        // already agreed, a Yes/No box asks whether to go on; silent mode counts
                        // as agreement. Yes or silent mode skips just this line; No disposes the
                        // DataSet and stops the load with false.
                        if (!sourceFound)
                        {
                            if (!mSilentMode)
                            {
                                ShowErrorMessage("Source File Is Missing: " + sourceFile);
                            }
                            else
                            {
                                UserMissingSourceImage = true;
                            }

                            if (!UserMissingSourceImage)
                            {
                                UserMissingSourceImage = (MessageBox.Show("Continue processing this file?", "File Not Found", MessageBoxButtons.YesNo) == DialogResult.Yes);
                            }

                            if (!UserMissingSourceImage && (!mSilentMode))
                            {
                                WriteProcessingLog("User Exit. Source File Is Missing: " + sourceFile);
                                _dataSet.Dispose();
                                return false;
                            }
                            else
                            {
                                WriteProcessingLog("User Skip. Source File Is Missing: " + sourceFile);
                                continue;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage(ex.Message);
                        return false;
                    }

                    // Adds the Index row for this line; its columns were created by LoadIndex from
                    // the first data line's field count.
                    _tableIndex.Rows.Add();

                    for (int j = 0; j <= _arrayIndexFileLine.Count - 1; j++)
                    {
                        // Strips one leading and one trailing quote from each cell; after a quoted
                        // split only the first and last cells still carry them, so "a","b" ends up
                        // as a and b.
                        if (_arrayIndexFileLine[j].StartsWith(@""""))
                        {
                            _arrayIndexFileLine[j] = _arrayIndexFileLine[j].ToString().Substring(1);
                        }

                        if (_arrayIndexFileLine[j].EndsWith(@""""))
                        {
                            _arrayIndexFileLine[j] = _arrayIndexFileLine[j].ToString().Substring(0, (_arrayIndexFileLine[j].ToString().Length -1));
                        }

                        if (j == _imageSource)
                        {
                            _tableImages.Rows.Add();
                            
                            // For a full path inside the image folder the folder text is removed
                            // so Source is relative; C:\img\scan\1.tif with folder C:\img becomes
                            // \scan\1.tif.
                            if (Files.IsFullPath(_arrayIndexFileLine[j]) && !string.IsNullOrEmpty(_imageFolder))
                            {
                                _arrayIndexFileLine[j] = _arrayIndexFileLine[j].Replace(_imageFolder, "");
                            }
                            
                             _tableImages.Rows[_imageRow]["Source"] = _arrayIndexFileLine[j];

                            // Where this image would land in the output directory, used for the
                            // duplicate checks below.
                            string outputPath = Folders.Combine(_outputDirectory, _arrayIndexFileLine[j]);

                            // Duplicate handling applies only when Save Both or Prompt is set and
                            // a file with that name already exists in the output directory;
                            // otherwise the target keeps the source's relative name.
                            if (mDuplicatesSaveBoth || mDuplicatesPrompt)
                            {
                                bool sourceFound = File.Exists(Folders.Combine(_outputDirectory, _arrayIndexFileLine[j]));

                                if (sourceFound)
                                {
                                    string outputFile;
                                    string outputFileDirectory;
                                    string outputFileName;

                                    string outputFileExt;
                                    string outputFileNameOnly;
                                    int i;

                                    // In prompt mode UserSaveBoth chooses between a numbered new
                                    // name and reusing the existing name.
                                    if (mDuplicatesPrompt)
                                    {
                                        if (UserSaveBoth)
                                        {
                                            outputFile = outputPath;
                                            outputFileDirectory = Path.GetDirectoryName(outputFile);
                                            outputFileName = Path.GetFileNameWithoutExtension(outputFile);
                                            outputFileExt = Path.GetExtension(outputFile);
                                            outputFileNameOnly = outputFileName;
                                            i = 0;

                                            // Adds -0001, -0002 and so on until the name is free:
                                            // if scan.tif and scan-0001.tif exist, the target is
                                            // scan-0002.tif.
                                            while (File.Exists(outputFileDirectory + @"\" + outputFileName + outputFileExt))
                                            {
                                                i++;
                                                outputFileName = outputFileNameOnly + "-" + string.Format("{0:0000}", i);
                                            }

                                            // The target is stored relative to the output
                                            // directory by removing the _outputDirectory text from
                                            // the chosen directory.
                                            _tableImages.Rows[_imageRow]["Target"] = Folders.Combine(outputFileDirectory.ToString().Replace(_outputDirectory, string.Empty), outputFileName + outputFileExt);

                                            // With the Base64 option the Index cell carries the
                                            // encoded image content instead of a path; the Images
                                            // row still records the file name.
                                            if (mSourceFilesToBase64)
                                            {
                                                _tableIndex.Rows[_indexLine][j] = ImageToBase64(Folders.Combine(ImageFolder, _arrayIndexFileLine[j]));
                                            }
                                            else
                                            {
                                                _tableIndex.Rows[_indexLine][j] = Folders.Combine(outputFileDirectory.ToString().Replace(_outputDirectory, string.Empty), outputFileName + outputFileExt);
                                            }
                                        }
                                        else
                                        {
                                            _tableImages.Rows[_imageRow]["Target"] = _arrayIndexFileLine[j];
                                            if (mSourceFilesToBase64)
                                            {
                                                _tableIndex.Rows[_indexLine][j] = ImageToBase64(Folders.Combine(ImageFolder, _arrayIndexFileLine[j]));
                                            }
                                            else
                                            {
                                                _tableIndex.Rows[_indexLine][j] = _arrayIndexFileLine[j];
                                            }
                                        }
                                    }

                                    // Runs after the prompt block, so when Prompt and Save Both
                                    // are both set this numbered name replaces whatever the prompt
                                    // branch stored.
                                    if (mDuplicatesSaveBoth)
                                    {
                                        {
                                            outputFile = outputPath;
                                            outputFileDirectory = Path.GetDirectoryName(outputFile);
                                            outputFileName = Path.GetFileNameWithoutExtension(outputFile);
                                            outputFileExt = Path.GetExtension(outputFile);
                                            outputFileNameOnly = outputFileName;
                                            i = 0;

                                            // Same numbering as the prompt branch; the first free
                                            // -NNNN suffix wins.
                                            while (File.Exists(Folders.Combine(outputFileDirectory, outputFileName + outputFileExt)))
                                            {
                                                i++;
                                                outputFileName = outputFileNameOnly + "-" + string.Format("{0:0000}", i);
                                            }

                                            _tableImages.Rows[_imageRow]["Target"] = Folders.Combine(outputFileDirectory.ToString().Replace(_outputDirectory, string.Empty), outputFileName + outputFileExt);

                                            if (mSourceFilesToBase64)
                                            {
                                                _tableIndex.Rows[_indexLine][j] = ImageToBase64(Folders.Combine(ImageFolder, _arrayIndexFileLine[j]));
                                            }
                                            else
                                            {
                                                _tableIndex.Rows[_indexLine][j] = Folders.Combine(outputFileDirectory.ToString().Replace(_outputDirectory, string.Empty), outputFileName + outputFileExt);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // No file with this name in the output directory yet, so
                                    // source and target names match.
                                    _tableImages.Rows[_imageRow]["Target"] = _arrayIndexFileLine[j];
                                    if (mSourceFilesToBase64)
                                    {
                                        _tableIndex.Rows[_indexLine][j] = ImageToBase64(Folders.Combine(ReplacePath(ImageFolder), _arrayIndexFileLine[j]));
                                    }
                                    else
                                    {
                                        _tableIndex.Rows[_indexLine][j] = _arrayIndexFileLine[j];
                                    }
                                }
                            }
                            else
                            {
                                _tableImages.Rows[_imageRow]["Target"] = _arrayIndexFileLine[j];

                                if (mSourceFilesToBase64)
                                {
                                    _tableIndex.Rows[_indexLine][j] = ImageToBase64(Folders.Combine(ReplacePath(ImageFolder), _arrayIndexFileLine[j]));
                                }
                                else if (mSourceFilesLeave)
                                {
                                    _tableIndex.Rows[_indexLine][j] = _arrayIndexFileLine[j];
                                }
                                else
                                {                                    
                                    _tableIndex.Rows[_indexLine][j] = _arrayIndexFileLine[j];
                                }
                            }
                            
                            // One Images row per kept line, since each line has exactly one image
                            // column.
                            _imageRow++;                            
                        }
                        else 
                        {
                            // Columns other than the image column are copied unchanged, after
                            // quote stripping.
                            _tableIndex.Rows[_indexLine][j] = _arrayIndexFileLine[j];
                        }                        
                    }
                    // Advanced only for kept lines, so Index row n and Images row n come from the
                    // same index line.
                    _indexLine++;
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
            }
            finally
            {
                // Closes the reader on every path, including the early returns above.
                _streamReader.Close();
                _streamReader.Dispose();
            }
            return returnStatus;
        }

        /// <summary>
        /// Recreates the Index table with one column per kept field, named by position only: five
        /// fields with two SKIP gives Col_1, Col_2, Col_3. The Fields table supplies the name and
        /// type for each position. Returns false when the first data line cannot be read.
        /// </summary>
        private bool LoadIndex()
        {
            bool returnStatus = false;

            try
            {
                _indexLine = 0;
                if (_dataSet.Tables.Contains(_tableIndex.TableName))
                {
                    _dataSet.Tables.Remove(_tableIndex.TableName);
                    _tableIndex.Dispose();
                    _tableIndex = new DataTable();
                }

                // The reader is opened with the platform's default detection here, unlike
                // LoadImages, which uses Encoding.Default.
                _streamReader = new StreamReader(_indexFile);
                _arrayIndexFileColumns = new List<string>();

                if (mSkipHeaderRow)
                {
                    _streamReader.ReadLine();
                }
                
                // The first data line decides the column count; an empty file makes ReadLine
                // return null and the split throw into the catch.
                _arrayIndexFileColumns = _streamReader.ReadLine().Split(_splitSeparators, StringSplitOptions.None).ToList();

                // With a single configured field name the separator is reduced to the bare
                // delimiter and the line is split again, as in the other readers.
                if (_arrayFieldNames.Count == 1)
                {
                    _splitSeparators[0] = _splitSeparators[0].Replace(@"""", "");
                    _arrayIndexFileColumns = _arrayIndexFileColumns[0].Split(_splitSeparators, StringSplitOptions.None).ToList();
                }

                if (_arrayIndexFileColumns.Count == 0)
                {
                    ShowErrorMessage("Check Delimiter. " + Delimiter);
                    WriteProcessingLog("Please Check Delimiter: " + Delimiter);
                    return false;
                }

                // Same mark-then-remove pass as in LoadImages, so the column count matches the
                // reduced lines that LoadImages adds.
                foreach (int t in _arraySkipFields)
                {
                    _arrayIndexFileColumns[t] = _guid;
                }

                foreach (int t in _arraySkipFields)
                {
                    _arrayIndexFileColumns.Remove(_guid);
                }

                for (int j = 0; j <= _arrayIndexFileColumns.Count - 1; j++)
                {
                    _tableIndex.Columns.Add("Col_" + (j + 1).ToString());
                }

                returnStatus = true;
            }
            catch (Exception ex)
            {
                WriteProcessingLog("Error loading Index File into data table", ex.Message);
                return false;
            }
            finally
            {
                _streamReader.Close();
                _streamReader.Dispose();
            }
            return returnStatus;
        }

        /// <summary>
        /// Builds the Fields table, one Name/Type row per kept field in column order, and records
        /// the IMAGEPATH position. Names and types are indexed together, which relies on
        /// ValidateFileds having checked equal counts and FindSkipFields removing entries from both
        /// lists.
        /// </summary>
        private bool LoadFields()
        {
            bool returnStatus = false;

            try
            {
                WriteProcessingLog("Creating FIELDS Data Table");
                if (_dataSet.Tables.Contains(_tableFields.TableName))
                {
                    _dataSet.Tables.Remove(_tableFields.TableName);
                    _tableFields.Dispose();
                    _tableFields = new DataTable();
                }
                _tableFields.Columns.Add("Name");
                _tableFields.Columns.Add("Type");

                for (int i = 0; i <= _arrayFieldNames.Count - 1; i++)
                {
                    _tableFields.Rows.Add();

                    _tableFields.Rows[i]["Name"] = _arrayFieldNames[i];
                    
                    // Case-insensitive; if several fields are named IMAGEPATH, the last one sets
                    // _imageSource.
                    if (_arrayFieldNames[i].ToString().ToUpper() == "IMAGEPATH")
                    {
                        _imageSource = i;
                    }
                                        
                    if (string.IsNullOrEmpty(_arrayFieldTypes[i]))
                    {
                        _tableFields.Rows[i]["Type"] = "";
                    }
                    else
                    {
                        _tableFields.Rows[i]["Type"] = _arrayFieldTypes[i];
                    }
                }

                _dataSet.Tables.Add(_tableFields);

                returnStatus = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Creating FIELDS Data Table. " + ex.Message);
                WriteProcessingLog("Failed Creating FIELDS Data Table", ex.Message);
                return false;
            }

            return returnStatus;
        }

        /// <summary>
        /// Collects the positions of fields named SKIP (trimmed, any case), then removes them from
        /// both the name and type lists. The positions are appended to _arraySkipFields, which
        /// ValidateFileds empties beforehand, and keep referring to the original field order.
        /// </summary>
        private bool FindSkipFields()
        {
            bool returnStatus = false;

            try
            {
                for (int i = 0; i <= _arrayFieldNames.Count - 1; i++)
                {
                    if (_arrayFieldNames[i].ToString().Trim().ToUpper() == "SKIP")
                    {
                        _arraySkipFields.Add(i);
                    }
                }

                returnStatus = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Finding \"SKIP\" Fields. " + ex.Message);
                WriteProcessingLog("Failed Finding \"SKIP\" Fields", ex.Message);
                return false;
            }

            try
            {
                // Marks before removing so the stored positions stay valid; one marker is then
                // removed from each list per skipped position.
                foreach (int t in _arraySkipFields)
                {
                    _arrayFieldNames[t] = _guid;
                    _arrayFieldTypes[t] = _guid;
                }

                foreach (int t in _arraySkipFields)
                {
                    _arrayFieldNames.Remove(_guid);
                    _arrayFieldTypes.Remove(_guid);
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Removing \"SKIP\" Fields. " + ex.Message);
                WriteProcessingLog("Failed Removing \"SKIP\" Fields", ex.Message);
                return false;
            }

            return returnStatus;
        }

        /// <summary>
        /// Resolves variable tokens in the output path and splits it into directory, base name and
        /// extension. Example: C:\out\batch_%Number%.xml with Number 7 gives C:\out\batch_7.xml,
        /// directory C:\out, name batch_7, extension .xml. Returns false for an empty path or when
        /// splitting throws.
        /// </summary>
        private bool ProcessOutputFile()
        {
            bool returnStatus = false;

            // After a group increase the path is rebuilt from the configured OutputFile, because
            // the expanded path no longer holds the %Number% token to receive the new value.
            if (_isGroupIncreased)
            {
                _outputFile = ReplacePath(OutputFile);
            }

            if (string.IsNullOrEmpty(_outputFile))
            {
                ShowErrorMessage("Output file is missing.");
                return false;
            }

            _outputFile = ParseOutputPath(_outputFile);

            try
            {
                _outputDirectory = Path.GetDirectoryName(_outputFile);
                _outputFileName = Path.GetFileNameWithoutExtension(_outputFile);
                _outputFileExt = Path.GetExtension(_outputFile);
                returnStatus = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
                return false;
            }

            return returnStatus;
        }

        /// <summary>
        /// Builds the one-row Settings table the stylesheet reads. AppendTo holds the existing
        /// output's file name only in append mode when that file exists and no group increase
        /// happened; in every other case it is empty, which tells the stylesheet there is nothing
        /// to append to.
        /// </summary>
        private bool LoadSettings()
        {
            bool returnStatus = false;

            try
            {
                WriteProcessingLog("Creating SETTINGS Data Table");

                if (_dataSet.Tables.Contains(_tableSettings.TableName))
                {
                    _dataSet.Tables.Remove(_tableSettings.TableName);
                    _tableSettings.Dispose();
                    _tableSettings = new DataTable();
                }

                _tableSettings.Columns.Add("ImageFolder");
                _tableSettings.Columns.Add("OutputFolder");
                _tableSettings.Columns.Add("AppendTo");
                _tableSettings.Columns.Add("IndexLines");

                // Exactly one row; FilesCopyMove later reads ImageFolder from row 0.
                _tableSettings.Rows.Add();

                _tableSettings.Rows[0]["ImageFolder"] = _imageFolder;

                if (mAppendAutomatically && File.Exists(_outputFile))
                {
                    _tableSettings.Rows[0]["OutputFolder"] = _outputDirectory;
                    if (_isGroupIncreased)
                    {
                        _tableSettings.Rows[0]["AppendTo"] = "";
                    }
                    else
                    {
                        _tableSettings.Rows[0]["AppendTo"] = (_outputFileName + _outputFileExt);
                    }
                }
                else
                {
                    _tableSettings.Rows[0]["OutputFolder"] = _outputDirectory;
                    _tableSettings.Rows[0]["AppendTo"] = "";
                }

                // The data line count from ValidateIndexFile, stored as text.
                _tableSettings.Rows[0]["IndexLines"] = _indexLines.ToString();

                _dataSet.Tables.Add(_tableSettings);

                returnStatus = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Creating SETTINGS Data Table. " + ex.Message);
                WriteProcessingLog("Failed Creating SETTINGS Data Table", ex.Message);
                _dataSet.Dispose();
                
                return false;
            }

            return returnStatus;
        }

        /// <summary>
        /// Reshapes the Name/Value variables into a table with one column per variable name. Each
        /// variable gets its own row with only its own cell filled: Number=3 and MaxFiles=100 give
        /// row 0 with Number=3 and row 1 with MaxFiles=100. Duplicate variable names make adding
        /// the column throw, and the method returns false.
        /// </summary>
        private bool LoadVariables()
        {
            bool returnStatus = false;

            try
            {
                WriteProcessingLog("Creating VARIABLES Data Table");

                if (_dataSet.Tables.Contains(_tableVariables.TableName))
                {
                    _dataSet.Tables.Remove(_tableVariables.TableName);
                    _tableVariables.Dispose();
                    _tableVariables = new DataTable();
                }

                for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                {
                    _tableVariables.Columns.Add();
                    _tableVariables.Columns[i].ColumnName = TableVariables.Rows[i]["Name"].ToString();
                }

                for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                {
                    _tableVariables.Rows.Add();
                    // Only cell [i][i] is set; the other cells stay null, and null cells produce
                    // no element in the DataSet XML.
                    _tableVariables.Rows[i][i] = TableVariables.Rows[i]["Value"].ToString();
                }

                _dataSet.Tables.Add(_tableVariables);

                returnStatus = true;
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Failed Creating VARIABLES Data Table. " + ex.Message);
                WriteProcessingLog("Failed Creating VARIABLES Data Table", ex.Message);
                return false;
            }

            return returnStatus;
        }

        /// <summary>
        /// Writes a blank separator line and the job parameters; both the configured and the
        /// resolved output path are logged.
        /// </summary>
        private void WriteProcessingLogHeader()
        {
            WriteProcessingLog("");
            WriteProcessingLog("Job Start");
            WriteProcessingLog("Index File: " + IndexFile);
            WriteProcessingLog("Output File: " + OutputFile);
            WriteProcessingLog("Image Folder: " + ImageFolder);
            WriteProcessingLog("Field Types: " + FieldTypes);
            WriteProcessingLog("Field Names: " + FieldNames);
            WriteProcessingLog("Delimiter: " + Delimiter);
            WriteProcessingLog("Output File: " + _outputFile);
        }

        /// <summary>
        /// Creates the output file's directory when it is missing. A bare file name has an empty
        /// directory part, which CreateDirectory rejects, so that case returns false.
        /// </summary>
        private bool CreateOutputDirectory()
        {
            bool returnStatus = false;

            if (!Directory.Exists(Path.GetDirectoryName(_outputFile)))
            {
                try
                {
                    WriteProcessingLog("Creating Output Directory: " + Path.GetDirectoryName(_outputFile).ToString());

                    Directory.CreateDirectory(Path.GetDirectoryName(_outputFile));
                    returnStatus = true;
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Creating Output Directory. " + Path.GetDirectoryName(_outputFile) + " " + ex.Message);
                    WriteProcessingLog("Failed Creating Output Directory: " + Path.GetDirectoryName(_outputFile).ToString(), ex.Message);
                    return false;
                }
            }
            else
            {
                WriteProcessingLog("Output Directory Exists: " + Path.GetDirectoryName(_outputFile).ToString());
                returnStatus = true;
            }

            return returnStatus;
        }

        /// <summary>
        /// Decides whether this run starts a new output group. It counts the index data lines and
        /// the Document rows already in the existing output, reads the Number and MaxFiles (or
        /// MaxFields) variables, and passes them to IncrementMaxFiles. A read failure or a
        /// non-numeric variable returns early without changing anything.
        /// </summary>
        private void AppendAutomatically()
        {
            using (DataSet ds = new DataSet())
            {
                int IntDocumentsCount = 0;
                string FileNumberVariableValue = string.Empty;
                string MaxFilesVariableValue = string.Empty;
                int FileNumberPos = 0;
                int IndexRowsCount = 0;
                int FileNumber = 0;
                int MaxFiles = 0;
                int rowCount = 0;
                int i = 0;

                try
                {
                    // Counts every line, blank ones included, minus the header when it is skipped.
                    IndexRowsCount = System.IO.File.ReadAllLines(_indexFile).Length;
                    if (mSkipHeaderRow)
                        IndexRowsCount = IndexRowsCount - 1;
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Reading Index File: " + IndexFile + " " + ex.Message);
                    WriteProcessingLog("Failed Reading Index File: " + IndexFile + " " + ex.Message);
                    return;
                }

                if(File.Exists(_outputFile))
                {
                    try
                    {
                        using (StreamReader streamReader = new StreamReader(_outputFile, Encoding.Default))
                        {
                            ds.ReadXml(streamReader);
                        }
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage("Failed Reading Output File: " + _outputFile + " " + ex.Message);
                        WriteProcessingLog("Failed Reading Output File: " + _outputFile, ex.Message);
                        return;
                    }

                    // Only a table named Document, in any case, counts toward the existing total;
                    // an output without it counts as 0.
                    for (i = 0; i <= ds.Tables.Count - 1; i++)
                    {
                        if (ds.Tables[i].TableName.ToUpper() == "DOCUMENT")
                        {
                            IntDocumentsCount = ds.Tables["Document"].Rows.Count;
                        }
                    }
                }

                foreach (DataRow o in TableVariables.Rows)
                {
                    switch (o["Name"].ToString())
                    {
                        case "Number":
                            FileNumberVariableValue = o["Value"].ToString();
                            // Remembers the row position of Number in TableVariables so
                            // IncrementMaxFiles can write the new value back to that row.
                            FileNumberPos = rowCount;

                            if (!Int32.TryParse(FileNumberVariableValue, out FileNumber))
                            {
                                WriteProcessingLog("Value of Variable \"Number\" is not Numeric: " + FileNumberVariableValue);
                                return;
                            }
                            break;

                        case "MaxFiles":
                        case "MaxFields":
                            MaxFilesVariableValue = o["Value"].ToString();

                            if (!Int32.TryParse(MaxFilesVariableValue, out MaxFiles))
                            {
                                WriteProcessingLog("Value of Variable \"MaxFields\" or \"MaxFiles\" is not Numeric: " + MaxFilesVariableValue);
                                return;
                            }
                            break;
                    }

                    rowCount = rowCount + 1;
                }

                // Without a MaxFiles or MaxFields variable MaxFiles stays 0, so any run triggers
                // the increment; without a Number variable, row 0 of the variables table receives
                // the new value.
                IncrementMaxFiles(IntDocumentsCount, ref FileNumber, MaxFiles, FileNumberPos, IndexRowsCount);
            }
        }

        /// <summary>
        /// Starts a new group when the existing documents plus the new lines reach MaxFiles: 70
        /// existing plus 40 new with MaxFiles 100 gives 110, so Number goes from, say, 5 to 6. The
        /// new Number is saved straight into the job file so the next run starts from it. Any other
        /// exception is swallowed.
        /// </summary>
        private void IncrementMaxFiles(int IntDocumentsCount, ref int FileNumber, int MaxFiles, int FileNumberPos, int IntIndexFileLines)
        {
            try
            {
                if ((IntIndexFileLines + IntDocumentsCount) >= MaxFiles)
                {
                    try
                    {
                        TableVariables.Rows[FileNumberPos]["Value"] = FileNumber + 1;
                        
                        _isGroupIncreased = true;

                        FileNumber = FileNumber + 1;
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage("Failed Updating Variable \"Number\" With Value: " + FileNumber.ToString() + " " + ex.Message);
                        WriteProcessingLog("Failed Updating Variable \"Number\" With Value: " + FileNumber.ToString() + " " + ex.Message);
                        return;
                    }

                    // A save failure is reported, but the raised number still applies to this run.
                    if (!JobFileSave(JobFile, TemplateType))
                    {
                        ShowErrorMessage("Failed Saving Job File: " + JobFile);
                        WriteProcessingLog("Failed Saving Job File: " + JobFile);
                    }                    
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Deletes the index file, or moves it to a Processed subfolder beside it; delete wins when
        /// both flags are set. The moved copy gets the name Files.UniqueFile returns for that
        /// folder. Failures are reported, not thrown.
        /// </summary>
        private void RemoveProcessedIndexFiles()
        {
            if (File.Exists(_indexFile))
            {
                try
                {
                    if (mRemoveProcessedIndexFiles)
                    {
                        WriteProcessingLog("Deleting Index File: " + _indexFile);

                        File.Delete(_indexFile);
                    }
                    else if (mMoveProcessedIndexFiles)
                    {
                        WriteProcessingLog("Archiving Index File: " + _indexFile);

                        string processedLocation = Path.Combine(Path.GetDirectoryName(_indexFile), "Processed");
                        if (!Directory.Exists(processedLocation))
                        {
                            Directory.CreateDirectory(processedLocation);
                        }

                        string nextAvailableFilename = Files.UniqueFile(Path.Combine(processedLocation, Path.GetFileName(_indexFile)));
                        Files.Move(_indexFile, nextAvailableFilename, false, false);
                    }
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Deleting Index File: " + _indexFile + " " + ex.Message);
                    WriteProcessingLog("Failed Deleting Index File: " + _indexFile + " " + ex.Message);
                }
            }
            else
            {
                ShowErrorMessage("Index File is Missing: " + _indexFile);
                WriteProcessingLog("Index File is Missing: " + _indexFile);
            }
        }

        /// <summary>
        /// Copies or moves every image in the Images table from the Settings image folder to the
        /// output directory, together with a companion text file of the same name. Existing targets
        /// are deleted first so the copy or move can succeed. Each row's errors are reported and
        /// the loop goes on to the next row.
        /// </summary>
        private void FilesCopyMove()
        {
            string inputDirectory = _dataSet.Tables["Settings"].Rows[0]["ImageFolder"].ToString();
            string sourceFile = string.Empty;
            string sourceFullFileName = string.Empty;
            string fileName = string.Empty;
            string outputDirectory = string.Empty;
            string outputFullFileName = string.Empty;
            string outputExt = string.Empty;
            string inputOCRFileName = string.Empty;
            string outputOCRFileName = string.Empty;

            try
            {
                if (_dataSet.Tables["Images"].Rows.Count > 0)
                {
                    WriteProcessingLog("Start Processing Input Files");

                    for (int i = 0; i <= _dataSet.Tables["Images"].Rows.Count - 1; i++)
                    {
                        sourceFile = _dataSet.Tables["Images"].Rows[i]["Source"].ToString();
                        fileName = _dataSet.Tables["Images"].Rows[i]["Target"].ToString();

                        // Full paths are made relative to the image folder by removing its text,
                        // so the same relative name addresses both the source and the target.
                        if (Files.IsFullPath(sourceFile))
                        {
                            sourceFile = sourceFile.Replace(inputDirectory, "");
                            fileName = fileName.Replace(inputDirectory, "");
                        }

                        outputDirectory = Path.GetDirectoryName(Folders.Combine(_outputDirectory, fileName));

                        outputExt = Path.GetExtension(sourceFile);

                        // The companion source file swaps the extension text for .txt, so
                        // scan\1.tif gives scan\1.txt; Replace changes every occurrence of the
                        // extension text in the path.
                        inputOCRFileName = sourceFile.Replace(outputExt, ".txt");

                        // When the stylesheet path contains either of the two listed markers, in
                        // any case, the companion target takes the .PVFULLTEXT extension instead
                        // of .txt.
                        if (XsltFile.ToLower().Contains("papervision") || XsltFile.ToLower().Contains("imagesilo"))
                        {
                            outputOCRFileName = fileName.Replace(outputExt, ".PVFULLTEXT");
                        }
                        else
                        {
                            outputOCRFileName = fileName.Replace(outputExt, ".txt");
                        }

                        outputFullFileName = Folders.Combine(_outputDirectory, fileName);

                        // Rows whose image or companion target resolves outside the output
                        // directory, for example through ..\ segments, are skipped.
                        if (!IsPathInFolder(_outputDirectory, outputFullFileName) || !IsPathInFolder(_outputDirectory, Folders.Combine(_outputDirectory, outputOCRFileName)))
                        {
                            ShowErrorMessage("Target File Is Outside Output Directory: " + outputFullFileName);
                            WriteProcessingLog("Target File Is Outside Output Directory: " + outputFullFileName);
                            continue;
                        }

                        if (!Directory.Exists(outputDirectory))
                        {
                            try
                            {
                                WriteProcessingLog("Creating Directory: " + outputDirectory);
                                Directory.CreateDirectory(outputDirectory);
                            }
                            catch (Exception ex)
                            {
                                ShowErrorMessage("Failed Creating Directory: " + outputDirectory + " " + ex.Message);
                                WriteProcessingLog("Failed Creating Directory: " + outputDirectory, ex.Message);
                            }
                        }

                        sourceFullFileName = Folders.Combine(inputDirectory, sourceFile);

                        if (mSourceFilesCopy)
                        {
                            // Nothing is copied when the input folder equals the target folder
                            // (case-insensitive), since the file is already in place.
                            if (String.Compare(inputDirectory, outputDirectory, true) != 0)
                            {
                                // File.Copy and File.Move fail when the target exists, so an
                                // existing target is deleted first, but only when the source
                                // exists and is a different path; the companion is deleted only
                                // when its source exists too.
                                if (File.Exists(outputFullFileName) && File.Exists(sourceFullFileName))
                                {
                                    if (outputFullFileName.ToUpper() != sourceFullFileName.ToUpper())
                                    {
                                        try
                                        {
                                            WriteProcessingLog("Deleting Existing Output File: " + outputFullFileName);

                                            File.Delete(outputFullFileName);
                                        }
                                        catch (Exception ex)
                                        {
                                            ShowErrorMessage("Failed Deleting Existing Output File: " + outputFullFileName + " " + ex.Message);
                                            WriteProcessingLog("Failed Deleting Existing Output File: " + outputFullFileName, ex.Message);
                                        }

                                        try
                                        {
                                            if (File.Exists(Folders.Combine(_outputDirectory, outputOCRFileName)) && File.Exists(Folders.Combine(inputDirectory, inputOCRFileName)))
                                            {
                                                File.Delete(Folders.Combine(_outputDirectory, outputOCRFileName));
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ShowErrorMessage(ex.Message);
                                            WriteProcessingLog("Error: " + ex.Message);
                                        }
                                    }
                                }
                            }

                            if (File.Exists(sourceFullFileName))
                            {
                                if (String.Compare(inputDirectory, outputDirectory, true) != 0)
                                {
                                    // The case-insensitive path comparison keeps a file from being
                                    // copied onto itself.
                                    if (String.Compare(sourceFullFileName, outputFullFileName, true) != 0)
                                    {
                                        try
                                        {
                                            WriteProcessingLog("Copying Source File: " + sourceFullFileName + " To: " + outputFullFileName);

                                            File.Copy(sourceFullFileName, outputFullFileName);
                                        }
                                        catch (Exception ex)
                                        {
                                            ShowErrorMessage("Failed Copying Source File: " + sourceFullFileName + " To: " + outputFullFileName + " " + ex.Message);
                                            WriteProcessingLog("Failed Copying Source File: " + sourceFullFileName + " To: " + outputFullFileName + " " + ex.Message);
                                        }

                                        try
                                        {
                                            if (File.Exists(Folders.Combine(inputDirectory, inputOCRFileName)))
                                            {
                                                File.Copy(Folders.Combine(inputDirectory, inputOCRFileName), Folders.Combine(_outputDirectory, outputOCRFileName));
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ShowErrorMessage(ex.Message);
                                            WriteProcessingLog("Error: " + ex.Message);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                ShowErrorMessage("Source File is Missing: " + sourceFullFileName);
                                WriteProcessingLog("Source File is Missing: " + sourceFullFileName);
                            }
                        }
                        else if (mSourceFilesMove)
                        {
                            if (String.Compare(inputDirectory, outputDirectory, true) != 0)
                            {
                                if (File.Exists(outputFullFileName) && File.Exists(sourceFullFileName))
                                {
                                    if (outputFullFileName.ToUpper() != sourceFullFileName.ToUpper())
                                    {
                                        try
                                        {
                                            WriteProcessingLog("Deleting Existing Output File: " + outputFullFileName);

                                            File.Delete(outputFullFileName);
                                        }
                                        catch (Exception ex)
                                        {
                                            ShowErrorMessage("Failed Deleting Existing Output File: " + outputFullFileName + " " + ex.Message);
                                            WriteProcessingLog("Failed Deleting Existing Output File: " + outputFullFileName, ex.Message);
                                        }

                                        try
                                        {
                                            if (File.Exists(Folders.Combine(_outputDirectory, outputOCRFileName)) && File.Exists(Folders.Combine(inputDirectory, inputOCRFileName)))
                                            {
                                                File.Delete(Folders.Combine(_outputDirectory, outputOCRFileName));
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ShowErrorMessage(ex.Message);
                                            WriteProcessingLog("Error: " + ex.Message);
                                        }
                                    }
                                }
                            }

                            // A move leaves the source folder without the image; a missing source
                            // here is only logged, not shown.
                            if (File.Exists(sourceFullFileName))
                            {
                                if (String.Compare(inputDirectory, outputDirectory, true) != 0)
                                {
                                    try
                                    {
                                        File.Move(sourceFullFileName, outputFullFileName);
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage("Failed Moving Source File: " + sourceFullFileName + " To: " + outputFullFileName + " " + ex.Message);
                                        WriteProcessingLog("Failed Moving Source File: " + sourceFullFileName + " To: " + outputFullFileName, ex.Message);
                                    }

                                    try
                                    {
                                        if (File.Exists(Folders.Combine(inputDirectory, inputOCRFileName)))
                                        {
                                            File.Move(Folders.Combine(inputDirectory, inputOCRFileName), Folders.Combine(_outputDirectory, outputOCRFileName));
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowErrorMessage(ex.Message);
                                        WriteProcessingLog("Error:  " + ex.Message);
                                    }
                                }
                            }
                            else
                            {
                                WriteProcessingLog("Source File is Missing: " + sourceFullFileName);
                            }
                        }
                    }

                    WriteProcessingLog("Finished Processing Input Files");
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
            }
        }

        /// <summary>
        /// True when path resolves inside folder. A trailing separator is added to the folder
        /// first, so C:\out does not match C:\output\a.tif; an empty folder means the current
        /// directory. Paths that GetFullPath rejects give false.
        /// </summary>
        private static bool IsPathInFolder(string folder, string path)
        {
            try
            {
                string basePath = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
                string fullPath = Path.GetFullPath(path);
                return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Runs the stylesheet over the DataSet's XML into _tempFile, then puts the result at
        /// outputFile. With mForceXmlClosingTag the writer is wrapped in XmlTextWriterFull2 and
        /// built from XmlWriterSettings; otherwise an XmlTextWriter with the requested encoding is
        /// used. Errors are reported and logged, not thrown.
        /// </summary>
        private void FileTransform(DataSet DataSetIn, string outputFile, System.Text.Encoding encoding = null)
        {
            try
            {
                if (encoding == null) encoding = Encoding.Default;

                XmlTextWriter tempOutput = null;
                XmlTextWriterFull2 customOutput = null;
                if (this.mForceXmlClosingTag)
                {
                    XmlWriterSettings settings = new XmlWriterSettings() { NewLineChars = Environment.NewLine, NewLineOnAttributes = false, NewLineHandling = NewLineHandling.None, CloseOutput = true, Indent = true, ConformanceLevel = ConformanceLevel.Auto };
                    customOutput = new XmlTextWriterFull2(XmlWriter.Create(_tempFile, settings));
                }
                else
                {
                    tempOutput = new XmlTextWriter(_tempFile, encoding);
                }


                WriteProcessingLog("Transforming File");

                XslCompiledTransform myXslTrans = new XslCompiledTransform(); 

                DataSetIn.GetXml();
                XPathDocument myXPathDoc = null;

                // For Encoding.Default or ASCII the XML string is parsed directly; otherwise, in
                // practice UTF-8, the string is encoded to bytes in that encoding and parsed from
                // a memory stream.
                if ((encoding == Encoding.ASCII) || (encoding == Encoding.Default))
                {
                    myXPathDoc = new XPathDocument(new StringReader(DataSetIn.GetXml()));
                }
                else
                {
                    myXPathDoc = new XPathDocument(new MemoryStream(encoding.GetBytes(new StringReader(DataSetIn.GetXml()).ReadToEnd().ToArray())));
                }

                // Stylesheets may call document() and contain embedded script blocks; without
                // these settings XslCompiledTransform rejects both.
                XsltSettings trustedXsltSettings = new XsltSettings();
                trustedXsltSettings.EnableDocumentFunction = true;
                trustedXsltSettings.EnableScript = true;

                if (!mForceXmlClosingTag)
                {
                    tempOutput.Formatting = System.Xml.Formatting.Indented;
                }

                // An XML declaration is written only for an output extension of exactly .xml
                // (case-sensitive). The forced-closing-tag writer always declares UTF-8, which
                // matches the default encoding of the XmlWriterSettings it was built with.
                if (Path.GetExtension(outputFile) == ".xml")
                {
                    if (this.mForceXmlClosingTag)
                    {
                        customOutput.WriteProcessingInstruction("xml", "version='1.0' encoding='UTF-8'");
                    }
                    else
                    {
                        // The declaration names the encoding the writer was made with.
                        tempOutput.WriteProcessingInstruction("xml", "version='1.0' encoding='" + encoding.WebName + "'");
                    }
                }

                // A stylesheet path that is not a file is read through XmlTextReader as a URL.
                if (File.Exists(_xsltFile))
                {
                    myXslTrans.Load(_xsltFile, trustedXsltSettings, new XmlUrlResolver());
                }
                else
                {
                    myXslTrans.Load(new XmlTextReader(_xsltFile), trustedXsltSettings, new XmlUrlResolver());
                }

                if (this.mForceXmlClosingTag)
                {
                    myXslTrans.Transform(myXPathDoc, null, customOutput);
                }
                else
                {
                    myXslTrans.Transform(myXPathDoc, null, tempOutput);
                }

                if (this.mForceXmlClosingTag)
                {
                    customOutput.Flush();
                    customOutput.Close();
                }
                else
                {
                    tempOutput.Flush();
                    tempOutput.Close();
                }

                // When a group increase happened, the existing file is moved to the first free
                // numbered name derived from the configured output path, and _outputFile is then
                // set back to the target; otherwise the existing file is deleted before the new
                // one takes its place.
                if (File.Exists(outputFile))
                {
                    if (_isGroupIncreased)
                    {
                        _outputFile = ParseOutputPath(ReplacePath(OutputFile));

                        int j = 0;
                        while (File.Exists(_outputFile))
                        {
                            j++;
                            _outputFile = _outputDirectory + "\\" + _outputFileName + "-" + string.Format("{0:0000}", j) + _outputFileExt;
                        }

                        File.Move(outputFile, _outputFile);
                        _outputFile = outputFile;
                    }
                    else
                    {
                        File.Delete(outputFile);
                    }
                }

                // The temporary result becomes the output only after the transform and writer have
                // completed.
                Files.Move(_tempFile, outputFile, true, true);

                // For a datagrp output, an empty DATAGRP.SUBMIT file is created beside it after
                // the output is in place.
                if (_outputFileName.ToLower() == "datagrp")
                {
                    try
                    {
                        WriteProcessingLog("Creating Datagroup \"SUBMIT\" File: " + Path.GetDirectoryName(outputFile) + @"\DATAGRP.SUBMIT");

                        File.Create(Path.GetDirectoryName(outputFile) + @"\DATAGRP.SUBMIT").Close();
                    }
                    catch (Exception ex)
                    {
                        ShowErrorMessage("Creating Datagroup File: " + Path.GetDirectoryName(outputFile) + @"\DATAGRP.SUBMIT " + ex.Message);
                        WriteProcessingLog("Creating Datagroup File: " + Path.GetDirectoryName(outputFile) + @"\DATAGRP.SUBMIT", ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
                WriteProcessingLog("Failed Transforming File", ex.Message);
            }
        }

        /// <summary>
        /// Keeps one backup copy as SourceFile + ".bak". An older backup is deleted first because
        /// File.Copy without overwrite fails on an existing target; if that delete fails the copy
        /// still runs and is reported on failure. A missing source does nothing.
        /// </summary>
        private void FileBackup(string SourceFile)
        {
            if (!System.IO.File.Exists(SourceFile))
            {
                return;
            }

            if (File.Exists(SourceFile + ".bak"))
            {
                try
                {
                    WriteProcessingLog("Deleting Existing Backup File: " + SourceFile + ".bak");

                    File.Delete(SourceFile + ".bak");
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Deleting Existing Backup File: " + SourceFile + ".bak " + ex.Message);
                    WriteProcessingLog("Failed Deleting Existing Backup File: " + SourceFile + ".bak", ex.Message);
                }

                try
                {
                    WriteProcessingLog("Creating Backup File: " + SourceFile + ".bak");

                    File.Copy(SourceFile, (SourceFile + ".bak"));
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Creating Backup File: " + SourceFile + ".bak " + ex.Message);
                    WriteProcessingLog("Failed Creating Backup File: " + SourceFile + ".bak", ex.Message);
                }
            }
            else
            {
                try
                {
                    WriteProcessingLog("Creating Backup File: " + SourceFile + ".bak");

                    File.Copy(SourceFile, (SourceFile + ".bak"));
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Creating Backup File: " + SourceFile + ".bak " + ex.Message);
                    WriteProcessingLog("Creating Backup File: " + SourceFile + ".bak", ex.Message);
                }
            }
        }

        /// <summary>
        /// Shows a modal error box only when boxes are enabled and not running as a service;
        /// otherwise the call does nothing.
        /// </summary>
        private void ShowErrorMessage(string Error)
        {
            if ((EnableErrorMessageBox) && (!RunningAsService))
            {
                MessageBox.Show("Error: " + Error, "SimpleExport", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Always prepends the entry to errorMessage, even with logging off, then appends a
        /// timestamped line to a daily log file under the common application data folder. The name
        /// uses the culture's short date with slashes replaced by dashes; a non-empty detail is
        /// written on a second Error: line. Any write failure, such as a missing folder, is
        /// ignored.
        /// </summary>
        private void WriteProcessingLog(string EntryMessage, string ErrorMessage = "")
        {
            if (errorMessage.Length == 0)
            {
                errorMessage = EntryMessage;
            }
            else
            {
                errorMessage = EntryMessage + "\n\r" + errorMessage;
            }

            try
            {
                if (mEnableProcessingLog)
                {
                    string ProcessingLogFileName = "SE_Log_" + DateTime.Now.ToString("d").Replace("/", "-") + ".txt";

                    StreamWriter sw = new StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Simple Software\SimpleExport\" + ProcessingLogFileName, true);

                    if (string.IsNullOrEmpty(ErrorMessage))
                    {
                        sw.WriteLine(DateTime.Now.ToString() + " -- " + EntryMessage);
                    }
                    else
                    {
                        sw.WriteLine((DateTime.Now.ToString() + " -- " + EntryMessage + "\r\n" + "Error: " + ErrorMessage));
                    }

                    sw.Flush();
                    sw.Dispose();
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Maps Fields entries from the job file onto properties; the key strings must match those
        /// written by JobFileSave, misspellings included, and unknown names are ignored.
        /// </summary>
        private void FieldsRead(String Name, String Value)
        {
            switch (Name)
            {
                case "IndexFile":
                    IndexFile = Value;
                    break;

                case "OutputFile":
                    OutputFile = Value;
                    break;

                case "ImageFolder":
                    ImageFolder = Value;
                    break;

                case "XsltFile":
                    XsltFile = Value;
                    break;

                case "FiledNames":
                    FieldNames = Value;
                    break;

                case "FiledTypes":
                    FieldTypes = Value;
                    break;

                case "Delimiter":
                    Delimiter = Value;
                    break;
            }
        }

        /// <summary>
        /// Restores each flag only from the exact text "True" or "False", which is what
        /// Convert.ToString writes for a bool; any other value leaves the flag unchanged. Unknown
        /// names are ignored.
        /// </summary>
        private void SettingsRead(String Name, String Value)
        {
            switch (Name)
            {
                case "mAppendAutomatically":
                    if (Value == "True" || Value == "False")
                    {
                        mAppendAutomatically = Convert.ToBoolean(Value);
                    }
                    break;

                case "mBakupSourceFile":
                    if (Value == "True" || Value == "False")
                    {
                        mBackupSourceFile = Convert.ToBoolean(Value);
                    }
                    break;

                case "mRemoveProcessedIndexFiles":
                    if (Value == "True" || Value == "False")
                    {
                        mRemoveProcessedIndexFiles = Convert.ToBoolean(Value);
                    }
                    break;

                case "mMoveProcessedIndexFiles":
                    if (Value == "True" || Value == "False")
                    {
                        mMoveProcessedIndexFiles = Convert.ToBoolean(Value);
                    }
                    break;

                case "mLeaveProcessedIndexFiles":
                    if (Value == "True" || Value == "False")
                    {
                        mLeaveProcessedIndexFiles = Convert.ToBoolean(Value);
                    }
                    break;

                case "mSourceFilesCopy":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesCopy = Convert.ToBoolean(Value);
                    }
                    break;

                case "mSourceFilesMove":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesMove = Convert.ToBoolean(Value);
                    }
                    break;

                case "mSourceFilesLeave":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesLeave = Convert.ToBoolean(Value);
                    }

                    break;

                case "mSourceFilesToBase64":
                    if (Value == "True" || Value == "False")
                    {
                        mSourceFilesToBase64 = Convert.ToBoolean(Value);
                    }
                    break;

                case "mDuplicatesOverwrite":
                    if (Value == "True" || Value == "False")
                    {
                        mDuplicatesOverwrite = Convert.ToBoolean(Value);
                    }
                    break;

                case "mDuplicatesSaveBoth":
                    if (Value == "True" || Value == "False")
                    {
                        mDuplicatesSaveBoth = Convert.ToBoolean(Value);
                    }
                    break;

                case "mDuplicatesPrompt":
                    if (Value == "True" || Value == "False")
                    {
                        mDuplicatesPrompt = Convert.ToBoolean(Value);
                    }
                    break;

                case "mSkipHeaderRow":
                    if (Value == "True" || Value == "False")
                    {
                        mSkipHeaderRow = Convert.ToBoolean(Value);
                    }
                    break;

                case "mEnableProcessingLog":
                    if (Value == "True" || Value == "False")
                    {
                        mEnableProcessingLog = Convert.ToBoolean(Value);
                    }
                    break;

                case "mSilentMode":
                    if (Value == "True" || Value == "False")
                    {
                        mSilentMode = Convert.ToBoolean(Value);
                    }
                    break;

                case "mSeparateOutput":
                    if (Value == "True" || Value == "False")
                    {
                        mSeparateOutput = Convert.ToBoolean(Value);
                    }
                    break;

                case "mForceXmlClosingTag":
                    if (Value == "True" || Value == "False")
                    {
                        mForceXmlClosingTag = Convert.ToBoolean(Value);
                    }
                    break;

                case "mTextEncoding":
                    // Both branches pass the value to the TextEncoding setter, which selects UTF-8
                    // only for text that upper-cases to UTF8; "UTF-8" therefore selects
                    // Encoding.Default.
                    if (Value == "UTF-8" || Value == "UTF8") this.TextEncoding = Value;
                    else this.TextEncoding = Value;
                    break;
            }
        }

        /// <summary>
        /// Produces either one output file, or with mSeparateOutput one file per index line. In the
        /// separate case the Index and Images tables are cut down to a single row before each
        /// transform, and the file name is the image Target with the output's extension, placed
        /// under the output directory: target scan\1.tif with .xml output gives
        /// &lt;outdir&gt;\scan\1.xml.
        /// </summary>
        private void Transform(DataSet myDataSet, string outputFile, System.Text.Encoding encoding = null)
        {
            string baseOutputFile = outputFile;

            if (mSeparateOutput == true)
            {
                try
                {
                    // Full copies keep every row available while the live tables are emptied and
                    // refilled for each line.
                    DataTable dtIndex = myDataSet.Tables["Index"].Copy();
                    DataTable dtImages = myDataSet.Tables["Images"].Copy();

                    // Images row i must exist for each Index row i; otherwise the exception ends
                    // the loop in the catch and the remaining lines get no output. After the loop
                    // both live tables hold only the last row.
                    for (int i = 0; i <= dtIndex.Rows.Count - 1; i++)
                    {
                        myDataSet.Tables["Index"].Rows.Clear();
                        myDataSet.Tables["Index"].AcceptChanges();
                        myDataSet.Tables["Index"].ImportRow(dtIndex.Rows[i]);
                        myDataSet.Tables["Index"].AcceptChanges();

                        myDataSet.Tables["Images"].Rows.Clear();
                        myDataSet.Tables["Images"].AcceptChanges();
                        myDataSet.Tables["Images"].ImportRow(dtImages.Rows[i]);
                        myDataSet.Tables["Images"].AcceptChanges();

                        string fileExtension = Path.GetExtension(outputFile);
                        string fileNew = Path.ChangeExtension(dtImages.Rows[i][1].ToString(), fileExtension);
                        outputFile = Folders.Combine(Path.GetDirectoryName(baseOutputFile), fileNew);

                        FileTransform(myDataSet, outputFile, encoding);
                    }
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Transforming Separate Output. " + ex.Message);
                    WriteProcessingLog("Failed Transforming Separate Output", ex.Message);
                }
            }
            else
            {
                FileTransform(myDataSet, outputFile, encoding);
            }
        }

        /// <summary>
        /// Writes
        /// &lt;ElementName&gt;&lt;Type&gt;ElementType&lt;/Type&gt;&lt;Value&gt;ElementValue&lt;/Value&gt;&lt;/ElementName&gt;,
        /// the unit JobFileRead reads back. A name that is not a valid XML name makes
        /// WriteStartElement throw; the error is shown and the element is not written.
        /// </summary>
        private void InsertElement(XmlWriter Writer, String ElementName, String ElementType, String ElementValue)
        {
            try
            {
                Writer.WriteStartElement(ElementName);
                {
                    Writer.WriteStartElement("Type");
                    Writer.WriteValue(ElementType);
                    Writer.WriteEndElement();

                    Writer.WriteStartElement("Value");
                    Writer.WriteValue(ElementValue);
                    Writer.WriteEndElement();

                    Writer.WriteEndElement();
                }
            }
            catch (Exception ex)
            {
                ShowErrorMessage(ex.Message);
            }
        }

        /// <summary>
        /// Replaces each %Name% in the path with that variable's value, both trimmed: with Number =
        /// 12, batch_%Number%.xml becomes batch_12.xml. Tokens that match no variable stay in
        /// place, and ValidateFileds then rejects the path. Paths without % are returned unchanged.
        /// </summary>
        private string ParseOutputPath(string Path)
        {
            string outputPath = Path;

            if (outputPath.Contains('%'))
            {
                try
                {
                    WriteProcessingLog("Parsing Path to Output File: " + outputPath);

                    for (int i = 0; i <= TableVariables.Rows.Count - 1; i++)
                    {
                        outputPath = outputPath.Replace("%" + TableVariables.Rows[i][0].ToString().Trim() + "%", TableVariables.Rows[i][1].ToString().Trim());
                    }
                }
                catch (Exception ex)
                {
                    ShowErrorMessage("Failed Parsing Path to Output File " + outputPath + " " + ex.Message);
                    WriteProcessingLog("Failed Parsing Path to Output File " + outputPath, ex.Message);
                }
            }
            return outputPath;
        }

        /// <summary>
        /// Returns the registry-configured folder for each key, or the job file's directory for
        /// ConfigFileFolder; an empty string when no value is set or JobFile is empty.
        /// </summary>
        public string GetDefaultFolder(DefaultFolders Folder)
        {
            string sPath = String.Empty;

            switch (Folder)
            {
                case DefaultFolders.Backup:
                    sPath = GetPathReg("Backup");
                    break;

                case DefaultFolders.Input:
                    sPath = GetPathReg("Input");
                    break;

                case DefaultFolders.Log:
                    sPath = GetPathReg("Log");
                    break;

                case DefaultFolders.Output:
                    sPath = GetPathReg("Output");
                    break;

                case DefaultFolders.Config:
                    sPath = GetPathReg("Config");
                    break;

                case DefaultFolders.Install:
                    sPath = GetPathReg("Install");
                    break;

                case DefaultFolders.Temp:
                    sPath = GetPathReg("Temp");
                    break;

                case DefaultFolders.ConfigFileFolder:
                    if (!string.IsNullOrEmpty(JobFile))
                    {
                        sPath = Path.GetDirectoryName(JobFile);
                    }
                    break;
            }

            return sPath;
        }

        /// <summary>
        /// Registry.GetValue returns null when the key is missing and the supplied default, an
        /// empty string, when only the value is missing; both cases yield an empty path. Read
        /// errors are shown and also give an empty string.
        /// </summary>
        private string GetPathReg(String Value)
        {
            string sPath = String.Empty;

            try
            {
                if(Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\DefaultFolders", Value, String.Empty) != null)
                {
                    sPath = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\DefaultFolders", Value, String.Empty).ToString();
                }                
            }
            catch (Exception ex)
            {
                ShowErrorMessage("Getting value from the registry: " + Value + " " + ex.Message);
                return String.Empty;
            }

            return sPath;
        }

        /// <summary>
        /// Resolves each SpecialFolders entry. ProgramFiles prefers the PROGRAMFILES(X86)
        /// environment variable, set on 64-bit Windows, and falls back to the Environment folder;
        /// CommonDocuments comes from the Shell Folders registry value and is empty when that is
        /// missing.
        /// </summary>
        public string GetSpecialFolder(SpecialFolders Folder)
        {
            string folderPath = String.Empty;

            switch (Folder)
            {
                case SpecialFolders.AppData:
                    folderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                    break;

                case SpecialFolders.CommonAppData:
                    folderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                    break;

                case SpecialFolders.Windows:
                    folderPath = Environment.GetEnvironmentVariable("SystemRoot");
                    break;

                case SpecialFolders.System:
                    folderPath = Environment.GetFolderPath(Environment.SpecialFolder.System);
                    break;

                case SpecialFolders.MyDocuments:
                    folderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    break;

                case SpecialFolders.MyPictures:
                    folderPath = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
                    break;

                case SpecialFolders.MyDesktop:
                    folderPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
                    break;

                case SpecialFolders.ProgramFiles:
                    folderPath = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)");

                    if (folderPath == null)
                    {
                        folderPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                    }
                    break;

                case SpecialFolders.CommonDocuments:
                    if (Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Documents", String.Empty) != null)
                    {
                        folderPath = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "Common Documents", String.Empty).ToString();
                    }
                    break;

                case SpecialFolders.UserTemp:
                    folderPath = Path.GetTempPath();
                    break;
            }

            return folderPath;
        }

        /// <summary>
        /// Expands the fixed uppercase, case-sensitive path tokens in the order listed;
        /// "%DEFAULTOUTPUT%\batch.xml" becomes the registry Output folder followed by \batch.xml. A
        /// token whose folder is unknown becomes empty text. Unlisted %Name% tokens are left for
        /// ParseOutputPath. Null or empty input is returned as is.
        /// </summary>
        public string ReplacePath(string InputValue)
        {
            if (string.IsNullOrEmpty(InputValue))
            {
                return InputValue;
            }

            string ReplacePathOut = InputValue;

            if (ReplacePathOut.Contains("%CONFIGFILEFOLDER%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%CONFIGFILEFOLDER%", GetDefaultFolder(DefaultFolders.ConfigFileFolder));
            }

            if (ReplacePathOut.Contains("%DEFAULTINPUT%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%DEFAULTINPUT%", GetDefaultFolder(DefaultFolders.Input));
            }

            if (ReplacePathOut.Contains("%DEFAULTOUTPUT%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%DEFAULTOUTPUT%", GetDefaultFolder(DefaultFolders.Output));
            }

            if (ReplacePathOut.Contains("%DEFAULTLOG%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%DEFAULTLOG%", GetDefaultFolder(DefaultFolders.Log));
            }

            if (ReplacePathOut.Contains("%DEFAULTCONFIG%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%DEFAULTCONFIG%", GetDefaultFolder(DefaultFolders.Config));
            }

            if (ReplacePathOut.Contains("%DEFAULTBACKUP%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%DEFAULTBACKUP%", GetDefaultFolder(DefaultFolders.Backup));
            }

            if (ReplacePathOut.Contains("%INSTALLDIR%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%INSTALLDIR%", GetDefaultFolder(DefaultFolders.Install));
            }

            if (ReplacePathOut.Contains("%PROGRAMFILES%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%PROGRAMFILES%", GetSpecialFolder(SpecialFolders.ProgramFiles));
            }

            if (ReplacePathOut.Contains("%APPDATA%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%APPDATA%", GetSpecialFolder(SpecialFolders.AppData));
            }

            if (ReplacePathOut.Contains("%COMMONAPPDATA%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%COMMONAPPDATA%", GetSpecialFolder(SpecialFolders.CommonAppData));
            }

            if (ReplacePathOut.Contains("%WINDOWS%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%WINDOWS%", GetSpecialFolder(SpecialFolders.Windows));
            }

            if (ReplacePathOut.Contains("%SYSTEM%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%SYSTEM%", GetSpecialFolder(SpecialFolders.System));
            }

            if (ReplacePathOut.Contains("%MYDOCUMENTS%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%MYDOCUMENTS%", GetSpecialFolder(SpecialFolders.MyDocuments));
            }

            if (ReplacePathOut.Contains("%COMMONDOCUMENTS%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%COMMONDOCUMENTS%", GetSpecialFolder(SpecialFolders.CommonDocuments));
            }

            if (ReplacePathOut.Contains("%MYDESKTOP%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%MYDESKTOP%", GetSpecialFolder(SpecialFolders.MyDesktop));
            }

            if (ReplacePathOut.Contains("%USERTEMP%"))
            {
                ReplacePathOut = ReplacePathOut.Replace("%USERTEMP%", GetSpecialFolder(SpecialFolders.UserTemp));
            }

            return ReplacePathOut;
        }

        /// <summary>
        /// Validates the job before any table is built, in the order below, and returns false at
        /// the first failure. It needs ReplacePath, ProcessDelimiter and ProcessOutputFile to have
        /// run, and it also splits the field lists, empties the skip list, counts the index lines
        /// and may rename the output.
        /// </summary>
        public bool ValidateFileds()
        {
            bool returnStatus = true;

            // Split always returns at least one element, so an empty FieldNames string gives one
            // empty name rather than none.
            _arrayFieldNames = (FieldNames.Split(new[] {'|'})).ToList<string>();
            _arrayFieldTypes = (FieldTypes.Split(new[] {'|'})).ToList<string>();
            _arraySkipFields = new List<int>();

            // A % left after ParseOutputPath means a variable token had no matching variable.
            if (_outputFile.Contains("%"))
            {
                ShowErrorMessage("Failed Parsing Path to Output File\r\n" + _outputFile);
                WriteProcessingLog("Failed Parsing Path to Output File: " + _outputFile);
                return false;
            }

            if (string.IsNullOrEmpty(_outputFileExt))
            {
                ShowErrorMessage("Check Output File\r\n" + _outputFile);
                WriteProcessingLog("Please Check Output File: " + _outputFile);
                return false;
            }

            if (string.IsNullOrEmpty(_xsltFile) || !File.Exists(_xsltFile))
            {
                ShowErrorMessage("Check Xslt File\r\n" + XsltFile);
                WriteProcessingLog("Check Xslt File: " + XsltFile);
                return false;
            }

            if (_arrayFieldNames.Count != _arrayFieldTypes.Count)
            {
                ShowErrorMessage("Field Names and Field Types Mismatch\r\n" + FieldNames + "\r\n" + FieldTypes);
                WriteProcessingLog("Field Names and Field Types Mismatch");
                return false;
            }

            if (_arrayFieldNames.Count == 0 || _arrayFieldTypes.Count == 0)
            {
                ShowErrorMessage("Field Names and Field Types Mismatch\r\n" + FieldNames + "\r\n" + FieldTypes);
                WriteProcessingLog("Field Names and Field Types Mismatch");
                return false;
            }

            if (!ValidateIndexFile(_indexFile))
            {
                ShowErrorMessage("Index file corrupted\r\n" + IndexFile);
                WriteProcessingLog("Index file corrupted.");
                return false;
            }

            // Only an output named exactly datagrp.xml (case-sensitive) must have IMAGEPATH among
            // both the field names and the field types.
            if (Path.GetFileName(_outputFile).ToString() == "datagrp.xml")
            {
                int iNameFlag = 0;
                int iTypeFlag = 0;

                foreach (string m in _arrayFieldNames)
                {
                    if (m.ToUpper() == "IMAGEPATH")
                    {
                        iNameFlag = 1;
                    }
                }

                foreach (string t in _arrayFieldTypes)
                {
                    if (t.ToUpper() == "IMAGEPATH")
                    {
                        iTypeFlag = 1;
                    }
                }

                if (iNameFlag == 0 || iTypeFlag == 0)
                {
                    ShowErrorMessage("Check \"IMAGEPATH\" Field\r\n" + FieldNames);
                    WriteProcessingLog("Please Check \"IMAGEPATH\" Field");
                    return false;
                }
            }

            // At least one variable is required even when the output path uses none.
            if (tableVariables.Rows.Count == 0)
            {
                ShowErrorMessage("Check Variables table");
                WriteProcessingLog("Check Variables table.");
                return false;
            }

            foreach (DataRow t in tableVariables.Rows)
            {
                int iTemp;
                switch (t["Name"].ToString())
                {
                    case "Number":
                        iTemp = 0;
                        if (!int.TryParse(t["Value"].ToString(), out iTemp))
                        {
                            ShowErrorMessage("Value of Variable \"Number\" is not Numeric\r\n" + _outputFile + "\r\n" + t["Value"].ToString());
                            WriteProcessingLog("Value of Variable \"Number\" is not Numeric: " + _outputFile + " " + t["Value"].ToString());
                            return (false);
                        }
                        break;

                    case "MaxFiles":
                    case "MaxFields":
                        iTemp = 0;
                        if (!int.TryParse(t["Value"].ToString(), out iTemp))
                        {
                            ShowErrorMessage("Value of Variable \"MaxFields\" or \"MaxFiles\" is not Numeric\r\n" + _outputFile + "\r\n" + t["Value"].ToString());
                            WriteProcessingLog("Value of Variable \"MaxFields\" or \"MaxFiles\" is not Numeric: " + _outputFile + " " + t["Value"].ToString());
                            return (false);
                        }
                        break;
                    
                    // OutputRename N names the output after field N of the first line of the index
                    // file, the header if there is one. The first and last characters are cut off
                    // as quotes before splitting: "INV01","Smith","x.tif" with N = 2 gives Smith,
                    // and C:\out\batch.xml becomes C:\out\Smith.xml. N is accepted only from 1 to
                    // the field count minus one, and a non-numeric value is ignored.
                    case "OutputRename":
                        iTemp = 0;
                        if (int.TryParse(t["Value"].ToString(), out iTemp))
                        {
                            using (StreamReader sr = new StreamReader(_indexFile))
                            {
                                string line = sr.ReadLine();
                                Array fields = line.Substring(1, line.Length - 2).Split(_splitSeparators, StringSplitOptions.None);

                                if (iTemp < fields.Length && iTemp > 0)
                                {
                                    string fileName = fields.GetValue(iTemp - 1).ToString();
                                    // Every occurrence of the old base name in the full path is
                                    // replaced, and double quotes are then removed from the
                                    // result.
                                    _outputFile = _outputFile.Replace(System.IO.Path.GetFileNameWithoutExtension(_outputFile), fileName).Replace("\"", String.Empty);
                                    _outputFileName = Path.GetFileNameWithoutExtension(_outputFile);
                                }
                            }
                        }
                        break;
                }
            }

            return returnStatus;
        }
	}
}
