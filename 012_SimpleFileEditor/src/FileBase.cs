/*
 * Abstract base for file-editing engines that holds output settings, validates source and
 * destination paths, and tracks a batch run's progress for a WPF UI through property-change
 * notifications. A run starts with StartProgress, which refuses to start while another is
 * unfinished. It then advances per page through UpdatePageProgress or per file through
 * UpdateFileProgress, and ends with EndProgress; the status text rebuilt at each step is what the
 * UI mostly sees. Validation errors go through the HandleErr delegate, whose default handler
 * copies the message into StatusMessage and keeps the exception in LastException. The virtual file
 * operations only validate their arguments here and return that result, leaving the real work to
 * overrides.
 */
using System;
using System.Windows;
using System.ComponentModel;
using System.Collections.Concurrent;
using Simple.FileFunctions;

namespace Simple.FileEditor
{
    public abstract class FileBase : DependencyObject, INotifyPropertyChanged
    {
        /// <summary>
        /// Values run from 0 None to 5 J2000; Deflate, Jpeg and Jpeg2000 are aliases sharing the
        /// values of LZW, JPEG and J2000, so the integers passed to SetJpegQuality map onto this
        /// order.
        /// </summary>
        public enum CompressionType
        {
            None,
            Group4,
            LZW,
            JPEG,
            JPEG7,
            J2000,
            Deflate = LZW,
            Jpeg = JPEG,
            Jpeg2000 = J2000,
        }

        /// <summary>
        /// NoConvert and Binarize are aliases of Auto (0) and BlackAndWhite (1), so
        /// SetColorConvertOption's integer 0 to 3 picks Auto, BlackAndWhite, Color or Grayscale.
        /// </summary>
        public enum ConvertOption
        {
            Auto,
            BlackAndWhite,
            Color,
            Grayscale,
            NoConvert = Auto,
            Binarize = BlackAndWhite
        }

        /// <summary>
        /// Output settings read by overriding implementations; SetJpegQuality only accepts 1 to
        /// 100, and the PDF resolutions stay 0 until SetPDFResolution accepts a pair.
        /// </summary>
        public int JpegQuality = 100;
        public int PDFXResolution;
        public int PDFYResolution;
        public int PDFAdjustedHeight = 11*72;
        public CompressionType BWCompression = CompressionType.Group4;
        public CompressionType ColorCompression = CompressionType.JPEG;
        public ConvertOption ColorConvert;

        private bool _CancelCurrentOp;
        private string[] _FilesToProcess;
        private string _FileBeingProcessed = string.Empty;
        private int _CurrentProgress;
        private int _progressMax;
        private int _currentFilePages;
        private int _totalPages;
        private string _StatusMessage;
        private bool _processComplete = true;
        private bool _pageProgress;

        /// <summary>
        /// Page count for each entry of FilesToProcess, indexed the same way; UpdateFileProgress
        /// counts one page per file when this is null, and ClearProgress does not reset it.
        /// </summary>
        public int[] PageCounts;

        public System.Exception LastException;

        /// <summary>
        /// HandleErr is multicast: the constructor adds DefaultErrHandler, so handlers added with
        /// += still leave the status update in place, while assigning with = replaces it.
        /// </summary>
        public delegate void ErrorHandler(Exception ex, bool warn = false, string title = "");
        public ErrorHandler HandleErr;

        public event PropertyChangedEventHandler PropertyChanged;


        public FileBase()
        {
            HandleErr += new ErrorHandler(DefaultErrHandler);
        }

        public virtual void New()
        {
        }

        /// <summary>
        /// Quality outside 1 to 100 is ignored and the previous value kept, but both compression
        /// types are always overwritten; enum casts are unchecked, so e.g. 9 is stored as an
        /// unnamed CompressionType.
        /// </summary>
        public virtual void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType)
        {
            if (NewValue > 0 && NewValue <= 100)
            {
                JpegQuality = NewValue;
            }

            BWCompression = (CompressionType)BWCompType;
            ColorCompression = (CompressionType)ColorCompType;
        }

        /// <summary>
        /// Both resolutions must lie in 1 to 9999 or neither is changed; e.g. (300, 0) leaves the
        /// earlier pair in place.
        /// </summary>
        public virtual void SetPDFResolution(int xres, int yres)
        {
            if (xres > 0 && xres < 10000 && yres > 0 && yres < 10000)
            {
                this.PDFXResolution = xres;
                this.PDFYResolution = yres;
            }
        }

        public virtual void SetColorConvertOption(int ColorConvertSetting)
        {
            ColorConvert = (ConvertOption)ColorConvertSetting;
        }


        #region " Get/Sets"

        /// <summary>
        /// Only a real change notifies. Turning cancel on also prefixes the status, e.g.
        /// "Processing: a.tif ..." becomes "(Cancel Pending) Processing: a.tif ...", and that
        /// StatusMessage notification fires before this property's own. Running work sees the flag
        /// through UpdatePageProgress's out parameter.
        /// </summary>
        public bool CancelCurrentOp
        {
            get { return _CancelCurrentOp; }
            set
            {
                if (value != _CancelCurrentOp)
                {
                    _CancelCurrentOp = value;
                    if (_CancelCurrentOp == true)
                    { 
                        if (string.IsNullOrEmpty(StatusMessage))
                            StatusMessage = "(Cancel Pending) Finishing last operation";
                        else
                            StatusMessage = "(Cancel Pending) " + StatusMessage;
                    }
                    this.PropertyChanged.Notify(() => CancelCurrentOp);
                }
            }
        }

        public string[] FilesToProcess
        {
            get { return _FilesToProcess; }
            set { _FilesToProcess = value; }
        }

        public string FileBeingProcessed
        {
            get { return _FileBeingProcessed; }
            set
            {
                if (_FileBeingProcessed != value)
                {
                    _FileBeingProcessed = value;
                    this.PropertyChanged.Notify(() => FileBeingProcessed);
                }
            }
        }
        

        /// <summary>
        /// CurrentProgress and ProcessComplete raise no change notification; the UI learns of
        /// progress through StatusMessage, which embeds CurrentProgress and ProgressMax.
        /// </summary>
        public int CurrentProgress
        {
            get { return _CurrentProgress; }
            set { _CurrentProgress = value; }
        }

        public int ProgressMax
        {
            get
            { return _progressMax; }
            set
            {
                _progressMax = value;

                this.PropertyChanged.Notify(() => ProgressMax);
            }
        }

        public int CurrentFilePages
        {
            get
            { return _currentFilePages; }
            set
            {
                _currentFilePages = value;
                this.PropertyChanged.Notify(() => CurrentFilePages);
            }
        }

        public int TotalPages
        {
            get
            { return _totalPages; }
            set
            {
                _totalPages = value;
                this.PropertyChanged.Notify(() => TotalPages);
            }
        }

        public string StatusMessage
        {
            get
            { return _StatusMessage; }
            set
            {
                if (value != _StatusMessage)
                {
                    _StatusMessage = value;
                    this.PropertyChanged.Notify(() => StatusMessage);
                }
            }
        }

        public bool ProcessComplete
        {
            get
            { return _processComplete; }
            set
            {
                _processComplete = value;
            }
        }
        #endregion

        /// <summary>
        /// Called once per finished page; it hands the cancel flag back so the caller's loop can
        /// stop, and advances CurrentProgress by one. Setting _pageProgress switches the run to
        /// page counting, so later UpdateFileProgress and EndProgress calls no longer add
        /// whole-file page counts.
        /// </summary>
        public void UpdatePageProgress(out bool cancel)
        {
            cancel = CancelCurrentOp;
            _pageProgress = true;
            CurrentProgress++;
            StatusMessage = string.Format("Processing: {0} ({1} pages) {2}/{3}", Files.GetFileName(FileBeingProcessed), CurrentFilePages, CurrentProgress, ProgressMax);
        }

        /// <summary>
        /// PageCount sets both ProgressMax and TotalPages. No FileList selects page counting
        /// through UpdatePageProgress; a list selects file counting through UpdateFileProgress.
        /// ClearProgress runs first, so FilesToProcess is assigned only after it has been nulled.
        /// </summary>
        public bool StartProgress(int PageCount, string[] FileList = null, string ProcessName = "")
        {
            try
            {
                // Returns false while a run is open; ProcessComplete becomes true again only
                // through EndProgress or its setter, so a run that never calls EndProgress blocks
                // later starts.
                if (_processComplete)  // do not allow a new process to start while the old is still running
                    _processComplete = false;
                else
                    return false;

                ClearProgress();
                FilesToProcess = FileList;

                if (FileList == null)
                    _pageProgress = true;
                else
                    _pageProgress = false;

                ProgressMax = PageCount;
                TotalPages = PageCount;

                return true;
            }
            catch (Exception)
            { return false; }
        }

        /// <summary>
        /// Called when moving to file CurrentIndex; in file counting it first adds the previous
        /// file's pages. With PageCounts {3, 2}: index 0 adds 0 and sets 3 pages, index 1 adds 3
        /// (progress 3) and sets 2, and EndProgress adds the last 2 for a total of 5.
        /// </summary>
        public void UpdateFileProgress(int CurrentIndex)
        {
            try
            {
                if (!_pageProgress)
                    CurrentProgress = CurrentProgress + CurrentFilePages;

                // An index beyond FilesToProcess or a null list throws here; the empty catch
                // swallows it, so CurrentProgress may already be advanced while the file name and
                // status stay as before.
                FileBeingProcessed = FilesToProcess[CurrentIndex];

                if (PageCounts == null)
                    CurrentFilePages = 1;
                else
                    CurrentFilePages = PageCounts[CurrentIndex];

                StatusMessage = string.Format("Processing: {0} ({1} pages) {2}/{3}", Files.GetFileName(FileBeingProcessed), CurrentFilePages, CurrentProgress, ProgressMax);
            }
            catch
            { }
        }

        /// <summary>
        /// In file counting the last file's pages are added here unless cancelled, since
        /// UpdateFileProgress only adds a file's pages when the next one starts. In page mode
        /// CurrentProgress counts UpdatePageProgress calls.
        /// </summary>
        public void EndProgress()
        {
            if (!CancelCurrentOp && !_pageProgress)
                CurrentProgress = CurrentProgress + CurrentFilePages;

            ProcessComplete = true;
            StatusMessage = string.Format("Processing complete. {0} pages processed.", CurrentProgress);
        }

        /// <summary>
        /// Leaves ProgressMax, TotalPages, PageCounts and ProcessComplete alone; StartProgress sets
        /// the first two right after calling this. Clearing CancelCurrentOp notifies only if it was
        /// set.
        /// </summary>
        public void ClearProgress()
        {
            CancelCurrentOp = false;
            CurrentProgress = 0;
            CurrentFilePages = 0;
            StatusMessage = "";
            FilesToProcess = null;
            FileBeingProcessed = string.Empty;
            LastException = null;
        }

        /// <summary>
        /// Ignores warn and title; the message replaces the status text and the exception is kept
        /// so callers can inspect it after a false return.
        /// </summary>
        private void DefaultErrHandler(System.Exception ex, bool warn = false, string title = "")
        {
            this.StatusMessage = ex.Message;
            LastException = ex;
        }

        /// <summary>
        /// Inserts a decimal point three digits from the right, e.g. 12345 gives "12.345"; below
        /// 1000 the digits follow "0.", so 500 gives "0.500".
        /// </summary>
        private string ConvertToSeconds(long ms)
        {
            if (ms >= 1000)
                return ms.ToString().Substring(0, ms.ToString().Length - 3) + "." + ms.ToString().Substring(ms.ToString().Length - 3);
            else
                return "0." + ms.ToString();
        }

        /// <summary>
        /// A null DestFile skips all destination checks. Every source must exist and carry one of
        /// the listed image, pdf or txt extensions; the first failure throws, and the catch routes
        /// it to HandleErr and returns false, so a null SourceFile array also ends in false. On
        /// success FileBeingProcessed becomes DestFile.
        /// </summary>
        private bool CheckSourceDest(string[] SourceFile, string DestFile, bool MultiPageOutput = false)
        {
            try
            {
                if (DestFile != null)
                {
                    // MultiPageOutput is set only by InsertPages, requiring a destination that can
                    // hold several pages.
                    if (MultiPageOutput && !DestFile.IsMultiPage())
                        throw new Exception("Cannot append pages to single page file " + DestFile);

                    if (!DestFile.IsInType("jpg,jpe,gif,png,bmp,tif,ico") && !DestFile.IsInType("pdf") && !DestFile.IsInType("txt"))
                        throw new Exception("Output file not a valid image " + DestFile);
                }

                foreach (string Source in SourceFile)
                {
                    if (!System.IO.File.Exists(Source))
                        throw new Exception("File not found " + Source);

                    if (!Source.IsInType("jpg,jpe,gif,png,bmp,tif,ico") && !Source.IsInType("pdf") && !Source.IsInType("txt"))
                        throw new Exception("Source file not a valid image " + Source);
                }

                FileBeingProcessed = DestFile;
                return true;
            }
            catch (Exception e)
            {
                this.HandleErr(e);
                return false;
            }
        }

        /// <summary>
        /// A null array becomes one element; otherwise each call copies into an array one longer,
        /// with ffpNew placed last.
        /// </summary>
        public void AddFrame(ref FileFramePair[] ffpArray, FileFramePair ffpNew)
        {
            if (ffpArray == null)
                ffpArray = new FileFramePair[1];
            else
                Array.Resize(ref ffpArray, ffpArray.Length+1);

            ffpArray[ffpArray.Length - 1] = ffpNew;

        }

        /// <summary>
        /// SelectFunction returns one flag per frame of FileName; each true index becomes a
        /// zero-based frame, e.g. {false, true, true} yields frames 1 and 2. With no true flag or a
        /// null result this returns null, not an empty array.
        /// </summary>
        public FileFramePair[] SelectMatchingFrames(Func<string, bool[]> SelectFunction, string FileName)
        {
            bool[] results = SelectFunction(FileName);
            FileFramePair[] SelectionList = null;

            if (results != null)
                for (int i = 0; i < results.Length; i++)
                {
                    if (results[i] == true)
                        AddFrame(ref SelectionList, new FileFramePair(FileName, i));
                }

            return SelectionList;
        }



        #region " Stubbed Methods"

        /// <summary>
        /// Answers from the extension alone, so PageNum has no effect.
        /// </summary>
        public virtual bool IsNativePDFPage(string fileName, int PageNum)
        {
            if (fileName.IsInType("pdf"))
                return true;

            return false;
        }

        public virtual bool AppendFiles(string SourceFile, string DestFile)
        {
            return CheckSourceDest(SourceFile.StringArray(), DestFile);
        }

        public virtual bool ExportSelectedFiles(string[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals)
        {
            try
            {
                return CheckSourceDest(SourceFiles, DestFile);
            }
            catch (Exception e)
            {
                this.HandleErr(e);
                return false;
            }
        }

        public virtual bool ConvertFiles(string[] SourceFiles, string FileType)
        {
            try
            {
                return CheckSourceDest(SourceFiles, null);
            }
            catch (Exception e)
            {
                this.HandleErr(e);
                return false;
            }
        }

        /// <summary>
        /// Returns a one-element array whose entry stays null when validation passes; any failed
        /// check reports "File not found" whatever the reason, and a thrown exception puts its
        /// message there instead.
        /// </summary>
        public virtual string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4, int FileSize = 1)
        {
            string[] FilesCreated = new string[1];

            try
            {
                if (!CheckSourceDest(SourceFile.StringArray(), DestFile)) FilesCreated[0] = "File not found";
            }
            catch (Exception e)
            {
                this.HandleErr(e);
                FilesCreated[0] = e.Message;
            }
            return FilesCreated;
        }

        public virtual bool MergeFile(string[] SourceFiles, string DestFile, bool RemoveSource = true)
        {
            try
            {
                return CheckSourceDest(SourceFiles, DestFile);
            }
            catch (Exception e)
            {
                this.HandleErr(e);
                return false;
            }
        }

        /// <summary>
        /// Validates with MultiPageOutput set, so the destination must accept appended pages.
        /// </summary>
        public virtual bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage)
        {
            return CheckSourceDest(SourceFile.StringArray(), DestFile,true);
        }

        /// <summary>
        /// ReplacePDFPage and GetPageCount make no checks here: true and 0 are returned for any
        /// input.
        /// </summary>
        public virtual bool ReplacePDFPage(string SourceFile, string DestFile, int InPageNumber, int OutPageNumber)
        {
            return true;
        }

        public virtual int GetPageCount(string SourceFile)
        {
            return 0;
        }

        /// <summary>
        /// Beyond CheckSourceDest, the destination must be a tif and its folder must already exist;
        /// each check runs only if the ones before it passed.
        /// </summary>
        public virtual bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false)
        {
            try
            {
                bool isValid = CheckSourceDest(SourceFile.StringArray(), DestFile);
                if (isValid)
                {
                    isValid = SourceFile.IsInType("pdf") || SourceFile.IsInType("jpg,jpe,gif,png,bmp,tif,ico");

                    if (isValid)
                        isValid = DestFile.IsInType("tif");
                }

                if (isValid)  //must return false if destination folder not available
                    isValid = System.IO.Directory.Exists(Files.GetFileFolder(DestFile));

                return isValid;
            }
            catch (Exception e)
            {
                this.HandleErr(e);
                return false;
            }
        }

        /// <summary>
        /// Accepts only a pdf source with a pdf destination.
        /// </summary>
        public virtual bool SavePDFPage(string SourceFile, string DestFile, int PageNumber)
        {
            try
            {
                bool isValid = CheckSourceDest(SourceFile.StringArray(), DestFile);
                if (isValid)
                    isValid =  SourceFile.IsInType("pdf") && DestFile.IsInType("pdf");

                return isValid;
            }
            catch (Exception e)
            {
                this.HandleErr(e);
                return false;
            }
        }

        public virtual bool SaveImageAs(string SourceFile, string DestFile, int PageNumber)
        {
            return CheckSourceDest(SourceFile.StringArray(), DestFile);
        }

        public virtual bool SavePagesAs(string SourceFile, string DestFile, int[] PageNumbers)
        {
            return CheckSourceDest(SourceFile.StringArray(), DestFile);
        }

        public virtual bool ConvertTiffFile(string SourceFile, string DestFile)
        {
            return CheckSourceDest(SourceFile.StringArray(), DestFile);
        }
        #endregion
    }
}
