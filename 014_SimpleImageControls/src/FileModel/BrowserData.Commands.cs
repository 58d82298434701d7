/*
 * Routes cut, copy and paste to annotations, page thumbnails or folder files, copies or moves
 * dropped files with an append-or-replace choice, and keeps a one-level undo and redo as files in
 * the temp folder. It also fills page properties for the displayed image, tracks background
 * progress, searches folders or PDF text, and reloads the folder, file or page. Command handlers
 * check the annotation layer first, then page thumbnails, then folder thumbnails, using the
 * current selection and the _OpOnPages and _OpOnFiles flags. Worker threads call StartTimer before
 * long work and StopTimer after it, and both hand their work to ProgressDispatcher. While work
 * runs, a System.Threading.Timer polls the module chosen by GetProcessModule and copies its
 * progress and status into the bindable properties.
 */
using Atalasoft.Annotate;
using Atalasoft.Annotate.Pdf;
using Simple.ControlLibrary;
using Simple.FileFunctions;
using Simple.FileEditor;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;


namespace Simple.ImageControls.FileModel
{
    public partial class BrowserData
    {
        #region CutCommand

        /// <summary>
        /// The cut flag is set before delegating because pages and files are cut through the same
        /// copy routines; selected annotations come first, then selected pages when operating on
        /// pages, and otherwise folder files are copied with the cut flag passed as true.
        /// </summary>
        public void CutCommand(object target = null, ExecutedRoutedEventArgs e = null)
        {
            _CutNotCopy = true;
            // Any annotation selection wins, even if page or file thumbnails are also selected at
            // the same time.
            if (ataAnno.Annotations.SelectedAnnotations.Count > 0)
                this.ataAnno.Annotations.Cut();
            else if (this.ataThumbPage.SelectedItems.Count > 0 && _OpOnPages)
                this.CopyPages();
            else
                this.CopyFiles(string.Empty, true);           
        }

        #endregion

        #region PasteCommand

        /// <summary>
        /// Picks the paste target from what is available: annotations if the annotation layer can
        /// paste, pages if the clipboard still holds this instance's pageData object, and otherwise
        /// files into the displayed folder.
        /// </summary>
        public void PasteCommand(object target = null, ExecutedRoutedEventArgs e = null)
        {
            if (this.ataAnno.Annotations.CanPaste)
                this.ataAnno.Annotations.Paste();
            else if (this.pageData != null && Clipboard.IsCurrent(this.pageData))
                this.PastePages();
            else
                this.PasteFolder(this._DisplayFolder);            
        }

        #endregion

        #region CopyCommandEnabled

        /// <summary>
        /// Copy is enabled by the first match among selected folder files (files mode), selected
        /// pages (pages mode), selected annotations, or a drawn selection region; only when none
        /// match is it disabled.
        /// </summary>
        public void CopyCommandEnabled(object target, CanExecuteRoutedEventArgs e)
        {
            if (this.ataThumbFolder != null && ataThumbFolder.SelectedItems.Count > 0 && _OpOnFiles == true)
                e.CanExecute = true;
            else if (this.ataThumbPage != null && ataThumbPage.SelectedItems.Count > 0 && _OpOnPages == true)
                e.CanExecute = true;
            else if (this.ataAnno.Annotations.SelectedAnnotations.Count > 0)
                e.CanExecute = true;
            else if (this.SelectionDrawn())
                e.CanExecute = true;
            else
                e.CanExecute = false;
        }

        #endregion      

        #region PasteCommandEnabled

        /// <summary>
        /// Mirrors the order of checks in PasteCommand so the enabled state agrees with what a
        /// paste would do.
        /// </summary>
        public void PasteCommandEnabled(object target, CanExecuteRoutedEventArgs e)
        {
            try
            {
                // File drops can only be pasted when a folder is displayed; an empty
                // _DisplayFolder means there is nowhere to put them.
                if (this._DisplayFolder != string.Empty && Clipboard.ContainsFileDropList())
                    e.CanExecute = true;
                else if (this.pageData != null && Clipboard.IsCurrent(this.pageData))
                    e.CanExecute = true;
                else if (this.ataAnno.Annotations.CanPaste)
                    e.CanExecute = true;
                else
                    e.CanExecute = false;
            }
            catch
            {
                // Clipboard queries can throw when the clipboard is busy, so any failure turns
                // into "cannot paste" and nothing escapes the CanExecute handler.
                e.CanExecute = false;
            }
        }

        #endregion  

        #region DropFiles

        /// <summary>
        /// Has two modes: with an empty AppendPath, each file is copied or moved into DestFolder;
        /// otherwise every file is appended into AppendPath in list order, and with Move each
        /// source is deleted once its append succeeds.
        /// </summary>
        public void DropFiles(string[] fileList, bool Move, string AppendPath, string DestFolder)
        {
            if (AppendPath.Length == 0)
            {
                string destName;
                bool AppendQuestionAnswered = false;
                // Null means the user cancelled, true means append and false means replace; the
                // answer is reused for every later conflict in the same drop.
                bool? Append = false;

                foreach (string fileName in fileList)
                {
                    try
                    {
                        FileInfo srcFileInfo = new FileInfo(fileName);

                        // The target keeps the source's file name and is joined onto DestFolder
                        // with a backslash.
                        destName = DestFolder + "\\" + srcFileInfo.Name;

                        // Copying a file into its own folder gets a different name from
                        // Files.UniqueFile, so the copy cannot overwrite its source.
                        if ((fileName == destName) && (Move == false))
                        {
                            destName = Files.UniqueFile(destName, 4, "-", true);
                        }

                        // Moving a file onto itself does nothing, so that case skips all file
                        // work.
                        if (!((fileName == destName) && (Move)))
                        {
                            if (File.Exists(destName))
                            {
                                // Only the first existing target prompts the user; later conflicts
                                // reuse the same answer without asking again.
                                if (!AppendQuestionAnswered)
                                {
                                    AppendQuestionAnswered = true;
                                    Append = Dialogs.MsgBoxYesNoCancel("Append to existing file(s)? Select no to replace existing files.\n\nFile Exists: " + destName, "Append or Replace Files");

                                    // Cancel ends the whole drop, but files handled before the
                                    // prompt stay copied or moved.
                                    if (!Append.HasValue)
                                        return;                                            
                                }

                                if (Append == true)
                                {
                                    // Only multipage formats can take appended pages; when moving,
                                    // the source is deleted only if AppendFiles reports success,
                                    // so a failed append leaves the source in place.
                                    if (FileTypes.IsMultiPage(destName))
                                    {
                                        bool appended = annoEdit.AppendFiles(fileName, destName);
                                        if (Move && appended)
                                            srcFileInfo.Delete();                                              
                                    }
                                    else
                                    {
                                        // A single-page target cannot take more pages, so here
                                        // "append" keeps both files by writing the source under a
                                        // unique name beside the existing one.
                                        destName = Files.UniqueFile(destName, 4, "-", false);

                                        if (Move)
                                            Files.Move(fileName, destName, true, false, false);
                                        else
                                            File.Copy(fileName, destName, true);
                                    }
                                }
                                else
                                {
                                    // Replace deletes the existing target first because
                                    // FileInfo.MoveTo throws when the destination already exists.
                                    File.Delete(destName);
                                    if (Move)
                                        srcFileInfo.MoveTo(destName);
                                    else       
                                        srcFileInfo.CopyTo(destName, true);
                                }
                            }
                            else if (Move)
                                srcFileInfo.MoveTo(destName);
                            else
                                srcFileInfo.CopyTo(destName, true);                                 
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure is reported for that file only, and the loop goes on with the
                        // next file.
                        HandleErr(ex, true, "Cannot Copy File");
                    }
                }
            }
            else
            {
                foreach (string fileName in fileList)
                {
                    // Each dropped file is appended into the same AppendPath, so their pages
                    // follow in the order of fileList.
                    if (annoEdit.AppendFiles(fileName, AppendPath))
                    {
                        if (Move)
                            Files.Delete(fileName, false, false, 2000);
                    }
                    else
                    {
                        // The first file that cannot be appended stops the loop; files before it
                        // stay appended (and deleted if moving), and files after it are not
                        // touched.
                        StatusMessage = "Error reading file: " + Files.GetFileName(fileName) + ". Please repair this file and try again.";
                        break;
                    }
                }                
            }
        }

        #endregion

        #region Undo and Redo

        /// <summary>
        /// Raises a change notification only when the value actually changes.
        /// </summary>
        public bool UndoEnabled
        {
            get
            {
                return this._UndoEnabled;
            }

            set
            {
                if (value != this._UndoEnabled)
                {
                    this._UndoEnabled = value;
                    this.NotifyPropertyChanged("UndoEnabled");
                }
            }
        }

        /// <summary>
        /// Keeps a single undo level: the previous undo copy is deleted, the file is copied into
        /// the temp folder under its name plus ".UNDO", and its original path is stored in
        /// _UndoRestoreFile for UndoLastOp and RedoLastOp to restore.
        /// </summary>
        public void CreateUndoFile(string FilePath)
        {
            if (UndoEnabled)
            {
                // Any failure is swallowed, which leaves no usable undo copy instead of stopping
                // the operation that called this.
                try
                {
                    // For a missing file nothing changes, so the earlier undo copy and restore
                    // path stay in place.
                    if (File.Exists(FilePath))
                    {
                        // The old copy must be deleted before _UndoFile is renamed, because the
                        // new path depends on the new file's name and the old copy would be left
                        // behind.
                        if (File.Exists(_UndoFile))
                            File.Delete(_UndoFile);

                        _UndoFile = _tempFolderPath + "\\" + Files.GetFileName(FilePath) + ".UNDO";

                        // A second check covers a leftover file that already has the new undo
                        // name, since File.Copy without overwrite throws when the target exists.
                        if (File.Exists(_UndoFile))
                            File.Delete(_UndoFile);

                        File.Copy(FilePath, _UndoFile);
                        _UndoRestoreFile = FilePath;
                    }
                }
                catch
                {
                }
            }
        }
        
        /// <summary>
        /// Swaps files on disk: the image is released, the current file is moved to the redo path,
        /// the undo copy is moved back to the original path, and the file is shown again.
        /// </summary>
        private void UndoLastOp()
        {
            try
            {
                // The viewer is cleared first so the displayed file is no longer held open and can
                // be moved.
                ClearImage(false, true);
                // Waits up to the given time for the file to be released before the moves that
                // follow.
                Files.WaitForFileInUse(_UndoRestoreFile, 1000, 100);

                // Only one redo level exists, so any earlier redo file is deleted.
                if (File.Exists(_RedoFile))
                    File.Delete(_RedoFile);

                //save the redo file
                _RedoFile = _UndoFile.Replace(".UNDO", ".REDO");
                // If the original file no longer exists, no redo copy is made and only the undo
                // copy is restored.
                if (File.Exists(_UndoRestoreFile))
                {
                    Files.Move(_UndoRestoreFile, _RedoFile, true, false, false);                 
                }

                // After this move the .UNDO file is gone, so UndoCommandEnabled turns false until
                // CreateUndoFile runs again.
                Files.Move(_UndoFile, _UndoRestoreFile, true, false, false);
                
                // Setting DisplayFile loads a different file; when the restored file is already
                // the displayed one, it is reopened directly at page 1.
                if (DisplayFile != _UndoRestoreFile)
                    DisplayFile = _UndoRestoreFile;
                else
                    OpenImage(_UndoRestoreFile, 1);
            }
            catch (Exception ex)
            {
                HandleErr(ex, true, "");
            }        
        }

        /// <summary>
        /// Takes an undo copy of the current file first, so a redo can itself be undone, and then
        /// moves the redo file over the original; the .REDO file is gone afterwards, which turns
        /// redo off.
        /// </summary>
        private void RedoLastOp()
        {
            try
            {                
                CreateUndoFile(_UndoRestoreFile);
                Files.Move(_RedoFile, _UndoRestoreFile, true, false, false);
                OpenImage(_UndoRestoreFile, 1);
            }
            catch (Exception ex)
            {
                HandleErr(ex, true, "");
            }
        }

        /// <summary>
        /// Undo is enabled only by whether the undo file exists on disk, not by UndoEnabled.
        /// </summary>
        public void UndoCommandEnabled(object target, CanExecuteRoutedEventArgs e)
        {
            if (File.Exists(_UndoFile))
                e.CanExecute = true;
            else
                e.CanExecute = false;
        }

        /// <summary>
        /// Redo is enabled only by whether the redo file exists on disk.
        /// </summary>
        public void RedoCommandEnabled(object target, CanExecuteRoutedEventArgs e)
        {
            if (File.Exists(_RedoFile))
                e.CanExecute = true;
            else
                e.CanExecute = false;
        }

        public void UndoCommand(object target, ExecutedRoutedEventArgs e)
        {
            UndoLastOp();
        }

        public void RedoCommand(object target, ExecutedRoutedEventArgs e)
        {
            RedoLastOp();
        }

        #endregion
          
        #region File Properties  

        /// <summary>
        /// Fills the bound property fields from ataViewer.Image; afs, when given, is an open stream
        /// used to read the TIFF tag so the file is not opened again by path.
        /// </summary>
        private void SetFileProperties(Atalasoft.Imaging.AtalaFileStream afs = null)
        {
            try
            {
                if (ataViewer.Image != null)
                {                    
                    // These go through the PageResolution setters, so the stored fields hold the
                    // values after ThumbnailEdit.ConvertRes.
                    PageResolutionX = (int)ataViewer.Image.Resolution.X;
                    PageResolutionY = (int)ataViewer.Image.Resolution.Y;

                    ColorBitsPerPixel = ataViewer.Image.ColorDepth;
                    PixelHeight = ataViewer.Image.Height;
                    PixelWidth = ataViewer.Image.Width;
                                        
                    // For TIFF, compression is read from tag 259, the TIFF Compression tag, for
                    // the current page; _PageNumber starts at 1 and the decoder's page index
                    // starts at 0, hence the minus one.
                    if (_DisplayFileType == FileTypes.DocFileTypes.TIFF)
                    {
                        ushort Compression = 0;
                        Atalasoft.Imaging.Metadata.TiffTag compress;
                        
                        if (afs == null)                        
                            compress = Atalasoft.Imaging.Codec.TiffDecoder.GetTiffTag(259, _DisplayFile, _PageNumber - 1);                        
                        else                        
                            compress = Atalasoft.Imaging.Codec.TiffDecoder.GetTiffTag(259, afs, _PageNumber - 1);
                        
                        // A missing tag gives 0, which falls to the default case and shows
                        // "Unknown".
                        if (compress == null)
                            Compression = 0;
                        else
                            Compression = (ushort)compress.Data;

                        // Maps the standard TIFF compression codes to display names; any code not
                        // listed shows "Unknown".
                        switch (Compression)
                        {
                            case 1:
                                PageCompression = "None";
                                break;
                            case 2:
                                PageCompression = "RLE";
                                break; 
                            case 3:
                                PageCompression = "Group 3";
                                break; 
                            case 4:
                                PageCompression = "Group 4";
                                break; 
                            case 5:
                                PageCompression = "LZW";
                                break;
                            case 6:
                                PageCompression = "JPEG 6.0";
                                break; 
                            case 7:
                                PageCompression = "JPEG";
                                break;
                            case 32773:
                                PageCompression = "MAC RLE";
                                break; 
                            case 32946:
                                PageCompression = "DEFLATE";
                                break; 
                            default:
                                PageCompression = "Unknown";
                                break; 
                        }
                    }
                    else if (_DisplayFileType == FileTypes.DocFileTypes.JPEG)
                    {
                        PageCompression = "JPEG";
                    }
                    else if (_DisplayFileType == FileTypes.DocFileTypes.GIF)
                    {
                        PageCompression = "LZW";
                    }
                    else if (_DisplayFileType == FileTypes.DocFileTypes.BMP)
                    {
                        PageCompression = "RLE";
                    }
                    else if (_DisplayFileType == FileTypes.DocFileTypes.PNG)
                    {
                        PageCompression = "None";
                    }
                    else if (PdfDisplayed())
                    {
                        // A PDF page counts as text or image according to _NativePDFPage.
                        if (_NativePDFPage)
                            PageCompression = "PDF Text";
                        else
                            PageCompression = "PDF Image";

                        // For PDF pages above 1 bit per pixel, the depth is worked out again by
                        // ActualColorDepth; 1-bit pages keep the depth reported by the image.
                        if (ColorBitsPerPixel > 1)
                            ColorBitsPerPixel = ImageEdit.AtaFunctions.ActualColorDepth(ataViewer.Image, _NativePDFPage);
                    }
                    else
                    {
                        PageCompression = "Unknown";
                    }

                    // Page size in inches is pixels divided by dpi, using the stored fields: 2550
                    // pixels at 300 dpi gives 8.5.
                    double dimensionY = (double)this._PixelHeight / (double)this._PageResolutionY;
                    double dimensionX = (double)this._PixelWidth / (double)this._PageResolutionX;

                    // The "#.##" format drops trailing zeros and a leading zero, so 11.0 shows as
                    // "11" and 0.5 as ".5".
                    PageHeight = dimensionY.ToString("#.##");
                    PageWidth = dimensionX.ToString("#.##");                                        
                }
            }
            catch (Exception ex)
            {
                HandleErr(ex, false, "");
            }
        }

        /// <summary>
        /// The setter sends the same value for both axes to annoEdit's PDF rendering and raises no
        /// change notification.
        /// </summary>
        public int RenderResolution
        {
            get
            {
                return this._renderResolution;
            }
            set
            {
                this._renderResolution = value;

                this.annoEdit.SetPDFResolution(value, value);
            }
        }

        /// <summary>
        /// Only stores the value; nothing here reads it.
        /// </summary>
        public int SaveResolution
        {
            get
            {
                return this._saveResolution;
            }
            set
            {
                this._saveResolution = value;                
            }
        }

        /// <summary>
        /// The setter compares the incoming raw value with the stored value after ConvertRes, then
        /// stores the converted value.
        /// </summary>
        public int PageResolutionX
        {
            get
            {
                return this._PageResolutionX;
            }
            set
            {
                if (value != this._PageResolutionX)
                {
                    this._PageResolutionX = ImageEdit.ThumbnailEdit.ConvertRes(value);
                    this.NotifyPropertyChanged("PageResolutionX");
                }
            }
        }

        public int PageResolutionY
        {
            get
            {
                return this._PageResolutionY;
            }
            set
            {
                if (value != this._PageResolutionY)
                {
                    this._PageResolutionY = ImageEdit.ThumbnailEdit.ConvertRes(value);
                    this.NotifyPropertyChanged("PageResolutionY");
                }
            }
        }

        /// <summary>
        /// Notifies only on change; PdfDisplayed pages may set this twice in one SetFileProperties
        /// pass, once raw and once after correction.
        /// </summary>
        public int ColorBitsPerPixel
        {
            get
            {
                return this._ColorBitsPerPixel;
            }
            set
            {
                if (value != this._ColorBitsPerPixel)
                {
                    this._ColorBitsPerPixel = value;
                    this.NotifyPropertyChanged("ColorBitsPerPixel");
                }
            }
        }

        public int PixelWidth
        {
            get
            {
                return this._PixelWidth;
            }
            set
            {
                if (value != this._PixelWidth)
                {
                    this._PixelWidth = value;
                    this.NotifyPropertyChanged("PixelWidth");
                }
            }
        }

        public int PixelHeight
        {
            get
            {
                return this._PixelHeight;
            }
            set
            {
                if (value != this._PixelHeight)
                {
                    this._PixelHeight = value;
                    this.NotifyPropertyChanged("PixelHeight");
                }
            }
        }

        public string PageWidth
        {
            get
            {
                return this._PageWidth;
            }
            set
            {
                if (value != this._PageWidth)
                {
                    this._PageWidth = value;
                    this.NotifyPropertyChanged("PageWidth");
                }
            }
        }
        
        public string PageHeight
        {
            get
            {
                return this._PageHeight;
            }
            set
            {
                if (value != this._PageHeight)
                {
                    this._PageHeight = value;
                    this.NotifyPropertyChanged("PageHeight");
                }
            }
        }

        public string PageCompression
        {
            get
            {
                return this._PageCompression;
            }
            set
            {
                if (value != this._PageCompression)
                {
                    this._PageCompression = value;
                    this.NotifyPropertyChanged("PageCompression");
                }
            }
        }

        #endregion

        #region Status and Processing

        /// <summary>
        /// Shows a message naming the feature; the search entry points call it and return when
        /// EnableAllFeatures is false.
        /// </summary>
        private void FreeFeature(string FeatureName)
        {
            Dialogs.MsgBox(string.Format("This feature is not available in the free version. Please purchase a license to use {0}.", FeatureName), "Feature Not Available", false);
        }

        /// <summary>
        /// Always notifies, even when the value is the same, and turns the selection button off
        /// while processing and back on afterwards.
        /// </summary>
        public bool ProcessingInBackground
        {
            get
            {
                return this._ProcessingInBackground;
            }
            set
            {
                this._ProcessingInBackground = value;
                NotifyPropertyChanged("ProcessingInBackground");

                this.SelectionButtonEnabled = !value;
            }
        }

        public bool SelectionButtonEnabled
        {
            get
            {
                return this._SelectionButtonEnabled;
            }
            set
            {
                this._SelectionButtonEnabled = value;
                NotifyPropertyChanged("SelectionButtonEnabled");
            }
        }

        /// <summary>
        /// Sets annoEdit's cancel flag only when it reports a file in progress; _CancelClicked is
        /// also read by UpdateStatus, which passes the cancel to the polled module on each tick.
        /// </summary>
        public void CancelCurrentOp()
        {
            if (!string.IsNullOrEmpty(annoEdit.FileBeingProcessed))
                annoEdit.CancelCurrentOp = true;

            _CancelClicked = true;

            // An active scan is closed as part of cancelling.
            if (_scanning)
                this.ScanClose();            
        }

        /// <summary>
        /// Moves the increment onto the dispatcher thread; because the ProcessProgress setter
        /// rejects values above ProgressMax, the count stops rising once it reaches the maximum.
        /// </summary>
        private void UpdateProgress(string fileName = "")
        {            
            ProgressDispatcher.BeginInvoke(new Action(() =>
                {
                    ProcessProgress++;
                    if (!string.IsNullOrEmpty(fileName))
                        _fileBeingProcessed = fileName;
                }));
        }

        #region Progress Monitor Thread

        /// <summary>
        /// Any module name containing "ocr", in any letter case, selects imgOCR; every other name,
        /// such as "Highlight" or "HighlightFiles", selects annoEdit.
        /// </summary>
        public FileBase GetProcessModule(string ModuleName)
        {
            if (ModuleName.ToLower().Contains("ocr"))
                return imgOCR;            

            return annoEdit;

        }

        /// <summary>
        /// Timer callback that runs on a thread-pool thread each interval; state is the module name
        /// that StartTimerInvoke passed in.
        /// </summary>
        public void UpdateStatus(object state)
        {
            string ModuleName = (string)state;
            FileBase Module;   

            try
            {
                Module = GetProcessModule(ModuleName);

                if (Module == null)
                    return;

                // After a cancel, progress is no longer copied; each tick only repeats the cancel
                // request to the module.
                if (this._CancelClicked)
                {
                    StatusMessage = "Cancel Pending.";
                    Module.CancelCurrentOp = true;
                }
                else
                {
                    // Takes the module's maximum first so the progress value below is checked
                    // against the right range.
                    if (ProgressMax != Module.ProgressMax)
                        ProgressMax = Module.ProgressMax;

                    // Values outside 0..ProgressMax are dropped by the setter, so the shown
                    // progress can lag behind the module.
                    ProcessProgress = Module.CurrentProgress;

                    StatusMessage = Module.StatusMessage;

                    // A module with no status message of its own shows the module name instead.
                    if (string.IsNullOrEmpty(StatusMessage))
                        StatusMessage = ModuleName;

                    _fileBeingProcessed = Module.FileBeingProcessed;

                    // The busy flag clears as soon as the module reports it is complete.
                    ProcessingInBackground = (Module.ProcessComplete == false && _CancelClicked == false) ? true : false;            
                }
            }
            catch (Exception ex)
            {
                HandleErr(ex, false, "");
            }
        }

        #endregion

        #region Status Timer

        /// <summary>
        /// resets the progress and starts the status timer that updates the status per the interval (in ms)
        /// </summary>
        private void StartTimerInvoke(int MaxProgress, int Interval, string ModuleName = "Processing")
        {            
            // The stopwatch is restarted here and stopped in StopTimerInvoke, and its time appears
            // in the final status message.
            processStopwatch.Reset();

            processStopwatch.Start();

            // The maximum is set before progress is zeroed so that 0 falls inside the range the
            // ProcessProgress setter accepts.
            ProgressMax = MaxProgress;
            ProcessProgress = 0;
            ProcessingInBackground = true;
            _CancelClicked = false;            

            // Any earlier timer is disposed so that only one poll runs at a time.
            if (StatusTimer != null)
                StatusTimer.Dispose();

            ProcessingInBackground = true;
            // The first tick comes after Interval milliseconds, then one every Interval
            // milliseconds until StopTimer disposes it.
            StatusTimer = new System.Threading.Timer(new System.Threading.TimerCallback(UpdateStatus), ModuleName, Interval, Interval);

            // Makes WPF check CanExecute again so commands reflect the busy state.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Can be called from worker threads; it only queues StartTimerInvoke on ProgressDispatcher
        /// and returns before the timer exists, so the work that follows may start before the first
        /// poll.
        /// </summary>
        public void StartTimer(int MaxProgress, int Interval, string ModuleName = "Processing")
        {
            ProgressDispatcher.BeginInvoke(new Action(() => 
                {
                    StartTimerInvoke(MaxProgress, Interval, ModuleName);
                }));
        }


        /// <summary>
        /// Runs one last poll so the final counts are current, then stops the clock, reloads if
        /// needed and writes the summary message.
        /// </summary>
        private void StopTimerInvoke(string ModuleName = "Processing", bool Refresh = false)
        {
            try
            {
                UpdateStatus(ModuleName);

                processStopwatch.Stop();

                ProcessingInBackground = false;
                _CancelClicked = false;

                FileBase Module = GetProcessModule(ModuleName);

                if (Module == null)
                    return;

                // When the viewer and page thumbnails are empty (for example after SearchHighlight
                // clears the image), the file is loaded again.
                if (ataThumbPage.Items.Count == 0 && ataViewer.Image == null && _CancelClicked == false)
                    RefreshFile();

                if (Refresh)
                    RefreshFileList();

                // A module that recorded an exception keeps its own status message; otherwise the
                // message reads like "Highlight 12 pages in N seconds." using the module's
                // CurrentProgress.
                if (Module.LastException != null)
                    StatusMessage = Module.StatusMessage;
                else
                    StatusMessage = string.Format("{0} {1} pages in {2} seconds.", ModuleName, Module.CurrentProgress, Strings.ConvertMSToSeconds(processStopwatch.ElapsedMilliseconds));
            }
            catch
            {
                // it is okay, just exiting the timer
            }
            finally
            {
                // The finally block also runs on the early return when no module is found, so the
                // busy state and folder loading are always reset.
                this.ataThumbFolder.Asynchronous = true;
                _fileBeingProcessed = null;
                _filesToProcess = null;

                ProcessingInBackground = false;

                System.Windows.Input.CommandManager.InvalidateRequerySuggested();
            }
        }

        /// <summary>
        /// The timer is disposed at once on the calling thread so no more ticks arrive, and the
        /// final update is then queued to the dispatcher.
        /// </summary>
        public void StopTimer(string ModuleName = "Processing", bool RefreshFolder = false)
        {
            try
            {
                if (StatusTimer != null)
                    StatusTimer.Dispose();

                ProgressDispatcher.BeginInvoke(new Action(() =>
                {
                    StopTimerInvoke(ModuleName, RefreshFolder);
                }));

                System.Windows.Input.CommandManager.InvalidateRequerySuggested();
            }
            catch (Exception ex)
            {
                HandleErr(ex, false, "");
            }
        }

        #endregion

        public int ProgressMax
        {
            get
            {
                return this._ProgressMax;
            }
            set
            {
                if (value != this._ProgressMax)
                {
                    this._ProgressMax = value;
                    NotifyPropertyChanged("ProgressMax");
                }
            }
        }

        /// <summary>
        /// Values below 0 or above ProgressMax are ignored: with a maximum of 10, setting 11 leaves
        /// the previous value.
        /// </summary>
        public int ProcessProgress
        {
            get
            {
                return this._ProcessProgress;
            }
            set
            {
                if (value != this._ProcessProgress)
                {
                    if (value >= 0 & value <= this._ProgressMax)
                    {
                        this._ProcessProgress = value;
                        NotifyPropertyChanged("ProcessProgress");
                    }
                }
            }
        }

        public string StatusMessage
        {
            get
            {
                return _StatusMessage;
            }
            set
            {
                if (value != _StatusMessage)
                {
                    _StatusMessage = value;
                    NotifyPropertyChanged("StatusMessage");
                }
            }
        }

        public string StatusFile
        {
            get
            {
                return this._StatusFile;
            }
            set
            {
                if (value != this._StatusFile)
                {
                    this._StatusFile = value;
                    NotifyPropertyChanged("StatusFile");
                }
            }
        }

        #endregion

        #region Search Folders

        /// <summary>
        /// The first change after a search marks a new search and, if a PDF text search is active,
        /// removes annotation layer 0, which holds the search highlights; later changes skip this
        /// while _newSearch stays true.
        /// </summary>
        public string SearchTerm
        {
            get 
            {
                return _SearchTerm;
            }

            set
            {
                if (value != _SearchTerm)
                {
                    _SearchTerm = value;

                    if (!_newSearch)
                    {
                        if (_SearchText && this._DisplayFileType == FileTypes.DocFileTypes.PDF)
                            ataAnno.Annotations.Layers[0].Remove();  //remove the search highlights

                        _newSearch = true;                        
                    }

                    NotifyPropertyChanged("SearchTerm");
                }
            }
        }

        public void SearchCommand(object target, ExecutedRoutedEventArgs e)
        {
            SearchExecute();
        }

        /// <summary>
        /// Search is enabled only when there is a term to search for.
        /// </summary>
        public void SearchCommandEnabled(object target, CanExecuteRoutedEventArgs e)
        {
            if (!string.IsNullOrEmpty(this.SearchTerm))
                e.CanExecute = true;
            else
                e.CanExecute = false;
        }

        #region Search Folder Threads

        /// <summary>
        /// Runs one of two searches: text search steps to the next match in the displayed PDF,
        /// while folder search lists matching files in the folder thumbnails from a background
        /// thread.
        /// </summary>
        private void SearchExecute(string fileName = "")
        {
            try
            {
                if (!EnableAllFeatures)
                {
                    FreeFeature("Search");
                    return;
                }

                // With no file given, the search runs on the displayed file.
                if (String.IsNullOrEmpty(fileName))
                    fileName = _DisplayFile;
                
                // When regex mode is on, the pattern is checked first by building a Regex from it;
                // an invalid pattern shows the parser's message and no search runs.
                if (this._SearchRegEx)
                {
                    try
                    {
                        Regex regEx = new Regex(this._SearchTerm);
                    }
                    catch(Exception ex)
                    {
                        Dialogs.MsgBox(ex.Message, "Invalid Regular Expression", true);
                        return;                        
                    }
                }

                if (this._SearchText)
                {
                    if (PdfDisplayed())
                    {
                        // A new search starts only when annoEdit reports one is needed; otherwise
                        // the call continues from the last match.
                        if (annoEdit.NewSearch)
                            annoEdit.StartSearch(this._SearchTerm, this._PageNumber, _SearchRegEx, _PdfMarkup, _FillColor);

                        // An empty result means no match was found; otherwise the view goes to the
                        // match's page by setting the field and raising PageNumber directly.
                        if (string.IsNullOrEmpty(annoEdit.SearchNextText(false, _DisplayFile, false)))
                            Dialogs.MsgBox("The specified text was not found.", "PDF Search", false);
                        else if (annoEdit.SearchPageNumber != PageNumber)
                        {
                            _PageNumber = annoEdit.SearchPageNumber;
                            this.NotifyPropertyChanged("PageNumber");
                        }
                    }
                    else
                        Dialogs.MsgBox("Text search is only available for PDF files.", "", false);
                }
                else
                {
                    // The list and thumbnails are cleared on the calling thread before the worker
                    // starts filling them.
                    CurrentFileList.Clear();
                    ataThumbFolder.Items.Clear();                    

                    Thread SearchFoldersThread = new Thread(new ThreadStart(delegate
                    {  
                        // Searches the displayed folder using the subfolder, path, regex and text
                        // options and the current term.
                        IEnumerable<string> foundFiles = Folders.DirSearch(_DisplayFolder, _SearchSubs, _SearchPath, _SearchRegEx, _SearchText, _SearchTerm, null, true);
                        
                        foreach (string foundFile in foundFiles)
                        {                            
                            // Files excluded by the extension filter are skipped.
                            if (!FileTypes.SearchExclude(foundFile, _ExtensionFilter))
                            {
                                // Each match is added on the dispatcher thread, so the list grows
                                // and the count message updates while the search is still running.
                                ProgressDispatcher.BeginInvoke(new Action(() =>
                                {
                                    CurrentFileList.Add(foundFile);

                                    ataThumbFolder.Items.Add(new Atalasoft.Imaging.WinControls.Thumbnail(foundFile, 0, Files.GetFileName(foundFile), foundFile)); //add file found                            
                                    StatusMessage = CurrentFileList.Count.ToString() + " files found";
                                }));
                            }
                        }
                    }))
                    {
                        Name = "Search"
                    };

                    // The thread is not marked as a background thread, so the search keeps running
                    // to the end even if the window closes.
                    SearchFoldersThread.Start();
                }
            }
            catch(Exception ex)
            {
                HandleErr(ex, true, "");
            }
        }              

        /// <summary>
        /// Marks or redacts matches either on the displayed PDF (pages mode) or in the selected
        /// files (files mode); it returns early if the current mode has nothing to work on.
        /// </summary>
        private void SearchHighlight(bool Redact = false)
        {
            if (ataThumbFolder.SelectedItems.Count == 0 && _OpOnFiles)
                return;

            if (_OpOnPages && string.IsNullOrEmpty(_DisplayFile))
                return;

            if (!EnableAllFeatures)
            {                
                FreeFeature("Search");
                return;
            }

            // The viewer is cleared so the file can be rewritten; StopTimerInvoke reloads it later
            // because the viewer is then empty.
            ClearImage(true, true);
           
            Thread SearchFilesThread = new Thread(new ThreadStart(delegate
            {                
                if (OpOnPages)
                {
                    // An undo copy is taken before the displayed file is changed.
                    CreateUndoFile(_DisplayFile);

                    // Progress runs up to the page count and is polled every 250 ms.
                    StartTimer(this.PageCount, 250, "Highlight");                   
                    annoEdit.StartSearch(this._SearchTerm, this._PageNumber, _SearchRegEx, _PdfMarkup, _FillColor);
                    annoEdit.SearchNextText(true, _DisplayFile, Redact);

                    StopTimer("Highlight");
                }
                else
                {
                    // The maximum is the number of selected files plus one.
                    StartTimer(ataThumbFolder.SelectedItems.Count + 1, 250, "HighlightFiles");
                    string[] selectedFiles = ImageEdit.ThumbnailEdit.GetSelectedFiles(ataThumbFolder);                    

                    annoEdit.StartSearch(this._SearchTerm, this._PageNumber, _SearchRegEx, _PdfMarkup, _FillColor);                    
                    annoEdit.SearchSelectedFiles(selectedFiles, Redact);

                    StopTimer("HighlightFiles");
                }
            }))
            {
                Name = "Search Highlight"
            };

            // The worker runs in a single-threaded apartment.
            SearchFilesThread.SetApartmentState(ApartmentState.STA);
            SearchFilesThread.Start();
        }

        /// <summary>
        /// Each get returns a new command; it is enabled only while the displayed file is a PDF.
        /// </summary>
        public ICommand SearchHighlightCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => this._DisplayFileType == FileTypes.DocFileTypes.PDF,
                    ExecuteDelegate = x => 
                    { 
                        _PdfMarkup = PdfMarkupType.Highlight;
                        SearchHighlight();
                    }
                };
            }
        }

        public ICommand SearchRedactCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => this._DisplayFileType == FileTypes.DocFileTypes.PDF,
                    ExecuteDelegate = x => 
                    {
                        // Redaction passes Redact as true and leaves _PdfMarkup set to whatever
                        // markup was last chosen.
                        SearchHighlight(true);
                    }
                };
            }
        }

        public ICommand SearchStrikeCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => this._DisplayFileType == FileTypes.DocFileTypes.PDF,
                    ExecuteDelegate = x => 
                    {
                        _PdfMarkup = PdfMarkupType.StrikeOut;
                        SearchHighlight();
                    }
                };
            }
        }

        public ICommand SearchUnderlineCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => this._DisplayFileType == FileTypes.DocFileTypes.PDF,
                    ExecuteDelegate = x =>
                    {
                        _PdfMarkup = PdfMarkupType.Underline;
                        SearchHighlight();
                    }
                };
            }
        }

        #endregion

        #region Search Folder Options

        public bool SearchName
        {
            get
            {
                return this._SearchName;
            }
            set
            {
                if (value != this._SearchName)
                {
                    this._SearchName = value;
                    NotifyPropertyChanged("SearchName");
                }
            }
        }

        public bool SearchPath
        {
            get
            {
                return this._SearchPath;
            }
            set
            {
                if (value != this._SearchPath)
                {
                    this._SearchPath = value;
                    NotifyPropertyChanged("SearchPath");
                }
            }
        }

        public bool SearchRegEx
        {
            get
            {
                return this._SearchRegEx;
            }
            set
            {
                if (value != this._SearchRegEx)
                {
                    this._SearchRegEx = value;
                    NotifyPropertyChanged("SearchRegEx");
                }
            }
        }

        public bool SearchSubs
        {
            get
            {
                return this._SearchSubs;
            }
            set
            {
                if (value != this._SearchSubs)
                {
                    this._SearchSubs = value;

                    // Subfolder search and auto search cannot both be on; turning one on turns the
                    // other off, and the call stops there because the other setter then finds its
                    // partner already false.
                    if (this._SearchSubs && this._SearchAuto)
                        this.SearchAuto = false;

                    NotifyPropertyChanged("SearchSubs");
                }
            }
        }

        public bool SearchAuto
        {
            get
            {
                return this._SearchAuto;
            }
            set
            {
                if (value != this._SearchAuto)
                {
                    this._SearchAuto = value;

                    if (this._SearchAuto && this._SearchSubs)
                        this.SearchSubs = false;

                    NotifyPropertyChanged("SearchAuto");
                }
            }
        }

        public bool SearchText
        {
            get
            {
                return this._SearchText;
            }
            set
            {
                if (value != this._SearchText)
                {
                    this._SearchText = value;
                    NotifyPropertyChanged("SearchText");
                }
            }
        }

        #endregion

        #endregion

        #region Folder/File Loading

        /// <summary>
        /// Index values outside the thumbnail list are ignored.
        /// </summary>
        public void FocusFileThumb(int ThumbNumber)
        {
            try
            {
                if (ThumbNumber >= 0 && ThumbNumber < ataThumbFolder.Items.Count)
                    ataThumbFolder.ScrollTo(ataThumbFolder.Items[ThumbNumber]);
            }
            catch (Exception ex)
            {
                HandleErr(ex, false, "");
            }
        }
        
        /// <summary>
        /// Rebuilds the folder view at idle priority: it clears the folder, waits 250 ms on the UI
        /// thread, sets the folder back, refreshes the tree and reloads the thumbnails, then
        /// restores the previous status message.
        /// </summary>
        public void RefreshFolder()
        {            
            try
            {
                this.ProgressDispatcher.BeginInvoke(new Action(() => 
                    { 
                        string statusMessage = this.StatusMessage;
                
                        // Thumbnail loading is synchronous during the reload and switched back to
                        // asynchronous afterwards.
                        ataThumbFolder.Asynchronous = false;

                        SetImageFolder("");
                        ataThumbFolder.Items.Clear();

                        string strFolder = this._DisplayFolder;
                        this.DisplayFolder = "";
                        CommandManager.InvalidateRequerySuggested();
                        Thread.Sleep(250);
                        this.DisplayFolder = strFolder;

                        if (FolderTree != null)
                            FolderTree.RefreshFolder(null);

                        ataThumbFolder.Items.Reload();
                        ataThumbFolder.Asynchronous = true;

                        SetImageFolder(this._DisplayFolder);

                        this.StatusMessage = statusMessage;
                    }), DispatcherPriority.ApplicationIdle);                
            }
            catch (Exception ex)
            {
                HandleErr(ex, false, "");
            }
        }

        /// <summary>
        /// Updates the file list to eliminate any race errors
        /// </summary>
        public void RefreshFileList()
        {
            // Rebuilds CurrentFileList from the disk on the dispatcher thread, keeping only files
            // whose types are in _ExtensionList and storing Files.GetFileName results rather than
            // the full paths.
            this.ProgressDispatcher.BeginInvoke(new Action(() =>
                {
                    CurrentFileList.Clear();

                    foreach (string foundFile in System.IO.Directory.GetFiles(this._DisplayFolder))
                    {
                        if (FileTypes.IsInType(foundFile, _ExtensionList))
                            CurrentFileList.Add(Files.GetFileName(foundFile));
                    }

                    //LoadMethod defaults to virtual, but let's reset in case files are less than 50 now
                    if (CurrentFileList.Count > 50)
                        this.ataThumbFolder.LoadMethod = Atalasoft.Imaging.WinControls.ThumbLoadMethod.Virtual;                    
                    else
                        this.PreLoadFolder = this._PreLoadFolder;
                }));
        }

        /// <summary>
        /// Reloads the displayed file at idle priority by setting DisplayFile to empty and back,
        /// then selects the saved page thumbnails again; errors are swallowed and a missing file is
        /// left alone.
        /// </summary>
        public void RefreshFile()
        {
            this.ProgressDispatcher.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        if (File.Exists(this._DisplayFile))
                        {
                            string statusMessage = this.StatusMessage;

                            string strFile = this._DisplayFile;
                            this.DisplayFile = "";
                            this.DisplayFile = strFile;

                            ImageEdit.ThumbnailEdit.SelectThumbnails(_SelectedThumbs, ataThumbPage);

                            StatusMessage = statusMessage;
                            // The saved selection is cleared so it is applied only once.
                            _SelectedThumbs = null; //make sure we are only loading this once peer selection
                        }
                    }
                    catch
                    {
                    }
                }), DispatcherPriority.ApplicationIdle);
        }

        /// <summary>
        /// At idle priority, refreshes the current page's thumbnail and selects the displayed file
        /// in the folder view, keeping the status message unchanged and ignoring errors.
        /// </summary>
        public void RefreshPage()
        {
            this.ProgressDispatcher.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        string statusMessage = this.StatusMessage;

                        UpdateCurrentThumb(); 
                        SelectByFilename(_DisplayFile);

                        StatusMessage = statusMessage; 
                    }
                    catch
                    {
                    }
                }), DispatcherPriority.ApplicationIdle);
        }

        #endregion
    }
}
