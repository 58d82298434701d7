/*
 * Shows a folder's files as thumbnails bound to a shared BrowserData model, and turns the view's
 * selection, mouse, drag and keyboard events into model updates and commands. SetDataObject must
 * run before any event arrives, because every handler uses bd directly. Dragging out starts in
 * MouseMove once the pointer has moved far enough from where MouseDown recorded it. A drop only
 * stores its payload in fileList or thumbList and opens the copy/move menu. The chosen menu item
 * then calls ExecuteDragDrop, which uses the hoverFile recorded during DragOver to choose between
 * appending to a multipage file and copying into the displayed folder.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Input;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.WinControls;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.Codec.Pdf;
using Simple.FileFunctions;
using System.Diagnostics;
using System.IO;

namespace Simple.ImageControls
{
    /// <summary>
    /// Interaction logic for Thumbnails.xaml
    /// </summary>
    public partial class Thumbnails : UserControl
    {
        /// <summary>
        /// Shared model assigned in SetDataObject; every handler reads or writes state through it.
        /// </summary>
        FileModel.BrowserData bd;
        /// <summary>
        /// Path of the multipage file under the pointer during DragOver, or empty when a drop
        /// should copy into the folder; ExecuteDragDrop reads it after the context menu closes.
        /// </summary>
        string hoverFile = string.Empty;
        /// <summary>
        /// File paths from the last drop that carried file-drop data; when set, ExecuteDragDrop
        /// hands them to the model and ignores thumbList.
        /// </summary>
        string[] fileList;
        /// <summary>
        /// Thumbnail drag payload from the last drop that carried no file list.
        /// </summary>
        Atalasoft.Imaging.WinControls.ThumbnailDragDropOperation thumbList;
        /// <summary>
        /// Pointer position at the last mouse press, which MouseMove compares against to measure
        /// drag distance.
        /// </summary>
        System.Drawing.Point _StartPos;
        /// <summary>
        /// Set by a right-button press or once a drag starts, which stops MouseMove from starting
        /// another drag until the next non-right press clears it.
        /// </summary>
        bool _IsDrag = false;

        public Thumbnails()
        {
            // Exceptions from either step are swallowed, so construction never throws.
            try
            {
                this.InitializeComponent();
                RegisterPdfDecoder();
            }
            catch { }
        }
        /// <summary>
        /// The registration is process-wide through RegisteredDecoders: if looking up an existing
        /// AdvancedPdfDecoder throws, a new one is created and added to the global decoder list.
        /// </summary>
        private void RegisterPdfDecoder()
        {
            Simple.ImageEdit.AdvancedPdfDecoder decPDF;
            try
            {
                // The cast result is not used afterwards; only whether the lookup throws decides
                // whether a decoder is added.
                decPDF = (Simple.ImageEdit.AdvancedPdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(Simple.ImageEdit.AdvancedPdfDecoder));
            }
            catch
            {
                decPDF = new Simple.ImageEdit.AdvancedPdfDecoder();
                RegisteredDecoders.Decoders.Add(decPDF);
            }
        }

        /// <summary>
        /// Gives the model a reference to this thumbnail view, binds both the control and its copy
        /// context menu to the model, and copies the model's extension filter to the view.
        /// </summary>
        public void SetDataObject(FileModel.BrowserData fm)
        {
            bd = fm;
            bd.ataThumbFolder = CurrentThumbnails;
            DataContext = bd;
            FileCopyContext.DataContext = bd;
            CurrentThumbnails.ExtensionFilter = bd.ExtensionFilter;

            // PreLoadFolder chooses between loading every thumbnail at once and loading them on
            // demand.
            if (bd.PreLoadFolder)
            {
                CurrentThumbnails.LoadMethod = ThumbLoadMethod.LoadImmediate;
            }
            else
            {
                CurrentThumbnails.LoadMethod = ThumbLoadMethod.OnDemand;
            }
        }

        /// <summary>
        /// Smart select the most recent file.
        /// </summary>
        private void CurrentThumbnails_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (CurrentThumbnails.FocusedItem != null)
                {
                    if (CurrentThumbnails.SelectedItems.Count > 0)
                    {
                        // FileNumber changes only when the first selected item is also the focused
                        // one; DisableUpdate is raised around the assignment and lowered straight
                        // after, so its effect is whatever the model does with that flag.
                        if (CurrentThumbnails.SelectedItems[0] == CurrentThumbnails.FocusedItem)
                        {
                            {
                                bd.DisableUpdate = true;
                                // SelectedIndices is zero-based: selecting items 3 and 5 with
                                // focus on item 3 sets FileNumber to 3.
                                bd.FileNumber = CurrentThumbnails.SelectedIndices[0];
                                bd.DisableUpdate = false;
                            }
                        }
                        // DisplayFile follows the first selected item even when focus is
                        // elsewhere, and is reassigned only when it actually differs.
                        if (bd.DisplayFile != CurrentThumbnails.SelectedItems[0].FilePath)
                        {
                            {
                                bd.DisplayFile = CurrentThumbnails.SelectedItems[0].FilePath;
                            }
                        }
                    }
                }
                // With two or more items selected, page operations are switched off and the status
                // shows the count, e.g. "3 files selected".
                if (CurrentThumbnails.SelectedItems.Count > 1)
                {
                    bd.OpOnPages = false;
                    bd.StatusMessage = CurrentThumbnails.SelectedItems.Count.ToString() + " files selected";
                }
                else
                {
                    // The status is cleared only when it holds the multi-selection message, so
                    // other messages survive a return to a single selection.
                    if (!string.IsNullOrEmpty(bd.StatusMessage))
                    {
                        if (bd.StatusMessage.Contains("files selected"))
                        {
                            bd.StatusMessage = "";
                        }
                    }
                    if (CurrentThumbnails.SelectedItems.Count == 1)
                    {
                        // Keeps a single selected item scrolled into view.
                        CurrentThumbnails.ScrollTo(CurrentThumbnails.SelectedItems[0]);
                    }
                }
            }
            catch { }
        }

        private void CurrentThumbnails_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // A right press sets _IsDrag, so that press can never start a drag; any other button
            // clears it.
            _StartPos = e.Location;
            if (e.Button == System.Windows.Forms.MouseButtons.Right)
            {
                _IsDrag = true;
            }
            else
            {
                _IsDrag = false;
            }
        }

        private void CurrentThumbnails_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // A right-button release opens the context menu in its normal, non-drop layout.
            if (e.Button == System.Windows.Forms.MouseButtons.Right)
            {
                ShowFileCopyContext(false);
            }
        }

        private void CurrentThumbnails_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (e.Button == System.Windows.Forms.MouseButtons.Left)
            {
                if (!_IsDrag)
                {
                    // Moves whose X plus Y is 30 or less are ignored, e.g. (10, 15) sums to 25 and
                    // is skipped.
                    if ((e.Location.X + e.Location.Y) > 30)
                    {
                        System.Drawing.Point temp = e.Location;
                        // The threshold is three times the system minimum drag distance on either
                        // axis; with a 4-pixel system minimum, a move of more than 12 pixels
                        // horizontally or vertically starts the drag.
                        if ((Math.Abs(temp.X - _StartPos.X) > System.Windows.SystemParameters.MinimumHorizontalDragDistance * 3) || (Math.Abs(temp.Y - _StartPos.Y) > System.Windows.SystemParameters.MinimumVerticalDragDistance * 3))
                        {
                            StartDrag(e);
                        }
                    }
                }
            }
        }

        private void StartDrag(System.Windows.Forms.MouseEventArgs e)
        {
            try
            {
                // A drag starts only when at least one file is selected; it offers the files as
                // FileDrop data with Move as the only allowed effect.
                if (Simple.ImageEdit.ThumbnailEdit.GetSelectedFiles(CurrentThumbnails).Count() > 0)
                {
                    // Set before DoDragDrop so further MouseMove events during the same press do
                    // not start a second drag.
                    _IsDrag = true;
                    System.Windows.IDataObject dropObject = new System.Windows.DataObject(System.Windows.DataFormats.FileDrop.ToString(), Simple.ImageEdit.ThumbnailEdit.GetSelectedFiles(CurrentThumbnails));
                    CurrentThumbnails.DoDragDrop(dropObject, System.Windows.Forms.DragDropEffects.Move);
                }
            }
            catch { }
        }

        private void CurrentThumbnails_DragEnter(object sender, System.Windows.Forms.DragEventArgs e)
        {
            try
            {
                // File drops, plain strings and thumbnail drag operations are accepted with a Move
                // effect; anything else gets None.
                if (e.Data.GetDataPresent(System.Windows.DataFormats.FileDrop) == false && e.Data.GetDataPresent(typeof(String)) == false && e.Data.GetDataPresent(typeof(ThumbnailDragDropOperation)) == false)
                {
                    e.Effect = System.Windows.Forms.DragDropEffects.None;
                }
                else
                {
                    e.Effect = System.Windows.Forms.DragDropEffects.Move;
                }
            }
            catch { }
        }

        private void CurrentThumbnails_DragLeave(object sender, System.EventArgs e)
        {
            // Leaving the control clears the hover target and the Copy/Append status preview.
            hoverFile = "";
            bd.StatusMessage = "";
        }

        private void CurrentThumbnails_DragOver(object sender, System.Windows.Forms.DragEventArgs e)
        {
            try
            {
                // Drag coordinates arrive in screen space and are converted to client space before
                // hit-testing the thumbnails.
                System.Drawing.Point dragPoint = CurrentThumbnails.PointToClient(new System.Drawing.Point(e.X, e.Y));
                // mouse moving over items in ThumbnailView1. (x,y) passed are relative to control parent
                Thumbnail drop = CurrentThumbnails.GetItemAt(dragPoint.X, dragPoint.Y);
                if (drop != null)
                {
                    // Only a multipage file other than the displayed one becomes an append target;
                    // an empty area, the displayed file or a single-page file all fall back to
                    // copying.
                    if (drop.FilePath != bd.DisplayFile)
                    {
                        if (FileTypes.IsMultiPage(FileTypes.GetFileType(drop.FilePath)))
                        {
                            hoverFile = drop.FilePath;
                        }
                        else
                        {
                            hoverFile = "";
                        }
                    }
                    else
                    {
                        hoverFile = "";
                    }
                }
                else
                {
                    hoverFile = "";
                }
                // The status previews the drop, e.g. "Copy to: " plus the folder, or "Append to: "
                // plus the hovered path.
                if (hoverFile.Length == 0)
                {
                    bd.StatusMessage = "Copy to: " + bd.DisplayFolder;
                }
                else
                {
                    bd.StatusMessage = "Append to: " + hoverFile;
                }
            }
            catch { }
        }

        private void CurrentThumbnails_ThumbnailDoubleClicked(object sender, ThumbnailEventArgs e)
        {
            bd.OpenImageInDefaultApp(e.Thumbnail.FilePath);
        }

        private void FileCopy_Click(object sender, RoutedEventArgs e)
        {
            // Both menu items pass Append as true; only the Move flag differs.
            ExecuteDragDrop(false, true);
        }
        private void FileMove_Click(object sender, RoutedEventArgs e)
        {
            ExecuteDragDrop(true, true);
        }

        /// <summary>
        /// Carries out the drop chosen in the context menu from the state that the last DragDrop
        /// and DragOver left in fileList, thumbList and hoverFile.
        /// </summary>
        private void ExecuteDragDrop(bool Move, bool Append)
        {
            try
            {
                // fileList takes priority, so thumbList is used only when the last drop had no
                // file list.
                if (fileList != null)
                {
                    bd.DropFiles(fileList, Move, hoverFile, bd.DisplayFolder);
                }
                else
                {
                    if(thumbList != null)
                    {
                        // Page drags are first exported to a temporary file that has the displayed
                        // file's extension.
                        string tmpFile = Files.TempFileExt(FileTypes.GetFileExtension(bd.DisplayFile), "Example Vendor");
                        if (hoverFile.Length > 0)
                        {
                            // The target is checked again at drop time; when hoverFile is set but
                            // fails either check, nothing is done.
                            if(hoverFile != bd.DisplayFile)
                            {
                                if (FileTypes.IsMultiPage(FileTypes.GetFileType(hoverFile)))
                                {
                                    //copy selected pages
                                    FileEditor.PageSelection selection = new FileEditor.PageSelection(Simple.ImageEdit.ThumbnailEdit.GetSelectedPages(bd.ataThumbPage));
                                    // Append is inverted into the second argument, so both menu
                                    // items pass false here.
                                    bd.ExportSelectedPages(tmpFile, (!Append), false, selection);
                                    // Pages leave the source only after AppendFiles reports
                                    // success, so a failed append during a Move keeps the source
                                    // intact and shows the editor's message instead.
                                    if (bd.annoEdit.AppendFiles(tmpFile, hoverFile))
                                    {
                                        if (Move)
                                        {
                                            //delete selected pages
                                            bd.DeleteSelected(false, true, selection);
                                        }
                                    }
                                    else
                                    {
                                        bd.StatusMessage = "Error: " + bd.annoEdit.StatusMessage + " Please repair the file and try again.";
                                    }
                                }
                            }
                        }
                        else {
                            // With no append target, Move is passed through to the export, and the
                            // temporary file is then moved to a unique name derived from the
                            // displayed file.
                            bd.ExportSelectedPages(tmpFile, (!Append), Move, new FileEditor.PageSelection(Simple.ImageEdit.ThumbnailEdit.GetSelectedPages(bd.ataThumbPage)));
                            if (File.Exists(tmpFile))
                            {
                                Files.Move(tmpFile, Files.UniqueFile(bd.DisplayFile, 4, "-", false), false, true, false);
                            }
                            if (Move)
                            {
                                // After a move, the displayed file is reloaded so the view
                                // reflects the pages taken out.
                                bd.RefreshFile();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure along either path ends up in the status message instead of
                // propagating.
                bd.StatusMessage = "Error: " + ex.Message;
            }
        }

        private void CurrentThumbnails_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
        {
            try
            {
                // The drop itself changes no files; it only captures the payload and opens the
                // menu, and the work waits for the menu choice.
                if (e.Data.GetDataPresent(DataFormats.FileDrop) || e.Data.GetDataPresent(typeof(ThumbnailDragDropOperation)))
                {
                    // thumbList is replaced only when no file list is present; ExecuteDragDrop
                    // prefers fileList whenever it is set.
                    fileList = (string[])e.Data.GetData(DataFormats.FileDrop);
                    if (fileList == null)
                    {
                        thumbList = (ThumbnailDragDropOperation)e.Data.GetData(typeof(ThumbnailDragDropOperation));
                    }
                    if ((fileList != null) | (thumbList != null))
                    {
                        //display file copy context menu
                        ShowFileCopyContext(true);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Switches the menu between its drop layout and its right-click layout by toggling the
        /// visibility of every item, using FileCopy's visibility to tell which layout is current.
        /// When the layout already matches the request, nothing is toggled. Every item is expected
        /// to be a MenuItem.
        /// </summary>
        private void ShowFileCopyContext(bool DragDrop)
        {
            //if dragging and copying items off the thumbnail window
            //then change context from copy/move, all copy
            //if right-clicking in thumbnail window, return to normal
            if ((DragDrop && FileCopy.Visibility == System.Windows.Visibility.Collapsed) || (!DragDrop && FileCopy.Visibility == System.Windows.Visibility.Visible))
            {
                foreach (var item in FileCopyContext.Items)
                {
                    MenuItem menuItem = item as MenuItem;
                    if (menuItem.Visibility == System.Windows.Visibility.Collapsed)
                    {
                        menuItem.Visibility = System.Windows.Visibility.Visible;
                    }
                    else
                    {
                        menuItem.Visibility = System.Windows.Visibility.Collapsed;
                    }
                }
            }
            // Marks the menu's commands as acting on files before opening it.
            bd.OpOnFiles = true;
            FileCopyContext.IsOpen = true;
        }

        private void FileOpen_Click(object sender, RoutedEventArgs e)
        {
            bd.OpenCommand();
        }

        private void ClipboardCopy_Click(object sender, RoutedEventArgs e)
        {
            bd.CopyCommand(sender);
        }
        private void ClipboardCut_Click(object sender, RoutedEventArgs e)
        {
            bd.CutCommand(sender);
        }

        private void ClipboardPaste_Click(object sender, RoutedEventArgs e)
        {
            bd.PasteCommand(sender);
        }

        private void ClipboardDelete_Click(object sender, RoutedEventArgs e)
        {
            // OpOnFiles is set first so the model's delete applies to files.
            bd.OpOnFiles = true;
            bd.DeleteCommand(sender);
        }

        private void FileNew_Click(object sender, RoutedEventArgs e)
        {
            bd.ScanNewCommand.Execute(null);
        }

        private void FolderProperties_Click(object sender, RoutedEventArgs e)
        {
            // Shows the properties of the displayed file.
            Files.ShowFileProperties(bd.DisplayFile);
        }

        [DebuggerHidden]
        private void CurrentThumbnails_BeforeThumbnailLoad(object sender, ThumbnailLoadEventArgs e)
        {
            if (bd.ProcessingInBackground)
            {
                if (e.FileName == bd.annoEdit.FileBeingProcessed)
                {
                    // WaitForFileInUse is called with 5000 and 500, and the load is cancelled when
                    // it returns true; the method returns either way, so the icon logic never runs
                    // for this file.
                    if (Files.WaitForFileInUse(e.FileName, 5000, 500))
                    {
                        e.Cancel = true;
                    }
                    return;
                }
            }

            // The GetFileIcons setting turns on icon thumbnails for files outside the listed
            // extensions.
            if (Simple.ImageControls.Properties.Settings.Default.GetFileIcons)
            {
                // The extensions are passed as one comma-separated string in a one-element array,
                // and IsInType decides how to read it.
                if (!FileTypes.IsInType(e.FileName, new string[] { "jpg,jpe,gif,png,bmp,tif,ico,pdf" }))
                {
                    try
                    {
                        // Probes the file with the registered decoders; if opening or detection
                        // throws, the catch substitutes the file's associated shell icon. On
                        // success e.Image is left unset, so the view decodes the file normally.
                        using (Stream stream = File.OpenRead(e.FileName))
                        {
                            RegisteredDecoders.GetDecoder(stream);
                        }
                    }
                    catch (Exception)
                    {
                        e.Image = AtalaImage.FromBitmap(System.Drawing.Icon.ExtractAssociatedIcon(e.FileName).ToBitmap());
                    }
                }
            }
        }

        private void CurrentThumbnails_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // The Delete key makes sure the delete targets files; any other key is reported as
            // unhandled.
            if (e.KeyCode == System.Windows.Forms.Keys.Delete)
            {
                if (!bd.OpOnFiles)
                {
                    bd.OpOnFiles = true;
                }
                bd.DeleteCommand(sender);
            }
            else
            {
                e.Handled = false;
            }
        }
    }
}
