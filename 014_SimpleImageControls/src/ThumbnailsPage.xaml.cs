/*
 * Shows the pages of the displayed file as asynchronously loaded 300 by 300 thumbnails, bound to
 * the same BrowserData model as the file view. Page selection drives the model's one-based
 * PageNumber, a drag that reorders pages is saved and reloaded, and the context menu and keys call
 * model commands. SetDataObject must run before events arrive, because the handlers use bd
 * directly.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using System.Windows.Controls;
using System.Windows.Input;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.WinControls;
using Atalasoft.Imaging.Codec.Office;
using Simple.ImageControls.Properties;
using Simple.FileFunctions;

namespace Simple.ImageControls
{
    /// <summary>
    /// Interaction logic for ThumbnailsPage.xaml
    /// </summary>
    public partial class ThumbnailsPage : UserControl
    {
        /// <summary>
        /// Null until SetDataObject runs.
        /// </summary>
        FileModel.BrowserData bd;

        public ThumbnailsPage()
        {
            InitializeComponent();
            ataThumb.Asynchronous = true;
            ataThumb.ThumbnailSize = new System.Drawing.Size(300, 300);
            // Runs before SetDataObject, so bd is still null here and any fallback PDF decoder
            // uses the default constructor.
            RegisterPdfDecoder();
        }

        /// <summary>
        /// Adds an OfficeDecoder on every call, then looks up an existing AdvancedPdfDecoder; if
        /// either step throws, a PDF decoder is added, built with the model's PDFXResolution when a
        /// model is set.
        /// </summary>
        private void RegisterPdfDecoder()
        {
            Simple.ImageEdit.AdvancedPdfDecoder decPDF;
            try
            {
                RegisteredDecoders.Decoders.Add(new OfficeDecoder());
                decPDF = (Simple.ImageEdit.AdvancedPdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(Simple.ImageEdit.AdvancedPdfDecoder));
            }
            catch
            {
                if (bd != null)
                {
                    decPDF = new Simple.ImageEdit.AdvancedPdfDecoder(bd.annoEdit.PDFXResolution);
                }
                else
                {
                    decPDF = new Simple.ImageEdit.AdvancedPdfDecoder();
                }
                RegisteredDecoders.Decoders.Add(decPDF);
            }
        }

        public void SetDataObject(FileModel.BrowserData fm)
        {
            bd = fm;
            bd.ataThumbPage = ataThumb;
            DataContext = bd;
            PageContext.DataContext = bd;
            // AutoDragDrop lets the view reorder pages on its own; ataThumb_DragDrop then makes
            // the new order permanent.
            ataThumb.AllowDrop = true;
            ataThumb.AutoDragDrop = true;

            // PreLoadPage makes the same immediate-or-on-demand choice as the folder view.
            if (bd.PreLoadPage)
            {
                ataThumb.LoadMethod = ThumbLoadMethod.LoadImmediate;
            }
            else
            {
                ataThumb.LoadMethod = ThumbLoadMethod.OnDemand;
            }
        }

        private void ataThumb_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (ataThumb.SelectedIndices.Count() > 0)
                {
                    // The zero-based index becomes a one-based page number, e.g. index 0 sets page
                    // 1, and it is assigned only when it differs.
                    if (bd.PageNumber != ataThumb.SelectedIndices[0] + 1)
                    {
                        bd.PageNumber = ataThumb.SelectedIndices[0] + 1;
                    }
                    // A multi-selection marks operations as acting on pages; the count message is
                    // skipped while background processing owns the status line.
                    if (ataThumb.SelectedItems.Count > 1)
                    {
                        bd.OpOnPages = true;
                        if (!bd.ProcessingInBackground)
                        {
                            bd.StatusMessage = ataThumb.SelectedItems.Count.ToString() + " pages selected";
                        }
                    }
                }
                else
                {
                    // With nothing selected, the focused item's FrameIndex plus one is used as the
                    // page.
                    if (ataThumb.FocusedItem != null)
                    {
                        bd.PageNumber = ataThumb.FocusedItem.FrameIndex + 1;
                    }
                }
            }
            catch { }
        }

        private void ataThumb_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
        {
            // The undo copy is made before the save, so it holds the page order from before the
            // drag.
            bd.CreateUndoFile(bd.DisplayFile);
            bd.PageOrderChanged = true;
            bd.Save(true, false);
            bd.RefreshFile();
        }

        private void ataThumb_ThumbnailDrop(object sender, ThumbnailDropEventArgs e)
        {
        }

        private void ataThumb_DragEnter(object sender, System.Windows.Forms.DragEventArgs e)
        {
        }

        private void ataThumb_DragLeave(object sender, System.EventArgs e)
        {
        }

        private void ataThumb_DragOver(object sender, System.Windows.Forms.DragEventArgs e)
        {
        }

        private void SelectAll_Click(object sender, RoutedEventArgs e)
        {
            ataThumb.SelectAll();
        }

        private void PageDelete_Click(object sender, RoutedEventArgs e)
        {
            bd.DeleteCommand();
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

        private void ataThumb_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // A right click marks page operations and opens the page menu.
            if (e.Button == System.Windows.Forms.MouseButtons.Right)
            {
                bd.OpOnPages = true;
                PageContext.IsOpen = true;
            }
        }

        private void ataThumb_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            switch (e.KeyCode)
            {                   //right
                case System.Windows.Forms.Keys.Right:
                    // Ctrl with Right or Left steps to the next or previous file and marks the key
                    // handled; without Ctrl, arrows fall through untouched.
                    if (System.Windows.Input.Keyboard.IsKeyDown(Key.LeftCtrl) || System.Windows.Input.Keyboard.IsKeyDown(Key.RightCtrl))
                    {
                        bd.NextFile();
                        e.Handled = true;
                    }
                    break;
                //left
                case System.Windows.Forms.Keys.Left:
                    if (System.Windows.Input.Keyboard.IsKeyDown(Key.LeftCtrl) || System.Windows.Input.Keyboard.IsKeyDown(Key.RightCtrl))
                    {
                        bd.LastFile();
                        e.Handled = true;
                    }
                    break;
                //delete
                case System.Windows.Forms.Keys.Delete:
                    bd.DeleteCommand(sender);
                    break;
                default:
                    e.Handled = false;
                    break;
            }
        }

        private void Grid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
        }
    }
}
