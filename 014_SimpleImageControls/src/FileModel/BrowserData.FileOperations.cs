/*
 * Opens, saves, exports, deletes and scans document files and pages for the browser, and drives
 * the thumbnail selection toggles that feed those operations. OpenImage resets the view, reads the
 * page count and calls OpenPage, which reads one page through a file stream into the annotation
 * viewer. For PDF or TIF files over 250 pages it first extracts that single page to a temp file,
 * and when opening fails it can fall back to a PDF repair path. Save and SavePrompt write back
 * only when the annotation or page-order flags are set, unless forced. Export and delete work on
 * either the folder thumbnails or the page thumbnails, depending on the files/pages mode flags.
 * Scan commands create a TWAIN helper on demand, and its completion callbacks redisplay the result
 * and then release the helper.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;
using System.Windows.Interop;
using Atalasoft.Annotate;
using Atalasoft.Annotate.UI;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.WinControls;
using Simple;
using Simple.FileFunctions;
using Simple.FileEditor;
using Simple.ImageEdit;
using Simple.PDFEdit;
using Simple.ControlLibrary;
using Simple.ScanControls.TWAIN;
using Simple.Settings;
using System.Windows.Automation.Peers;

namespace Simple.ImageControls.FileModel
{
    public partial class BrowserData : System.ComponentModel.INotifyPropertyChanged
    {
        #region Open
        /// <summary>
        /// Displays one 1-based page of the current display file. Reading always starts from
        /// _DisplayFile or a single-page extract of it; FilePath is used only by the auto-repair
        /// path. Every error is absorbed here: the outer catch retries a plain viewer open, and
        /// finally resets unknown-annotation display and text annotation font sizes on every path.
        /// </summary>
        public void OpenPage(string FilePath, int page = 1)
        {
            try
            {
                bool fixPdf = false;
                string fixFile = string.Empty;
                // filePage is the 1-based page inside the file actually opened, while page stays
                // the number in the full document. Example: page 300 of a 400-page PDF becomes
                // page 1 of the extract.
                int filePage = page;
                annoEdit.SetPDFResolution(RenderResolution, RenderResolution);
                // Large PDF or TIF files are not opened whole. The requested page is copied to a
                // temp file so only that page is read. Other types, and files of 250 pages or
                // fewer, are read directly.
                if (_PageCount > 250)
                {
                    if (_DisplayFileType == FileTypes.DocFileTypes.PDF ||
                        _DisplayFileType == FileTypes.DocFileTypes.TIF)
                    {
                        fixFile = Files.TempFileExt(Path.GetExtension(_DisplayFile), "Brightfield Docs");
                        TempFile = fixFile;
                        PDFEditor pdf = new PDFEditor();
                        // Waits for the source to be free before pages are extracted from it.
                        Files.WaitForFileInUse(_DisplayFile);
                        // The page range is passed as text, here a single page number.
                        pdf.ExtractPages(_DisplayFile, fixFile, page.ToString());
                        filePage = 1;
                    }
                    else fixFile = _DisplayFile;
                }
                else fixFile = _DisplayFile;

                using (AtalaFileStream afs = new AtalaFileStream(fixFile, FileMode.Open, FileAccess.Read))
                {
                    // For PDFs, NativePDFPage is set before the page is shown. In OCR click mode
                    // it comes from the length of the page text; otherwise it is true for any page
                    // that is not a single image only.
                    if (PdfDisplayed())
                    {
                        if (_OCRClickMode)
                        {
                            afs.Seek(0, SeekOrigin.Begin);
                            annoEdit.OpenPdfTextPage((filePage - 1), afs);
                            // A page counts as native when its extracted text is longer than 5
                            // characters, so pages with little or no text come out false.
                            NativePDFPage = annoEdit.CurrentPageText.Length > 5;
                        }
                        else
                        {
                            using (Atalasoft.Imaging.Codec.Pdf.Document pdfFile = new Atalasoft.Imaging.Codec.Pdf.Document(afs))
                            {
                                // Any failure reading the page, such as an index beyond the page
                                // list, leaves NativePDFPage false instead of aborting the open.
                                try { NativePDFPage = !pdfFile.Pages[filePage - 1].SingleImageOnly; }
                                catch { NativePDFPage = false; }
                            }
                        }
                    }

                    try
                    {
                        // The stream may already have been read for page analysis, so it is
                        // rewound before the viewer reads it.
                        afs.Seek(0, SeekOrigin.Begin);
                        // The annotation viewer takes a 0-based frame index, hence filePage - 1.
                        ataAnno.Open(afs, filePage - 1);
                        SetFileProperties(afs);
                    }
                    catch (Exception e1)
                    {
                        // Repair is flagged when auto-fix is already on, or when the HResult is
                        // neither of the two listed codes. An error with one of those codes and
                        // auto-fix off leaves fixPdf false, so no repair is attempted and the page
                        // stays unopened.
                        if (AutoFixPDF ||
                            ((e1.HResult != -2146233088) && (e1.HResult != -2147024882)))
                        {
                            StatusMessage = "Error! Use Fix PDF to repair: " + e1.Message;
                            fixPdf = true;
                        }
                    }
                }
                // The repair runs after the read-only stream is disposed, so the file can be
                // reopened with write access.
                if (fixPdf)
                {
                    try
                    {
                        // The auto-fix question is asked only while _AutoFixDialog is false; after
                        // that, the stored answer in AutoFixPDF decides without asking.
                        if (!_AutoFixDialog)
                        {
                            _AutoFixDialog = true;
                            AutoFixPDF = Dialogs.MsgBoxYesNo("This PDF file may have errors or compatibility issues. Do you want to fix common PDF issues automatically?", "Process Files");
                            if (!AutoFixPDF)
                            {
                                Dialogs.MsgBox("PDF files with compatibility issues may not be editable. Use the Fix PDF command from the Edit toolbar to manually repair PDF files.",
                                    "", false);
                            }
                        }
                        if (AutoFixPDF)
                        {
                            // The returned path replaces fixFile. It is the repair temp path when
                            // a full repair ran, and otherwise the value passed in.
                            fixFile = FixPDFandDisplay(FilePath, page, fixFile);
                        }
                        else
                        {
                            // Without repair, the full original file is shown in the plain viewer
                            // using the document page number, not filePage.
                            using (AtalaFileStream afs = new AtalaFileStream(_DisplayFile, FileMode.Open, FileAccess.Read))
                            {
                                ataViewer.Open(afs, page - 1);
                                SetFileProperties(afs);
                            }
                        }
                    }
                    catch (Exception e2)
                    {
                        // Clearing goes through the DisplayFile property, so its setter runs. The
                        // error text goes to the status message.
                        DisplayFile = "";
                        StatusMessage = e2.Message;
                    }
                }
                // PageNumber is set through its backing field with a manual notification, not
                // through its setter.
                _PageNumber = page;
                NotifyPropertyChanged("PageNumber");
                // The zoom is read back from the viewer after opening, so bound controls show the
                // zoom the viewer ended up with.
                _PageZoom = ataViewer.Zoom;
                NotifyPropertyChanged("PageZoom");
            }
            catch
            {
                try
                {
                    // Last resort is a direct open by path, with page as the document page; any
                    // failure here is swallowed.
                    ataViewer.Open(_DisplayFile, page - 1);
                }
                catch { }
            }
            finally
            {
                UnknownAnnotationDisplay(false);
                FixTextAnnoFontSize();
            }
        }

        /// <summary>
        /// Tries the quick in-place repair first. If that returns false, a full repair writes to a
        /// new temp file; unless its result text starts with FAIL, that file is moved to FilePath
        /// and opened. A failed full repair shows the unrepaired stream in the plain viewer.
        /// Returns the repair output path, or the fixFile passed in.
        /// </summary>
        private string FixPDFandDisplay(string FilePath, int page, string fixFile)
        {
            StatusMessage = "Fixing PDF File";
            // Opened with write access, which both repair calls receive.
            using (AtalaFileStream afs = new AtalaFileStream(_DisplayFile, FileMode.Open, FileAccess.ReadWrite))
            {
                if (!annoEdit.FastFixPDF(afs))
                {
                    fixFile = Files.TempFileExt(FilePath, "Brightfield Docs");
                    TempFile = fixFile;
                    if (!annoEdit.FixPDF(afs, fixFile).StartsWith("FAIL"))
                    {
                        // Closes the stream to release its handle before the repaired file is
                        // moved to FilePath.
                        afs.Close();
                        Files.Move(fixFile, FilePath);
                        ataViewer.Open(FilePath, page - 1);
                    }
                    else
                    {
                        afs.Seek(0, SeekOrigin.Begin);
                        ataViewer.Open(afs, page - 1);
                    }
                }
                else
                {
                    afs.Seek(0, SeekOrigin.Begin);
                    ataAnno.Open(afs, page - 1);
                }
                SetFileProperties(afs);
            }
            return fixFile;
        }

        /// <summary>
        /// Entry point for showing a file. A missing path only resets the page number. Otherwise
        /// the view is cleared, the type and page count are read, and the page is opened under a
        /// wait cursor. Any exception resets _PageNumber to 1.
        /// </summary>
        public void OpenImage(string FilePath, int page = 1)
        {
            if (!File.Exists(FilePath))
            {
                PageNumber = 1;
                return;
            }
            ClearImage(false, true);
            // The type is taken from _DisplayFile, not FilePath, and OpenPage also reads
            // _DisplayFile, so that field must already name the file being opened.
            _DisplayFileType = FileTypes.GetFileType(_DisplayFile);


            // A newly opened file starts with no unsaved annotation changes, so SavePrompt will
            // not ask about it.
            _annotationChanged = false;
            
            try
            {
                annoEdit.SetPDFResolution(RenderResolution, RenderResolution);
                // Nothing is opened when SetPageCount returns false.
                if (SetPageCount())
                {
                    using (new WaitCursor())
                    {
                        // An out-of-range page falls back to the first page. Example: asking for
                        // page 7 of a 5-page file opens page 1.
                        if (page > _PageCount)
                            page = 1;
                        OpenPage(FilePath, page);
                        if (PageCount > 1)
                            StatusFile = Files.GetFileName(_DisplayFile) + " (" + PageCount + " pages)";
                        else
                            StatusFile = Files.GetFileName(_DisplayFile) + " (1 page)";
                        // Assigning PreLoadPage its own backing value runs the property setter
                        // again for the new file.
                        this.PreLoadPage = _PreLoadPage;

                        // populate page thumbnails if needed and not already displayed
                        if (!ataThumbPage.IsControlVisibleToUser())
                            ataThumbPage.Items.Clear();
                        else
                        {
                            ThumbnailEdit.PopulatePageThumbnails(ataThumbPage, FilePath);
                            // The thumbnail of the opened page is selected when one exists at that
                            // index, and only if it is not already selected.
                            if (page <= ataThumbPage.Items.Count)
                                if (!ataThumbPage.Items[page - 1].Selected)
                                    ataThumbPage.Items[page - 1].Selected = true;
                        }
                    }
                }
            }
            catch { _PageNumber = 1; }
        }
        #endregion
        #region Save
        /// <summary>
        /// Returns true only when there were unsaved annotation or page-order changes and the user
        /// chose to save. Declining leaves the change flags as they were and returns false.
        /// </summary>
        public bool SavePrompt()
        {
            bool saved = false;
            if (_annotationChanged || _PageOrderChanged)
            {
                if (Dialogs.MsgBoxYesNo("Current file has been changed. Save changes?", "Save Annotations"))
                {
                    Save(false);
                    saved = true;
                }
            }
            return saved;
        }

        /// <summary>
        /// Writes only when annotations or page order changed, or when force is set. SaveSearchAnno
        /// skips removing the search layer. Errors are shown in a message box and leave both change
        /// flags set.
        /// </summary>
        public void Save(bool force, bool SaveSearchAnno = false)
        {
            if ((_annotationChanged || _PageOrderChanged) || force)
            {
                if (!SaveSearchAnno)
                {
                    // For a PDF with search text, when this is not a new search and the user made
                    // no annotation edits, layer 0 is dropped before saving. Any failure there is
                    // ignored.
                    try
                    {
                        // remove first layer when if search-only anno and skip warn when saveing search anno
                        if (_SearchText && _DisplayFileType == FileTypes.DocFileTypes.PDF && !_newSearch &&
                            !_annotationChanged && ataAnno.Annotations.Layers.Count > 0)
                            ataAnno.Annotations.Layers.RemoveAt(0);
                    }
                    catch { }
                }

                // When auto-burn is on, annotations are burned into the image before it is saved.
                if (_AutoBurnAnnotations)
                    ataAnno.Burn();
                try
                {
                    // A page-order change alone does not rewrite the image. Only annotation
                    // changes, force, or a search-annotation save do.
                    if ((_annotationChanged || force || SaveSearchAnno))
                    {
                        annoEdit.SaveImage(_DisplayFile, _PageNumber, null);
                    }
                    if (_PageOrderChanged)
                        ThumbnailEdit.SaveImageOrder(_DisplayFile, ataThumbPage);
                    // _annotationChanged is reset through its field, while PageOrderChanged goes
                    // through its property setter.
                    _annotationChanged = false;
                    PageOrderChanged = false;
                }
                catch (Exception e)
                {
                    Dialogs.MsgBox(e.Message, "Error During Save", false);
                }
            }
        }
        #endregion

        #region Misc
        public void NextFile()
        {
            ataFiles.NextFile();
        }

        public void LastFile()
        {
            ataFiles.LastFile();
        }

        /// <summary>
        /// ToArray returns a new array, so callers that change it do not change CurrentFileList.
        /// </summary>
        public string[] GetFileList()
        {
            return CurrentFileList.ToArray();
        }
        #endregion
        #region Export-Save As
          /// <summary>
          /// Exports to DestFile at the save resolution. In pages mode with SelectedPages set it
          /// exports those pages; otherwise it exports the files selected in the folder view.
          /// Failures, including a false result from the editor, go to HandleErr. finally restores
          /// the render resolution and stops the progress timer.
          /// </summary>
          public void ExportSelectedFiles(string DestFile, bool Overwrite, bool RemoveOriginals = false)
        {
            try
            {
                StatusMessage = "Exporting selected files to " + DestFile;
                annoEdit.SetPDFResolution(SaveResolution, SaveResolution);

                if (SelectedPages != null && _OpOnPages)
                {
                    // The progress timer is sized to the number of items being exported.
                    StartTimer(SelectedPages.Length, 100, "Export Pages");
                    if (!annoEdit.ExportSelectedFrames(SelectedPages, DestFile, Overwrite, RemoveOriginals))
                    {
                        // A false return is turned into an exception carrying the editor's last
                        // exception message, so a single catch handles both kinds of failure.
                        throw new Exception("Export Error: " + annoEdit.LastException.Message +
                            Environment.NewLine + Environment.NewLine +
                            "Try repairing the file.");
                    }
                }
                else
                {
                    string[] SelFiles = ThumbnailEdit.GetSelectedFiles(ataThumbFolder);
                    StartTimer(SelFiles.Count(), 100, "Export Files");
                    if (!annoEdit.ExportSelectedFiles(SelFiles,
                        DestFile, Overwrite, RemoveOriginals))
                    {
                        throw new Exception("Export Error: " + annoEdit.LastException.Message +
                            Environment.NewLine + Environment.NewLine +
                            "Try repairing the file.");
                    }
                    // The folder list is refreshed only when the destination folder is the
                    // displayed folder, compared case-insensitively.
                    if (Files.GetFileFolder(DestFile).ToLower() == _DisplayFolder.ToLower())
                        RefreshFolder();
                }
            }
            catch (Exception e)
            {
                HandleErr(e, true);
            }
            finally
            {
                annoEdit.SetPDFResolution(RenderResolution, RenderResolution);
                // This check is a substring test on the full path, so a destination in a subfolder
                // of the displayed folder also matches. If the current file no longer exists, for
                // example after RemoveOriginals, the exported file is displayed instead.
                if (DestFile.ToLower().Contains(_DisplayFolder.ToLower()))
                {
                    StopTimer("Export", true);
                    if (string.IsNullOrEmpty(_DisplayFile) || !File.Exists(_DisplayFile))
                        DisplayFile = DestFile;
                }
                else
                    StopTimer("Export");
            }
        }

        /// <summary>
        /// Copies selected pages into DestFile at the save resolution. A jpg, jpe, gif or png
        /// destination is written directly. Other formats go through a temp file, which is appended
        /// to an existing DestFile when Overwrite is false and moved into place otherwise.
        /// </summary>
        public void ExportSelectedPages(string DestFile, bool Overwrite, bool RemoveOriginals = false, PageSelection SelPages = null)
        {
            try
            {
                annoEdit.SetPDFResolution(SaveResolution, SaveResolution);
                string tempFile;
                string sourceFile = string.Empty;
                if (FileTypes.IsInType(DestFile, "jpg,jpe,gif,png"))
                {
                    tempFile = DestFile;
                }
                else
                {
                    tempFile = Files.TempFileExt(FileTypes.GetFileExtension(DestFile), "Brightfield Docs");
                    TempFile = tempFile;
                }
                // An absent or empty selection is replaced by the pages selected in the page
                // thumbnails. If that is empty too, nothing is exported.
                if (SelPages == null)
                {
                    SelPages = new PageSelection(ThumbnailEdit.GetSelectedPages(ataThumbPage));
                }
                else
                {
                    if (SelPages.Items.Count == 0)
                    {
                        SelPages = new PageSelection(ThumbnailEdit.GetSelectedPages(ataThumbPage));
                    }
                }
                if (SelPages.Items.Count == 0)
                    return;
                sourceFile = SelPages.SourceFile;
                // An empty SourceFile means the selection spans more than one file, which is
                // rejected.
                if (string.IsNullOrEmpty(sourceFile))
                {
                    throw new Exception("Selections spanning multiple files are not yet supported.");
                }
                // tif appears in both lists, so TIFF sources take the page-extraction branch.
                // Other image sources are saved whole, and the page list is ignored.
                if (FileTypes.IsInType(sourceFile,
                    "tif,pdf"))
                {
                    annoEdit.ExtractPages(sourceFile, tempFile, SelPages.Pages,
                        RemoveOriginals);
                }
                else if (FileTypes.IsInType(sourceFile,
                    "jpg,jpe,gif,png,bmp,tif,ico"))
                {
                    annoEdit.SaveImageAs(sourceFile, tempFile);
                }

                // Example: exporting to an existing out.pdf with Overwrite false appends the temp
                // pages to out.pdf and deletes the temp file. With Overwrite true, the temp file
                // is moved to out.pdf.
                if (tempFile != DestFile && File.Exists(DestFile) && !Overwrite && File.Exists(tempFile))
                {
                    annoEdit.AppendFiles(tempFile, DestFile);
                    Files.Delete(tempFile, true, false, 0);
                }
                else if (tempFile != DestFile && File.Exists(tempFile))
                {
                    Files.Move(tempFile, DestFile);
                }
            }
            catch (Exception e)
            {
                HandleErr(e, true);
            }
            finally
            {
                annoEdit.SetPDFResolution(RenderResolution, RenderResolution);
            }
        }
        #endregion
        #region Delete
        /// <summary>
        /// Deletes, in this priority order, the selected annotation, otherwise the selected files
        /// when AffectFiles is set, otherwise the selected pages. NoPrompt skips every
        /// confirmation. finally restores asynchronous loading of folder thumbnails on every path,
        /// including the early returns.
        /// </summary>
        public void DeleteSelected(bool AffectFiles, bool NoPrompt = false, PageSelection SelPages = null)
        {
            try
            {
                if (AnnotationSelected())
                {
                    DeleteAnnotation(true);
                    return;
                }

                if (AffectFiles)     // Affect Files mode
                {
                    // With several files selected, no undo copy is made. Deleting a single file
                    // first saves an undo copy of the displayed file.
                    if (ataThumbFolder.SelectedItems.Count > 1)
                    {
                        if (!NoPrompt)
                            if (!Dialogs.MsgBoxYesNo("Delete selected files? This cannot be undone!", "Delete Files"))
                                return;
                    }
                    else
                    {
                        if (!NoPrompt)
                            if (!Dialogs.MsgBoxYesNo("Delete current file?", "Delete File"))
                                return;
                        CreateUndoFile(_DisplayFile);
                    }
                    using (new WaitCursor())
                    {
                        // The view is cleared before deleting, so the viewer no longer has the
                        // displayed file open.
                        ClearImage(false, true);
                        foreach (int i in ataThumbFolder.SelectedIndices)
                        {
                            // Deletes every selected folder item by its path, not just the
                            // displayed file.
                            Files.Delete(ataThumbFolder.Items[i].FilePath, false, true, 2000);
                        }
                        // FileListUpdated subscribers are notified once, after all deletions.
                        if (FileListUpdated != null) FileListUpdated();
                    }
                }
                else
                {
                    if (!NoPrompt)
                        if (!Dialogs.MsgBoxYesNo("Delete selected pages?", "Delete Pages"))
                            return;
                    using (new WaitCursor())
                    {
                        string sourceFile = string.Empty;
                        if (SelPages == null)
                            SelPages = new PageSelection(ThumbnailEdit.GetSelectedPages(ataThumbPage));
                        if (SelPages == null)
                            return;
                        else
                        {
                            // A selection whose Items is null is not treated as empty. It carries
                            // on and is replaced below by the current page.
                            if (SelPages.Items == null)
                                System.Threading.Thread.Sleep(0);
                            else
                                if (SelPages.Items.Count == 0)
                                    return;
                        }
                        sourceFile = SelPages.SourceFile;
                        // When the selection names no single source file, the displayed file is
                        // used.
                        if (string.IsNullOrEmpty(sourceFile))
                            sourceFile = _DisplayFile;
                        CreateUndoFile(sourceFile);
                        // Deleting the only page of the displayed file deletes the whole file
                        // instead of leaving an empty document.
                        if (sourceFile == _DisplayFile && _PageCount == 1)
                        {
                            ClearImage(false, true);
                            Files.Delete(sourceFile, false, true, 2000);
                        }
                        else
                        {
                            // remove view to prevent file busy error from viewer
                            ClearImage(false, false);
                            // The current page, converted to a 0-based frame, becomes the
                            // selection.
                            if (SelPages.Items == null)
                                SelPages = new PageSelection(new FileFramePair(sourceFile, _PageNumber-1));
                            // delete pages from file and respective thumbnails
                            annoEdit.DeletePages(sourceFile, SelPages.Pages);
                            ThumbnailEdit.RemoveThumbnails(ataThumbPage, SelPages);
                            // Update page count and re-order thumbnails
                            PageCount = annoEdit.GetPageCount(sourceFile);
                            ThumbnailEdit.RenumberThumbnails(ataThumbPage, sourceFile);
                            // display the corrected file
                            if (_PageNumber >= _PageCount)
                                PageNumber = _PageCount;
                            else
                                ataAnno.Open(_DisplayFile, _PageNumber - 1);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                HandleErr(e, true);
            }
            finally
            {
                ataThumbFolder.Asynchronous = true;
            }
        }
        #endregion
        #region Page Selection

        /// <summary>
        /// Setting the value resizes the folder thumbnails to a square of that many pixels and
        /// notifies bindings.
        /// </summary>
        public int ThumbSizeFolder
        {
            get
            {
                return _ThumbSizeFolder;
            }
            set
            {
                _ThumbSizeFolder = value;
                ataThumbFolder.ThumbnailSize = new System.Drawing.Size(_ThumbSizeFolder, _ThumbSizeFolder);
                NotifyPropertyChanged("ThumbSizeFolder");
            }
        }

        /// <summary>
        /// Same as ThumbSizeFolder, for the page thumbnails.
        /// </summary>
        public int ThumbSizePage
        {
            get
            {
                return _ThumbSizePage;
            }
            set
            {
                _ThumbSizePage = value;
                ataThumbPage.ThumbnailSize = new System.Drawing.Size(_ThumbSizePage, _ThumbSizePage);
                NotifyPropertyChanged("ThumbSizePage");
            }
        }

        /// <summary>
        /// Toggles the even-page pass on the strip chosen by _OpOnPages, passing start 1 and step 2
        /// with the new checked state. Turning it on unchecks Select All. The strip's selection is
        /// cleared first unless odd is also checked, so even and odd combine. DisableUpdate is set
        /// true during the change.
        /// </summary>
        public bool SelectEvenChecked
        {
            get
            {
                return _SelectEvenChecked;
            }
            set
            {
                if (value != _SelectEvenChecked)
                {
                    DisableUpdate = true;
                    _SelectEvenChecked = value;
                    // Setting Select All false through its property also runs that setter's
                    // ClearSelection on its own strip.
                    if (_SelectEvenChecked && _SelectAllChecked)
                        SelectAllChecked = false;
                    if (!_SelectAllChecked)
                    {
                        if (!_OpOnPages)
                        {
                            if (!SelectOddChecked)
                                ataThumbFolder.SelectedItems.Clear();
                            ThumbnailEdit.SelectThumbnails(_SelectEvenChecked, 1, 2, ataThumbFolder);
                        }
                        else
                        {
                            if (!_SelectOddChecked)
                                ataThumbPage.SelectedItems.Clear();
                            ThumbnailEdit.SelectThumbnails(_SelectEvenChecked, 1, 2, ataThumbPage);
                        }
                    }
                    DisableUpdate = false;
                    NotifyPropertyChanged("SelectEvenChecked");
                }
            }
        }

        /// <summary>
        /// Mirror of SelectEvenChecked, using start 0 for the odd pass and checking the even flag
        /// before clearing.
        /// </summary>
        public bool SelectOddChecked
        {
            get
            {
                return _SelectOddChecked;
            }
            set
            {
                if (value != _SelectOddChecked)
                {
                    DisableUpdate = true;
                    _SelectOddChecked = value;
                    if (_SelectOddChecked && _SelectAllChecked)
                        SelectAllChecked = false;
                    if (!_SelectAllChecked)
                    {
                        if (!_OpOnPages)
                        {
                            if (!_SelectEvenChecked)
                                ataThumbFolder.SelectedItems.Clear();
                            ThumbnailEdit.SelectThumbnails(_SelectOddChecked, 0, 2, ataThumbFolder);
                        }
                        else
                        {
                            if (!_SelectEvenChecked)
                                ataThumbPage.SelectedItems.Clear();
                            ThumbnailEdit.SelectThumbnails(_SelectOddChecked, 0, 2, ataThumbPage);
                        }
                    }
                     DisableUpdate = false;
                    NotifyPropertyChanged("SelectOddChecked");
                }
            }
        }

        /// <summary>
        /// Checking selects every thumbnail and unchecks even and odd through their setters;
        /// unchecking clears the selection. The strip is chosen by _OpOnFiles here, while even and
        /// odd choose theirs by _OpOnPages.
        /// </summary>
        public bool SelectAllChecked
        {
            get
            {
                return _SelectAllChecked;
            }
            set
            {
                if (value != _SelectAllChecked)
                {
                    DisableUpdate = true;
                    _SelectAllChecked = value;
                    if (_SelectAllChecked)
                    {
                        SelectEvenChecked = false;
                        SelectOddChecked = false;
                    }
                    if (_OpOnFiles)
                    {
                        if (_SelectAllChecked)
                            ataThumbFolder.SelectAll();
                        else
                            ataThumbFolder.ClearSelection();
                    }
                    else
                    {
                        if (_SelectAllChecked)
                            ataThumbPage.SelectAll();
                        else
                            ataThumbPage.ClearSelection();
                    }
                    DisableUpdate = false;
                    NotifyPropertyChanged("SelectAllChecked");
                }
            }
        }

        /// <summary>
        /// Copies the current page resolution into the editor, then selects thumbnails that match
        /// it by passing compare value true. The Diff variant passes false.
        /// </summary>
        public bool SelectSameResolutionChecked
        {
            get
            {
                return _SelectSameResolutionChecked;
            }
            set
            {
                if (value != _SelectSameResolutionChecked)
                {
                    _SelectSameResolutionChecked = value;
                    annoEdit.PageResolutionX = _PageResolutionX;
                    annoEdit.PageResolutionY = _PageResolutionY;
                    SelectThumbnailsBackground(annoEdit.ThumbResolutionCompare, true, _SelectSameResolutionChecked);
                    NotifyPropertyChanged("SelectSameResolutionChecked");
                }
            }
        }
        
        /// <summary>
        /// Same as SelectSameResolutionChecked but passes compare value false, selecting thumbnails
        /// whose resolution differs.
        /// </summary>
        public bool SelectDiffResolutionChecked
        {
            get
            {
                return _SelectDiffResolutionChecked;
            }
            set
            {
                if (value != _SelectDiffResolutionChecked)
                {
                    _SelectDiffResolutionChecked = value;
                    annoEdit.PageResolutionX = _PageResolutionX;
                    annoEdit.PageResolutionY = _PageResolutionY;
                    SelectThumbnailsBackground(annoEdit.ThumbResolutionCompare, false, _SelectDiffResolutionChecked);
                    NotifyPropertyChanged("SelectDiffResolutionChecked");
                }
            }
        }

        /// <summary>
        /// Same pattern for color depth: sets ColorBitsPerPixel on the editor, then selects
        /// matching thumbnails.
        /// </summary>
        public bool SelectSameColorChecked
        {
            get
            {
                return _SelectSameColorChecked;
            }
            set
            {
                if (value != _SelectSameColorChecked)
                {
                    _SelectSameColorChecked = value;
                    annoEdit.ColorBitsPerPixel = ColorBitsPerPixel;
                    SelectThumbnailsBackground(annoEdit.ThumbColorCompare, true, _SelectSameColorChecked);
                    NotifyPropertyChanged("SelectSameColorChecked");
                }
            }
        }        
        
        /// <summary>
        /// Color-depth variant that passes false, selecting thumbnails whose depth differs.
        /// </summary>
        public bool SelectDiffColorChecked
        {
            get
            {
                return _SelectDiffColorChecked;
            }
            set
            {
                if (value != _SelectDiffColorChecked)
                {
                    _SelectDiffColorChecked = value;
                    annoEdit.ColorBitsPerPixel = ColorBitsPerPixel;
                    SelectThumbnailsBackground(annoEdit.ThumbColorCompare, false, _SelectDiffColorChecked);
                    NotifyPropertyChanged("SelectDiffColorChecked");
                }
            }
        }

        /// <summary>
        /// Clears the strip selection and resets every toggle through its backing field, so no
        /// setter runs and no reselection happens. SelectAllChecked is reset without a change
        /// notification.
        /// </summary>
        public void ClearSelectButtons()
        {
            if (_OpOnPages)
                ataThumbPage.SelectedItems.Clear();
            else
                ataThumbFolder.SelectedItems.Clear();
            SelectedPages = null;
            _SelectAllChecked = false;
            _SelectEvenChecked = false;
            _SelectOddChecked = false;
            _SelectDiffColorChecked = false;
            _SelectSameColorChecked = false;
            _SelectDiffResolutionChecked = false;
            _SelectSameResolutionChecked = false;
            _SelectEvenChecked = false;
            _SelectOddChecked = false;
            NotifyPropertyChanged("SelectDiffColorChecked");
            NotifyPropertyChanged("SelectSameColorChecked");
            NotifyPropertyChanged("SelectDiffResolutionChecked");
            NotifyPropertyChanged("SelectSameResolutionChecked");
            NotifyPropertyChanged("SelectEvenChecked");
            NotifyPropertyChanged("SelectOddChecked");
        }

        /// <summary>
        /// Selects the thumbnails matching the comparison while showing a wait cursor,
        /// and stores the selected pages
        /// </summary>
        private bool SelectThumbnailsBackground(Func<FileFramePair, bool> ThumbCompare, 
            bool CompareValue, bool SelectValue, Func<string, bool[]> MultiPageCompare = null)
        {
            bool ret = false;
            // When not all features are enabled, FreeFeature is called and false is returned
            // without selecting anything.
            if (!EnableAllFeatures)
            {
                FreeFeature("Auto-Select");
                return ret;
            }
            try
            {
                using (new WaitCursor())
                {
                    // SelectedPages is cleared first, so an exception during selection leaves it
                    // null and the method returns false.
                    SelectedPages = null;
                    StatusMessage = "Please Wait... Selecting Pages";
                    ProcessProgress = 0;

                    if (_OpOnFiles)
                        SelectedPages = annoEdit.SelectThumbnailsFunc(ataThumbFolder, ThumbCompare, CompareValue, true, SelectValue, MultiPageCompare);
                    else
                        SelectedPages = annoEdit.SelectThumbnailsFunc(ataThumbPage, ThumbCompare, CompareValue,
                            false, SelectValue, MultiPageCompare);
                    StatusMessage = annoEdit.StatusMessage;
                }
                ret = true;
            }
            catch
            {
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Each get builds a new command object. It is enabled only when a file or page is
        /// selected, and inverts the selection of the strip chosen by _OpOnFiles.
        /// </summary>
        public ICommand InvertSelectionCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => FileOrPageSelected(),
                    ExecuteDelegate = x =>
                    {
                        DisableUpdate = true;
                        if (_OpOnFiles)
                            ThumbnailEdit.SelectInvert(ataThumbFolder);
                        else
                            ThumbnailEdit.SelectInvert(ataThumbPage);
                        DisableUpdate = false;
                    },
                };
            }
        }

        /// <summary>
        /// Sets false and then true so the setter's change check passes even when Select All was
        /// already checked, forcing a fresh select-all.
        /// </summary>
        public void SelectAllCommand(object target, ExecutedRoutedEventArgs e)
        {
            SelectAllChecked = false;
            SelectAllChecked = true;
        }
        #endregion
        #region Scan
        /// <summary>
        /// Keeps an existing TWAIN helper or creates one on imgEdit, and registers the three
        /// callbacks again on every call.
        /// </summary>
        private void InitializeTwain()
        {
            if (_twain == null)
                _twain = new TWAINScan(imgEdit);
            _twain.Initialize(Twain_AcquireFinished, Twain_ImageAcquired, Twain_AcquireCanceled);
        }

        /// <summary>
        /// Closes the scan thread and drops the helper. Errors are swallowed; a throw from
        /// ScanCloseThread skips the nulling.
        /// </summary>
        public void ScanClose()
        {
            try
            {
                if (_twain != null)
                    _twain.ScanCloseThread();
                _twain = null;
            }
            catch { }
        }

        private void Twain_AcquireCanceled(object sender, EventArgs e)
        {
            // A cancelled scan clears the background-processing state and releases the helper.
            StatusMessage = "Scan Cancelled";
            _fileBeingProcessed = string.Empty;
            _ProcessingInBackground = false;
            ScanClose();
        }

        /// <summary>
        /// A scan into another file switches the display to that file. A rescan of the displayed
        /// file refreshes only the page, and any other scan into it reloads the whole file. The
        /// helper is then closed, so the next scan command creates a new one.
        /// </summary>
        private void Twain_AcquireFinished(object sender, EventArgs e)
        {
            if (_twain.ScanFilePath != _DisplayFile)
            {
                DisplayFile = _twain.ScanFilePath;
            }
            else if (_twain.Rescanning)
            {
                RefreshPage();
            }
            else
            {
                RefreshFile();
            }
            ScanClose();
        }

        /// <summary>
        /// Each acquired image is shown in the viewer as it arrives; errors go to HandleErr with
        /// false.
        /// </summary>
        private void Twain_ImageAcquired(object sender, EventArgs e)
        {
            try
            {
                ataViewer.Image = _twain.LastImage;
            }
            catch (Exception ex)
            {
                HandleErr(ex, false);
            }
        }

        /// <summary>
        /// The target path comes from a save dialog offering PDF or TIFF that starts in the
        /// displayed folder.
        /// </summary>
        public ICommand ScanNewCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => !ProcessingInBackground && !_scanning,
                    ExecuteDelegate = x =>
                    {
                        InitializeTwain();
                        _twain.ScanFile(Dialogs.SaveDialog(_DisplayFolder,
                            "PDF files|*.pdf|TIFF files|*.tif",
                            "*.pdf"));
                    },
                };
            }
        }
        
        /// <summary>
        /// Scans pages into the displayed file at the current page number.
        /// </summary>
        public ICommand ScanInsertCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => !string.IsNullOrEmpty(_DisplayFile) &&
                        !ProcessingInBackground && !_scanning && FileOrPageSelected(),
                    ExecuteDelegate = x =>
                    {
                        InitializeTwain();
                        _twain.ScanInsert(_DisplayFile, _PageNumber);
                    },
                };
            }
        }

        /// <summary>
        /// Passing the page count plus one puts the scan after the last page. Example: position 6
        /// for a 5-page file.
        /// </summary>
        public ICommand ScanAppendCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => !string.IsNullOrEmpty(_DisplayFile) &&
                        !ProcessingInBackground && !_scanning && FileOrPageSelected(),
                    ExecuteDelegate = x =>
                    {
                        InitializeTwain();
                        _twain.ScanInsert(_DisplayFile, _PageCount + 1);
                    },
                };
            }
        }

        /// <summary>
        /// Only picks a scanner source, then closes and drops the helper at once instead of waiting
        /// for a completion callback.
        /// </summary>
        public ICommand ScanSelectCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => !string.IsNullOrEmpty(_DisplayFolder) &&
                        !ProcessingInBackground && !_scanning,
                    ExecuteDelegate = x =>
                    {
                        InitializeTwain();
                        _twain.ScanSelect();
                        _twain.ScanClose();
                        _twain.ScanCloseThread();
                        _twain = null;
                    },
                };
            }
        }

        /// <summary>
        /// Rescans the current page of the displayed file. On completion, Twain_AcquireFinished
        /// takes its Rescanning branch when the scan path matches the displayed file.
        /// </summary>
        public ICommand RescanCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => FileOrPageSelected() && !ProcessingInBackground,
                    ExecuteDelegate = x =>
                    {
                        InitializeTwain();
                        _twain.ReScan(_DisplayFile, _PageNumber);
                    },
                };
            }
        }
        #endregion
        #region OCR
       
        /// <summary>
        /// Leaving OCR click mode closes the editor's PDF, which OpenPage reads page text from in
        /// this mode. No change notification is raised.
        /// </summary>
        public bool OCRClickMode
        {
            get
            {
                return _OCRClickMode;
            }
            set
            {
                if (value != _OCRClickMode)
                {
                    _OCRClickMode = value;
                    if (!_OCRClickMode)
                        annoEdit.ClosePDF();
                }
            }
        }
        #endregion
    }
}
