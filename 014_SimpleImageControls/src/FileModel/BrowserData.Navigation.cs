/*
 * Tracks which folder, file and page the browser shows, and keeps the folder and page thumbnail
 * strips, folder history and saved favorites in step with them. Setting DisplayFolder records
 * history, reloads the file list and points the folder thumbnails at the new folder. Setting
 * DisplayFile prompts to save the old file, opens the new one and selects its folder thumbnail.
 * Setting PageNumber opens that page and selects its page thumbnail. The shared flags
 * DisableUpdate and FolderLoading stop these setters from re-entering each other while a selection
 * change is in progress. OpOnPages and OpOnFiles are kept opposite, and they decide whether
 * commands act on pages or on files.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Atalasoft.Annotate;
using Atalasoft.Annotate.Wpf;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.WinControls;
using Atalasoft.Imaging.Wpf;
using Simple.FileFunctions;
using Simple.ImageEdit;
using Simple.ImageControls.Properties;
using System.Collections.Specialized;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Diagnostics;
using Simple.ControlLibrary;
using Atalasoft.PdfDoc;
using static Simple.FileFunctions.FileTypes;

namespace Simple.ImageControls.FileModel
{
    public partial class BrowserData : INotifyPropertyChanged
    {
        /// <summary>
        /// The setter raises the notification on every assignment, even when the value is
        /// unchanged.
        /// </summary>
        public bool NativePDFPage
        {
            get { return _NativePDFPage; }
            set
            {
                _NativePDFPage = value;
                NotifyPropertyChanged("NativePDFPage");
            }
        }

        /// <summary>
        /// Before the new path is stored, any file at the previous path is deleted through
        /// Files.Delete, so assigning a new path removes the old temporary file from disk.
        /// </summary>
        public string TempFile
        {
            get { return _tempFile; }
            set
            {
                if (File.Exists(_tempFile)) Files.Delete(_tempFile, true, false, 2000);
                _tempFile = value;
            }
        }

        /// <summary>
        /// True for both PDF kinds, pdf and pdfx.
        /// </summary>
        private bool PdfDisplayed() { return (_DisplayFileType == DocFileTypes.pdf) || (_DisplayFileType == DocFileTypes.pdfx); }


        /// <summary>
        /// Raises a notification only when the number actually changes.
        /// </summary>
        public int FileNumber
        {
            get { return _FileNumber; }
            set
            {
                if (_FileNumber != value)
                {
                    _FileNumber = value;
                    NotifyPropertyChanged("FileNumber");
                }
            }
        }

        /// <summary>
        /// OpOnPages and OpOnFiles are kept as opposites. Each setter returns early when the value
        /// is unchanged, so the two cannot recurse into each other endlessly.
        /// </summary>
        public bool OpOnPages
        {
            get { return _OpOnPages; }
            set
            {
                if (value != _OpOnPages)
                {
                    _OpOnPages = value;
                    NotifyPropertyChanged("OpOnPages");
                    // Example: OpOnPages goes false to true while _OpOnFiles is true. OpOnFiles is
                    // then set to false, and its setter finds _OpOnPages already true, so it does
                    // not call back here.
                    if (_OpOnFiles == value)
                        OpOnFiles = !value;
                    // The thumbnail strip that operations will target is shaded LightSteelBlue and
                    // the other is shaded white. This is the only place the colours are set, so
                    // switching through OpOnFiles recolours only when it flips this property.
                    if (_OpOnPages)
                    {
                        ataThumbPage.BackColor = System.Drawing.Color.LightSteelBlue;
                        ataThumbFolder.BackColor = System.Drawing.Color.White;
                    }
                    else
                    {
                        ataThumbPage.BackColor = System.Drawing.Color.White;
                        ataThumbFolder.BackColor = System.Drawing.Color.LightSteelBlue;
                    }
                }
            }
        }

        /// <summary>
        /// The mirror of OpOnPages: it flips OpOnPages when both flags would end up equal, and that
        /// setter updates the strip colours.
        /// </summary>
        public bool OpOnFiles
        {
            get { return _OpOnFiles; }
            set
            {
                if (value != _OpOnFiles)
                {
                    _OpOnFiles = value;
                    if (_OpOnPages == value)
                        OpOnPages = !value;
                    NotifyPropertyChanged("OpOnFiles");
                }
            }
        }

        /// <summary>
        /// InvalidateRequerySuggested makes WPF re-run CanExecute on commands, so commands that
        /// depend on an unsaved page order refresh their enabled state.
        /// </summary>
        public bool PageOrderChanged
        {
            get { return _PageOrderChanged; }
            set
            {
                if (value != _PageOrderChanged)
                {
                    _PageOrderChanged = value;
                    CommandManager.InvalidateRequerySuggested();
                    NotifyPropertyChanged("PageOrderChanged");
                }
            }
        }

        /// <summary>
        /// Pages are 1-based and thumbnails are 0-based, so page value sits at thumbnail index
        /// value - 1. A request is ignored unless it is a new page within 1..PageCount, updates are
        /// enabled, and a file is displayed.
        /// </summary>
        public int PageNumber
        {
            get { return _PageNumber; }
            set
            {
                try
                {
                    if ((_PageNumber != value) && !DisableUpdate && (PageCount >= value) && (value > 0) && !String.IsNullOrEmpty(_DisplayFile))
                    {
                        // DisableUpdate stays set while the page opens so that selecting a page
                        // thumbnail below cannot re-enter this setter; it is cleared on success
                        // and on an error.
                        DisableUpdate = true;
                        // The current page is saved before OpenPage replaces it in the viewer.
                        Save(false, false);
                        using (new WaitCursor())
                        {
                            OpenPage(_DisplayFile, value);
                            if (ataThumbPage.Items.Count > 0)
                            {
                                bool alreadySelected = false;
                                // Selection is synced only when the target thumbnail is unselected
                                // and at most one thumbnail is selected, so a multi-page selection
                                // is left intact. Example: page 3 is requested while the thumbnail
                                // at index 0 is selected; index 0 is deselected and index 2 is
                                // selected.
                                if (!ataThumbPage.Items[value - 1].Selected && (ataThumbPage.SelectedItems.Count <= 1))
                                {
                                    if (ataThumbPage.SelectedItems.Count == 1)
                                    {
                                        if (ataThumbPage.SelectedItems[0].FrameIndex != value - 1)
                                            ataThumbPage.SelectedItems[0].Selected = false;
                                        else
                                            alreadySelected = true;
                                    }
                                    if (!alreadySelected)
                                        ataThumbPage.Items[value - 1].Selected = true;
                                }
                                // The strip scrolls to the page even when a multi-selection kept
                                // the selection unchanged.
                                ataThumbPage.ScrollTo(ataThumbPage.Items[value - 1]);
                            }
                            DisableUpdate = false;
                        }
                        // Listeners get _PageNumber, the backing field, not the requested value.
                        if (PageChanged != null)
                            PageChanged(_PageNumber);
                        NotifyPropertyChanged("PageNumber");
                    }
                }
                catch (Exception ex) { DisableUpdate = false; HandleErr(ex); PageNumber = _PageNumber; }
            }
        }

        /// <summary>
        /// Raises a notification only when the count changes.
        /// </summary>
        public int PageCount
        {
            get { return _PageCount; }
            set
            {
                try
                {
                    if (_PageCount != value)
                    {
                        _PageCount = value;
                        NotifyPropertyChanged("PageCount");
                    }
                }
                catch { PageCount = _PageCount; }
            }
        }

        /// <summary>
        /// Reloads annotations for the current page (0-based index _PageNumber - 1) and redraws
        /// that page's thumbnail from the viewer image. If the page number exceeds the thumbnail
        /// count, it goes back to page 1 through the PageNumber setter. Example: with 5 thumbnails
        /// and page 7, it sets PageNumber = 1. Any exception is swallowed.
        /// </summary>
        private void UpdateCurrentThumb()
        {
            try
            {
                if (ataThumbPage.Items.Count > 0)
                {
                    if (ataThumbPage.Items.Count >= _PageNumber)
                    {
                        ataAnno.Open(_DisplayFile, _PageNumber - 1);
                        // The thumbnail is refreshed from ataViewer.Image, so it reflects edits
                        // that are not yet saved.
                        ataThumbPage.Items.Update(ataThumbPage.Items[_PageNumber - 1], ataViewer.Image);
                    }
                    else
                        PageNumber = 1;

                }
                else
                {
                    // With no page thumbnails loaded, only the annotations are reopened.
                    ataAnno.Open(_DisplayFile, _PageNumber - 1);
                }
            }
            catch { }

        }

        /// <summary>
        /// Each read builds a new command object. It is disabled while background processing runs,
        /// and when run it refreshes the open file and then the folder view.
        /// </summary>
        public ICommand RefreshCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => !ProcessingInBackground,
                    ExecuteDelegate = x =>
                    {
                        RefreshFile();
                        RefreshFolder();
                    }
                };
            }
        }

        /// <summary>
        /// Steps one entry back in FolderHistory. The DisplayFolder setter then finds
        /// history[HistPos] equal to the new folder and adds nothing. Example: history [A,B,C] with
        /// HistPos 2 becomes HistPos 1 showing B, and the history stays [A,B,C].
        /// </summary>
        public void BackCommand(object target, ExecutedRoutedEventArgs e)
        {
            try
            {
                if (HistPos > 0)
                {
                    HistPos--;
                    DisplayFolder = FolderHistory.ElementAt(HistPos);
                }
            }
            catch (Exception ex) { HandleErr(ex, false); }
        }

        /// <summary>
        /// Steps one entry forward. As with Back, the DisplayFolder setter sees the entry at
        /// HistPos already matches and does not append.
        /// </summary>
        public void ForwardCommand(object target, ExecutedRoutedEventArgs e)
        {
            try
            {
                if (HistPos < FolderHistory.Count - 1)
                {
                    HistPos++;
                    DisplayFolder = FolderHistory.ElementAt(HistPos);
                }
            }
            catch (Exception ex) { HandleErr(ex, false); }
        }

        /// <summary>
        /// Back is enabled only when there is an earlier entry to return to.
        /// </summary>
        public void BackCommandEnabled(object target, CanExecuteRoutedEventArgs e)
        {
            if ((HistPos > 0) && (FolderHistory.Count > 0))
                e.CanExecute = true;
            else
                e.CanExecute = false;
        }

        /// <summary>
        /// Forward is enabled only when an entry exists after HistPos.
        /// </summary>
        public void ForwardCommandEnabled(object target, CanExecuteRoutedEventArgs e)
        {
            if (HistPos < FolderHistory.Count - 1)
                e.CanExecute = true;
            else
                e.CanExecute = false;
        }

        /// <summary>
        /// Adds the displayed folder to the favorites. The collection is created on first use, and
        /// a folder already present is not added twice.
        /// </summary>
        public ICommand AddToFavoritesCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        if (FolderFavorites == null)
                            FolderFavorites = new ObservableCollection<string>() { _DisplayFolder };
                        else if (!FolderFavorites.Contains(_DisplayFolder))
                            FolderFavorites.Add(_DisplayFolder);
                    }
                };
            }
        }

        /// <summary>
        /// Removes the displayed folder only if it is present; a null collection is left alone.
        /// </summary>
        public ICommand RemoveFavoritesCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        if ((FolderFavorites != null) && FolderFavorites.Contains(_DisplayFolder))
                        {
                            FolderFavorites.Remove(_DisplayFolder);
                        }
                    }
                };
            }
        }

        /// <summary>
        /// Clears the search term and status text, then reloads the folder view without a search
        /// term.
        /// </summary>
        public ICommand ClearSearchCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        SearchTerm = "";
                        StatusMessage = "";
                        RefreshFolder();
                    }
                };
            }
        }


        /// <summary>
        /// Same pattern as the folder favorites, applied to the current search term, with
        /// duplicates skipped.
        /// </summary>
        public ICommand AddToSearchFavoritesCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        if (SearchFavorites == null)
                            SearchFavorites = new ObservableCollection<string>() { _SearchTerm };
                        else if (!SearchFavorites.Contains(_SearchTerm))
                            SearchFavorites.Add(_SearchTerm);
                    }
                };
            }
        }

        /// <summary>
        /// Removes the current search term from the search favorites if it is present.
        /// </summary>
        public ICommand RemoveSearchFavoritesCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        if ((SearchFavorites != null) && SearchFavorites.Contains(_SearchTerm))
                        {
                            SearchFavorites.Remove(_SearchTerm);
                        }
                    }
                };
            }
        }

        /// <summary>
        /// Writes the favorites and view settings into the application settings. Each of the three
        /// blocks has its own try, so a failure in one does not skip the others. A null or empty
        /// list leaves its stored setting as it was.
        /// </summary>
        public void SaveFavorites()
        {
            try
            {
                if ((FolderFavorites != null) && (FolderFavorites.Count > 0))
                {
                    if (Properties.Settings.Default.Favorites == null)
                        Properties.Settings.Default.Favorites = new StringCollection();
                    // The stored list is cleared and rebuilt, so it matches the in-memory order
                    // exactly.
                    Properties.Settings.Default.Favorites.Clear();
                    foreach (string fav in FolderFavorites)
                    {
                        Properties.Settings.Default.Favorites.Add(fav);
                    }
                }
            }
            catch (Exception ex) { HandleErr(ex, true, "Save Folder Favorites"); }

            try
            {
                if ((SearchFavorites != null) && (SearchFavorites.Count > 0))
                {
                    if (Properties.Settings.Default.Searches == null)
                        Properties.Settings.Default.Searches = new StringCollection();
                    Properties.Settings.Default.Searches.Clear();
                    foreach (string fav in SearchFavorites)
                    {
                        Properties.Settings.Default.Searches.Add(fav);
                    }
                }
            }
            catch (Exception ex) { HandleErr(ex, true, "Save Search Favorites"); }

            try
            {
                // Settings.Default.Save persists everything assigned above, including both lists.
                // It is called only here, so an exception earlier in this block leaves the list
                // changes unsaved.
                Properties.Settings.Default.ThumbSizeFolder = ThumbSizeFolder;
                Properties.Settings.Default.ThumbSizePage = ThumbSizePage;
                Properties.Settings.Default.Zoom = (float)ataViewer.Zoom;
                Properties.Settings.Default.ZoomMode = (int)ataViewer.AutoZoom;
                Properties.Settings.Default.AnnotationLineColor = GetDrawingColor(LineColor);
                Properties.Settings.Default.AnnotationFillColor = GetDrawingColor(FillColor);
                Properties.Settings.Default.AnnotationFontSize = FontSize;
                Properties.Settings.Default.Save();
            }
            catch (Exception ex) { HandleErr(ex, true, "Save View Settings"); }
        }

        /// <summary>
        /// Appends the stored folder and search favorites to the existing collections without
        /// checking for duplicates, so each call adds them again. A null collection throws inside
        /// the loop, and HandleErr reports it under the block's label.
        /// </summary>
        public void LoadFavorites()
        {
            try
            {
                if ((Properties.Settings.Default.Favorites != null))
                {
                    foreach (string fav in Properties.Settings.Default.Favorites)
                    {
                        FolderFavorites.Add(fav);
                    }
                }
            }
            catch (Exception ex) { HandleErr(ex, true, "Load Folder Favorites"); }

            try
            {
                if ((Properties.Settings.Default.Searches != null))
                {
                    foreach (string fav in Properties.Settings.Default.Searches)
                    {
                        SearchFavorites.Add(fav);
                    }
                }
            }
            catch (Exception ex) { HandleErr(ex, true, "Load Search Favorites"); }

            try
            {
                ThumbSizeFolder = Properties.Settings.Default.ThumbSizeFolder;
                ThumbSizePage = Properties.Settings.Default.ThumbSizePage;
                // The auto-zoom mode is restored first. A fixed zoom is applied only when the mode
                // is None and a positive zoom was stored, so a stored 0 keeps the viewer's current
                // zoom.
                ataViewer.AutoZoom = (Atalasoft.Imaging.Wpf.AutoZoomMode)Properties.Settings.Default.ZoomMode;
                if ((ataViewer.AutoZoom == Atalasoft.Imaging.Wpf.AutoZoomMode.None) && (Properties.Settings.Default.Zoom > 0))
                    ataViewer.Zoom = Properties.Settings.Default.Zoom;
                // The backing field is synced directly and then announced, so PageZoom's setter
                // and its side effects do not run.
                _PageZoom = ataViewer.Zoom;
                NotifyPropertyChanged("PageZoom");
            }
            catch (Exception ex) { HandleErr(ex, true, "Load View Settings"); }
        }

        public ObservableCollection<string> CurrentFileList { get; set; }
        public ObservableCollection<string> FolderHistory { get; set; }
        public ObservableCollection<string> FolderFavorites { get; set; }
        public ObservableCollection<string> SearchFavorites { get; set; }


        /// <summary>
        /// The getter returns the backing field without further work.
        /// </summary>
        public string DisplayFolder
        {
            get
            {
                return _DisplayFolder;
            }
            // A new folder value is applied only when it differs from the current one (ignoring
            // case), updates are enabled, and Folders.IsFolderAccessible accepts it. The earlier
            // steps only re-sync or clear the folder thumbnail strip.
            set
            {
                try
                {
                    // FolderLoading is set for the whole body and cleared in the finally block.
                    // Nested assignments return here at once, and the DisplayFile setter skips
                    // clearing the file while it is set.
                    if (FolderLoading) return;
                    using (new WaitCursor())
                    {
                        FolderLoading = true;

                        // This is the first recorded instance of the the Advanced PDF handler failing after some use,
                        //  but if it happens again, add here
                        try { ((AdvancedPdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(AdvancedPdfDecoder))).Reset(); }
                        catch { }

                        // Assigning an empty string while a folder is shown clears the folder
                        // thumbnails, the file list and the stored folder.
                        if ((value == String.Empty) && (!String.IsNullOrEmpty(_DisplayFolder)) && !DisableUpdate)
                        {
                            if (ataThumbFolder != null)
                            {
                                ataThumbFolder.Items.Clear();
                                SetImageFolder(String.Empty);
                            }
                            if (CurrentFileList != null)
                                CurrentFileList.Clear();
                            _DisplayFolder = String.Empty;
                        }
                        // A hidden folder strip is emptied so it does not load thumbnails out of
                        // sight. A visible strip is pointed back at the current folder if its
                        // ImageFolder differs, for example after it was emptied while hidden.
                        if (!Controls.IsControlVisibleToUser(ataThumbFolder))
                        {
                            if (ataThumbFolder.Items.Count > 0)
                            {
                                SetImageFolder(String.Empty);
                                ataThumbFolder.Items.Clear();
                            }
                        }
                        else
                            if ((ataThumbFolder != null) && (!String.IsNullOrEmpty(_DisplayFolder)))
                        {
                            try
                            {
                                // The comparison ignores case. If reading or lowering ImageFolder
                                // throws, the catch assigns the folder anyway.
                                if ((value.ToLower() == _DisplayFolder.ToLower()) && (ataThumbFolder.ImageFolder.ToLower() != _DisplayFolder.ToLower()))
                                    SetImageFolder(_DisplayFolder);
                            }
                            catch
                            {
                                SetImageFolder(_DisplayFolder);
                            }
                        }
                        // Calling ToLower on a null value throws, and the outer catch reports it
                        // through HandleErr.
                        if ((value.ToLower() != _DisplayFolder.ToLower()) && !DisableUpdate && Folders.IsFolderAccessible(value))
                        {
                            // The undo and redo files belong to the previous folder's edits, so
                            // they are deleted before switching.
                            if (File.Exists(_UndoFile))
                                Files.Delete(_UndoFile, true, false, 0);
                            if (File.Exists(_RedoFile))
                                Files.Delete(_RedoFile, true, false, 0);
                            SelectEvenChecked = false;
                            SelectOddChecked = false;
                            SelectAllChecked = false;
                            _DisplayFolder = value;

                            // A folder is appended only if it differs from the entry at HistPos,
                            // and HistPos then moves to the end. Later entries are kept. Example:
                            // [A,B,C] with HistPos 0, moving to D gives [A,B,C,D] with HistPos 3.
                            if (FolderHistory.Count > HistPos)
                            {
                                if (FolderHistory.ElementAt(HistPos) != _DisplayFolder)
                                {
                                    FolderHistory.Add(_DisplayFolder);
                                    HistPos = FolderHistory.Count() - 1;
                                }
                            }
                            else
                                FolderHistory.Add(_DisplayFolder);

                            // Thumbnails for the new folder load asynchronously so the UI thread
                            // is not blocked.
                            ataThumbFolder.Asynchronous = true;
                            if (FolderTree != null)
                                FolderTree.ExpandToFolder(_DisplayFolder);
                            // With auto-search on, text search off and a term present, the folder
                            // is searched instead of listed. Otherwise the file list is refreshed,
                            // and thumbnails load only if the strip is visible.
                            if (_SearchAuto && !_SearchText && !String.IsNullOrEmpty(SearchTerm))
                                SearchExecute();
                            else
                            {
                                RefreshFileList();
                                if (Controls.IsControlVisibleToUser(ataThumbFolder))
                                    SetImageFolder(_DisplayFolder);
                            }
                            // The notification is raised only when a new folder was actually
                            // applied.
                            NotifyPropertyChanged("DisplayFolder");
                        }
                    }
                }
                catch (Exception ex) { HandleErr(ex); }
                finally { FolderLoading = false; }
            }
        }
        /// <summary>
        /// Returns false instead of throwing when the thumbnail control rejects the path.
        /// </summary>
        public bool SetImageFolder(string folderPath)
        {
            try { ataThumbFolder.ImageFolder = folderPath; return true; }
            catch { return false; }
        }

        // In the 3.0 Client, to allow controlling of thumbnail view loading, a DisplayFile and DisplayFolder
        //  must be tracked seperately, since we do not want to be changing files every time the folder thumbs change/select
        public string DisplayFile
        {
            get { return _DisplayFile; }
            // An empty value closes the current file, clearing the PDF, viewer image, annotation
            // layers and page thumbnails, but only when a file is open and no folder load is
            // running. A relative name is joined to _DisplayFolder with a backslash.
            set
            {
                try
                {
                    if (String.IsNullOrEmpty(value))
                    {
                        if ((!String.IsNullOrEmpty(_DisplayFile)) && !FolderLoading)
                        {
                            _DisplayFile = "";
                            annoEdit.ClosePDF();
                            ataAnno.ImageViewer.Image = null;
                            ataAnno.Annotations.Layers.Clear();
                            ataThumbPage.Items.Clear();
                        }
                    }
                    else if (!DisableUpdate)
                    {
                        // Ensure the chars in this slash are exactly the same here as in SetImageFolder!
                        if (!Files.IsFullPath(value)) value = _DisplayFolder + "\\" + value;
                        // The file opens only if it exists, is not already displayed, and is not
                        // the file a background job is processing.
                        if (File.Exists(value) && (value != _DisplayFile) && (value != _fileBeingProcessed))
                        {
                            // In page mode all three page-selection checks reset. In file mode
                            // Select All is kept, since it applies to the folder's files.
                            if (_OpOnPages)
                            {
                                SelectEvenChecked = false;
                                SelectOddChecked = false;
                                SelectAllChecked = false;
                            }
                            else
                            {
                                SelectOddChecked = false;
                                SelectEvenChecked = false;
                            }

                            // SavePrompt runs before _DisplayFile is replaced, so pending edits
                            // are handled against the old file.
                            SavePrompt();

                            _DisplayFile = value;
                            // Status and progress are reset only when no background job owns them.
                            if (!ProcessingInBackground)
                            {
                                StatusMessage = "";
                                ProcessProgress = 0;
                            }

                            annoEdit.NewSearch = true;

                            // A newly chosen file always opens at page 1.
                            OpenImage(_DisplayFile, 1);

                            // The folder selection is kept if its first selected thumbnail is
                            // already this file. Otherwise SelectByFilename moves it, and only
                            // that path raises the DisplayFile notification.
                            Atalasoft.Imaging.WinControls.Thumbnail FolderThumbnail = null;
                            if (ataThumbFolder.SelectedItems.Count > 0)
                                FolderThumbnail = ataThumbFolder.SelectedItems[0];
                            if ((FolderThumbnail != null) && (FolderThumbnail.FilePath != _DisplayFile))
                                FolderThumbnail = null;
                            if (FolderThumbnail == null)
                            {
                                SelectByFilename(_DisplayFile);
                                NotifyPropertyChanged("DisplayFile");
                            }
                            // If no page thumbnail is selected, the thumbnail of the current page
                            // is selected.
                            if ((ataThumbPage.SelectedItems.Count == 0) && (ataThumbPage.Items.Count > 0))
                            {
                                ataThumbPage.Items[_PageNumber - 1].Selected = true;
                            }
                            CommandManager.InvalidateRequerySuggested();
                            // The change flags are reset so the newly opened file starts with no
                            // pending page-order or annotation changes.
                            _newSearch = true;
                            _PageOrderChanged = false;
                            _annotationChanged = false;
                            if (FileChanged != null)
                                FileChanged(_DisplayFile);
                            // Auto text search runs only for the pdf type, not pdfx.
                            if (_SearchAuto && _SearchText && (_DisplayFileType == DocFileTypes.pdf))
                                SearchExecute();
                        }
                    }
                }
                catch (Exception ex) { HandleErr(ex); }
            }
        }

        /// <summary>
        /// Optionally prompts to save, then empties the viewer, annotation layers and open PDF.
        /// Page thumbnails are cleared only when asked and when the strip is visible. Any exception
        /// is swallowed.
        /// </summary>
        private void ClearImage(bool Save = true, bool ClearThumbs = true)
        {
            try
            {
                if (Save) SavePrompt();
                if (ClearThumbs && Controls.IsControlVisibleToUser(ataThumbPage))
                {
                    ataThumbPage.Items.Clear();
                }
                ataViewer.Image = null;
                ataAnno.Annotations.Layers.Clear();
                ataViewer.InvalidateVisual();
                annoEdit.ClosePDF();
            }
            catch { }
        }

        /// <summary>
        /// The password is stored on annoEdit; this property only passes it through.
        /// </summary>
        public string PdfPassword
        {
            get { return annoEdit.PdfPassword; }
            set { annoEdit.PdfPassword = value; }
        }

        /// <summary>
        /// The checks run in order: scanning blocks processing; a stale background flag is cleared
        /// when no file is being processed; page mode with an image shown allows it; otherwise it
        /// falls back to FileOrPageSelected(1).
        /// </summary>
        public bool ProcessingEnabled()
        {
            if (_scanning) return false;
            if (String.IsNullOrEmpty(_fileBeingProcessed)) ProcessingInBackground = false;
            if (_ProcessingInBackground) return false;
            if (_OpOnPages && ImageDisplayed()) return true;
            return FileOrPageSelected(1);
        }

        public bool ImageDisplayed()
        {
            if ((ataViewer != null) && (ataViewer.Image != null))
                return true;
            return false;
        }

        /// <summary>
        /// A selection counts as drawn when its width plus height exceeds 20. Example: 15 by 4
        /// gives 19 and is not drawn; 15 by 6 gives 21 and is drawn.
        /// </summary>
        public bool SelectionDrawn()
        {
            if ((ataViewer == null) || (ataViewer.MouseTool == null)) return false;
            Rect bounds = ataViewer.MouseTool.Bounds;
            if (((bounds.Width + bounds.Height) > 20))
                return true;
            return false;
        }

        /// <summary>
        /// In file mode the displayed file's type is checked first, then the count of selected
        /// folder thumbnails; for minSelected 1 a displayed file alone is enough. In page mode the
        /// count of selected pages is checked before the type, so selected pages pass whatever the
        /// type. Example: file mode, minSelected 2, one selected thumbnail and a png displayed
        /// gives false.
        /// </summary>
        private bool FileOrPageSelected(int minSelected = 1, bool AllowAnyType = false)
        {
            if ((ataThumbFolder != null) && (ataThumbPage != null) && !ProcessingInBackground)
            {
                if (!_OpOnPages)
                {
                    if (!AllowAnyType && !FileTypes.IsInType(_DisplayFile, "jpg,jpe,gif,png,bmp,tif,ico,pdf"))
                        return false;
                    if (ataThumbFolder.SelectedItems.Count >= minSelected)
                        return true;
                    if ((minSelected == 1) && !String.IsNullOrEmpty(_DisplayFile))
                        return true;
                    return false;
                }
                else
                {
                    if (ataThumbPage.SelectedItems.Count >= minSelected)
                        return true;
                    if (!AllowAnyType && !FileTypes.IsInType(_DisplayFile, "jpg,jpe,gif,png,bmp,tif,ico,pdf"))
                        return false;
                    return !String.IsNullOrEmpty(_DisplayFile);
                }
            }
            return false;
        }

        /// <summary>
        /// Needs at least minSelected folder thumbnails selected. The type filter tests
        /// _DisplayFile, not the selected files.
        /// </summary>
        private bool FileSelected(int minSelected, bool AllowAnyType = false)
        {
            bool isSelected = false;
            if ((ataThumbFolder != null) && (ataThumbFolder.SelectedItems.Count >= minSelected))
            {
                if (!AllowAnyType && !FileTypes.IsInType(_DisplayFile, "jpg,jpe,gif,png,bmp,tif,ico,pdf"))
                    isSelected = false;
                else
                    isSelected = true;
            }
            return isSelected;
        }

        /// <summary>
        /// Linear search whose direction follows the last hit: from the front when _lastThumbIndex
        /// is in the first half, otherwise from the back. The loops do not stop at a match, so a
        /// forward scan returns the last match and a backward scan the first. The result, including
        /// -1, is cached in _lastThumbIndex. Example: 100 items with last hit 70 scans from 99
        /// down.
        /// </summary>
        private int ThumbIndex(string fileName)
        {
            int i = -1;
            if (_lastThumbIndex < ataThumbFolder.Items.Count / 2)
            {
                for (int thumbIndex = 0; thumbIndex < ataThumbFolder.Items.Count; thumbIndex++)
                    if (ataThumbFolder.Items[thumbIndex].FilePath == fileName)
                        i = thumbIndex;
            }
            else
            {
                for (int thumbIndex = ataThumbFolder.Items.Count - 1; thumbIndex >= 0; thumbIndex--)
                    if (ataThumbFolder.Items[thumbIndex].FilePath == fileName)
                        i = thumbIndex;
            }

            _lastThumbIndex = i;
            return i;
        }
        /// <summary>
        /// A multi-selection is left untouched. The fast path tries the cached index and its two
        /// neighbours, which covers stepping to the next or previous file. Otherwise it falls back
        /// to a full ThumbIndex search.
        /// </summary>
        public void SelectByFilename(string fileName)
        {
            if (ataThumbFolder.SelectedItems.Count > 1)
                return;
            bool isValidSelected = false;
            if ((ataThumbFolder.SelectedItems.Count == 1) && (ataThumbFolder.SelectedItems[0].FilePath == fileName))
                isValidSelected = true;
            if (_lastThumbIndex >= 0)
            {
                // A cached index beyond the item count is stale, for example after the folder
                // shrank, so it is reset to -1.
                if (_lastThumbIndex >= ataThumbFolder.Items.Count) _lastThumbIndex = -1;
                else if (ataThumbFolder.Items[_lastThumbIndex].FilePath == fileName)
                {
                    // Clearing first ensures that only the matching thumbnail ends up selected.
                    ataThumbFolder.SelectedItems.Clear();
                    ataThumbFolder.Items[_lastThumbIndex].Selected = true;
                    isValidSelected = true;
                }
                else if (_lastThumbIndex < ataThumbFolder.Items.Count - 1)
                {
                    if (ataThumbFolder.Items[_lastThumbIndex + 1].FilePath == fileName)
                    {
                        _lastThumbIndex++;
                        ataThumbFolder.SelectedItems.Clear();
                        ataThumbFolder.Items[_lastThumbIndex].Selected = true;
                        isValidSelected = true;
                    }
                    else if ((_lastThumbIndex > 0) && (ataThumbFolder.Items[_lastThumbIndex - 1].FilePath == fileName))
                    {
                        _lastThumbIndex--;
                        ataThumbFolder.SelectedItems.Clear();
                        ataThumbFolder.Items[_lastThumbIndex].Selected = true;
                        isValidSelected = true;
                    }
                }
            }

            // Fallback search when no fast-path match was found. DisableUpdate is raised around
            // the selection and then restored to its earlier value, not forced to false.
            if (ataThumbFolder.SelectedItems.Count <= 1 && !isValidSelected)
            {
                ataThumbFolder.SelectedItems.Clear();
                int thumbIndex = ThumbIndex(fileName);
                if (thumbIndex >= 0)
                {
                    Atalasoft.Imaging.WinControls.Thumbnail thumb = ataThumbFolder.Items[thumbIndex];
                    if (thumb.FilePath == fileName)
                    {
                        bool oldDisable = DisableUpdate;
                        DisableUpdate = true;
                        thumb.Selected = true;
                        DisableUpdate = oldDisable;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Every assignment writes the setting and saves settings to disk at once, even when the
        /// value is unchanged.
        /// </summary>
        public bool AutoFixPDF
        {
            get { return _AutoFixPDF; }
            set
            {
                _AutoFixPDF = value;
                Properties.Settings.Default.AutoFixPDF = _AutoFixPDF;
                Properties.Settings.Default.Save();
            }
        }

        /// <summary>
        /// A relative name resolves against the displayed folder. Process.Start opens the file with
        /// the application the system associates with its type, and a missing file does nothing.
        /// </summary>
        public void OpenImageInDefaultApp(String FilePath)
        {
            if (!Files.IsFullPath(FilePath))
                FilePath = _DisplayFolder + "\\" + FilePath;
            if (File.Exists(FilePath))
            {
                try
                {
                    Process.Start(FilePath);
                }
                catch (Exception ex) { HandleErr(ex, false); }
            }
        }
        /// <summary>
        /// Starts another instance of this executable and passes a quoted folder as its argument.
        /// For a full path this is the folder Files.GetFileFolder returns for it; otherwise it is
        /// the displayed folder.
        /// </summary>
        public void OpenNewWindow(String StartFolder)
        {
            string arguments = StartFolder;
            string exePath = '"' + ApplicationInfo.EXEPath + '"';
            if (Files.IsFullPath(arguments)) arguments = '"' + Files.GetFileFolder(arguments) + '"';
            else arguments = '"' + _DisplayFolder + '"';
            try { Process.Start(exePath, arguments); } catch (Exception ex) { HandleErr(ex, false); }

        }

        /// <summary>
        /// DebuggerHidden keeps the debugger from stepping into or breaking in this method. The
        /// frame count comes from the registered decoders. Any failure sets PageCount to 1 and
        /// returns false, so callers can tell a real count from the fallback.
        /// </summary>
        [DebuggerHidden]
        private bool SetPageCount()
        {
            try
            {
                PageCount = RegisteredDecoders.GetImageInfo(_DisplayFile).FrameCount;
                return true;
            }
            catch
            {
                PageCount = 1;
                return false;
            }
        }
    }
}
