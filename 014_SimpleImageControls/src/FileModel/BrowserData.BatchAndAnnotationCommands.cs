/*
 * Supplies the batch file commands (merge, split, export, convert, OCR, blank or annotated page
 * detection) and the annotation tools for the viewer, along with the color, font and visibility
 * properties those tools use. Every command property builds a new SimpleCommand each time it is
 * read, pairing a CanExecute check with an action. Long work is handed to ProcessSpawn or to its
 * own STA thread, and results reach the UI through ProgressDispatcher.BeginInvoke. Each drawing
 * tool sets _annotationChanged and passes a new annotation to
 * ataAnno.Annotations.CreateAnnotation, styled from the shared _LineColor, _FillColor and
 * _FontSize fields. The property setters also push those same fields onto whatever annotations are
 * currently selected.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Atalasoft.Annotate;
using Atalasoft.Annotate.Pdf;
using Atalasoft.Annotate.Wpf;
using Atalasoft.Annotate.Wpf.Pdf;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.WinControls;
using Atalasoft.Utils.Geometry;
using Simple.ControlLibrary;
using Simple.FileEditor;
using Simple.FileFunctions;
using Simple.ImageEdit;
using Simple.OCREdit;
using QuadrilateralF = Atalasoft.Utils.Geometry.QuadrilateralF;
using Simple.Settings;

namespace Simple.ImageControls.FileModel
{
    public partial class BrowserData : INotifyPropertyChanged
    {
        #region Command Properties/Methods

        /**********************************************/
        public ICommand MergeCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => FileOrPageSelected(2) && !_OpOnPages && !ProcessingInBackground,

                ExecuteDelegate = x =>
                {
                    // The first selected thumbnail in the folder view becomes the destination
                    // passed to ExportSelectedFiles, so which item comes first in the selection
                    // decides the target file. CanExecute passes 2 to FileOrPageSelected and also
                    // blocks the command while page operations or background processing are
                    // running.
                    string DestFile = ataThumbFolder.SelectedItems[0].FilePath;
                    // Only a multi-page format can be a merge target. For a single-page
                    // destination, a status message is shown and nothing is spawned.
                    if (FileTypes.IsMultiPage(DestFile))
                        ProcessSpawn(() =>
                        {
                            ExportSelectedFiles(DestFile, true, true);
                        }, "Merge Files", true, true);
                    else
                        StatusMessage = "Cannot merge to single page file format.";
                    return;
                }
            };
        /**********************************************/
        public ICommand SplitSingleCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ImageDisplayed() && !ProcessingInBackground,

                ExecuteDelegate = x =>
                {
                    // Feature gate shared by every split command: when EnableAllFeatures is false,
                    // FreeFeature is called with the feature name and the command stops before any
                    // work starts.
                    if (!EnableAllFeatures) { FreeFeature("Split"); return; }
                    // Source and destination are both the displayed file. The last argument is the
                    // pages-per-file count, which is the value the custom split prompts for, so
                    // this variant asks for one page per file.
                    ProcessSpawn(() => annoEdit.SplitFile(_DisplayFile, _DisplayFile, true, 1), "Split File", true, true);
                }
            };

        /// <summary>
        /// Same call as the single-page split, but with 100 pages per file.
        /// </summary>
        public ICommand Split100Command =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ImageDisplayed() && !ProcessingInBackground,

                ExecuteDelegate = x =>
                {
                    if (!EnableAllFeatures) { FreeFeature("Split"); return; }
                    ProcessSpawn(() => annoEdit.SplitFile(_DisplayFile, _DisplayFile, true, 100), "Split Pages", true, true);
                }
            };

        public ICommand SplitSelectionCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ImageDisplayed() && !ProcessingInBackground && FileOrPageSelected(),

                ExecuteDelegate = x =>
                {
                    if (!EnableAllFeatures) { FreeFeature("Split"); return; }
                    // The selection is read from the page thumbnail view, not the folder view, and
                    // the selected page numbers are passed on to SplitFile.
                    PageSelection ps = new PageSelection(ThumbnailEdit.GetSelectedPages(ataThumbPage));
                    // With nothing selected, the command does nothing.
                    if (ps.Pages.Length == 0)
                        return;
                    // A selection holding only page index 0 is also ignored. At least one selected
                    // page other than index 0 is needed before a split is started.
                    if (ps.Pages.Length == 1 && ps.Pages[0] == 0)
                        return;
                    ProcessSpawn(() => annoEdit.SplitFile(_DisplayFile, _DisplayFile, true, 1, ps.Pages), "Split Pages", true, true);
                }
            };

        /// <summary>
        /// Prompts for the pages-per-file count instead of using a fixed value.
        /// </summary>
        public ICommand SplitCustomCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ImageDisplayed() && !ProcessingInBackground,

                ExecuteDelegate = x =>
                {
                    if (!EnableAllFeatures) { FreeFeature("Split"); return; }
                    int pages = 1;
                    // If the dialog returns null or text such as "abc", TryParse returns false and
                    // the status message below is shown. An entry of "5" sets pages to 5. Only
                    // parseability is checked here; the parsed number goes to SplitFile unchanged.
                    bool isNumber = int.TryParse(Dialogs.GetInputBox("Enter number of pages per file", "1"), out pages);
                    if (isNumber)
                        ProcessSpawn(() => annoEdit.SplitFile(_DisplayFile, _DisplayFile, true, pages), "Split Pages", true, true);
                    else
                        StatusMessage = "Page value is not numeric. Cannot split file.";
                }
            };

        /// <summary>
        /// CanExecute requires more than one page and a current page after the first, so the file
        /// is split at the page being viewed.
        /// </summary>
        public ICommand Split2Command =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ImageDisplayed() && !ProcessingInBackground && PageCount > 1 && PageNumber > 1,

                ExecuteDelegate = x =>
                {
                    if (!EnableAllFeatures) { FreeFeature("Split"); return; }
                    // Unlike the other split commands, this runs directly on the calling thread
                    // and does not go through ProcessSpawn. It uses the _PageNumber field, while
                    // CanExecute checks the PageNumber property.
                    annoEdit.SplitFileInTwo(_DisplayFile, _DisplayFile, _PageNumber);
                }
            };

        /**********************************************/

        public ICommand ExportCommand => new SimpleCommand
        {
            CanExecuteDelegate = x => ProcessingEnabled(),

            ExecuteDelegate = x => ExportSpawn()
        };

        /// <summary>
        /// Only posts guidance. The actual conversions are the ConvertPDF/ConvertTIFF/ConvertText
        /// commands below, which all share the same ProcessingEnabled check.
        /// </summary>
        public ICommand ConvertCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ProcessingEnabled(),
                ExecuteDelegate = x => StatusMessage = "Select files to convert and use the sub-menu to select output type."
            };

        /**********************************************/

        public ICommand OCRCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => FileOrPageSelected() && !ProcessingInBackground,

                ExecuteDelegate = x =>
                {
                    // Errors raised while choosing the destination or starting the work are
                    // reported through HandleErr under the title "OCR Error".
                    try
                    {
                        if (!EnableAllFeatures) { FreeFeature("OCR"); return; }
                        // The dialog offers PDF or text output. A null or empty result means the
                        // dialog was dismissed, and nothing is processed.
                        string DestFile = Dialogs.SaveDialog(_DisplayFolder, "PDF files|*.pdf|Text files|*.txt", ".pdf");
                        if (string.IsNullOrEmpty(DestFile))
                            return;
                        // When files are selected in the folder view, all of them go to OCRImages
                        // with the single destination. Otherwise only the displayed file is
                        // processed.
                        if (ataThumbFolder.SelectedItems.Count >= 1)
                        {
                            ProcessSpawn(() =>
                            {
                                imgOCR.OCRImages(ThumbnailEdit.GetSelectedFiles(ataThumbFolder), DestFile);
                            },
                                    "OCR", false, false);
                        }
                        else
                        {
                            ProcessSpawn(() => imgOCR.OCRImages(new string[] { _DisplayFile }, DestFile), "OCR", true, false);
                        }
                    }
                    catch (Exception ex)
                    {
                        HandleErr(ex, true, "OCR Error");
                    }
                }
            };
        /**********************************************/
        public ICommand DetectBlankCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ProcessingEnabled(),
                ExecuteDelegate = x =>
                {
                    if (!EnableAllFeatures)
                    {
                        FreeFeature("Detect Blank");
                        return;
                    }
                    // Takes a copy of the displayed path before spawning, so the work keeps using
                    // the file that was shown when the command started even if _DisplayFile
                    // changes meanwhile.
                    string OldFile = _DisplayFile;
                    ProcessSpawn(() =>
                    {
                        // StatusMessage is set through ProgressDispatcher rather than directly
                        // from the spawned work.
                        ProgressDispatcher.BeginInvoke(new Action(() => StatusMessage = "Detecting blank pages in " + Files.GetFileName(OldFile)));
                        // The pages returned by DetectBlankPages are wrapped in a PageSelection so
                        // they can be applied to the page thumbnail view.
                        PageSelection SelPages = new PageSelection(annoEdit.DetectBlankPages(OldFile, 0.03));
                        ProgressDispatcher.BeginInvoke(new Action(() =>
                        {
                            StatusMessage = "Detect Blank Pages Complete";
                            // _CancelClicked is read when the dispatched callback runs. If the
                            // user cancelled, the detected pages are not selected, but the
                            // completion message is still shown.
                            if (!_CancelClicked)
                                ThumbnailEdit.SelectPages(ataThumbPage, SelPages);
                        }));
                    },
                       "Detect Blank");
                }
            };

        /// <summary>
        /// Follows the same pattern as blank-page detection, with DetectAnnotatedPages supplying
        /// the pages to select.
        /// </summary>
        public ICommand DetectAnnoCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ProcessingEnabled(),
                ExecuteDelegate = x =>
                {
                    if (!EnableAllFeatures)
                    {
                        FreeFeature("Detect Annotation");
                        return;
                    }
                    // Captured for the same reason as in DetectBlankCommand: the worker keeps the
                    // file shown at start.
                    string OldFile = _DisplayFile;
                    ProcessSpawn(() =>
                    {
                        ProgressDispatcher.BeginInvoke(new Action(() => StatusMessage = "Detecting Annotation Pages in " + Files.GetFileName(OldFile)));
                        PageSelection SelPages = new PageSelection(annoEdit.DetectAnnotatedPages(OldFile));
                        ProgressDispatcher.BeginInvoke(new Action(() =>
                        {
                            StatusMessage = "Detect Annotation Pages Complete";
                            // The result is applied only if the run was not cancelled by the time
                            // the callback executes.
                            if (!_CancelClicked)
                                ThumbnailEdit.SelectPages(ataThumbPage, SelPages);
                        }));
                    },
                       "Detect Annotation");
                }
            };

        /**********************************************/
        public ICommand ConvertPDFCommand =>
             new SimpleCommand
             {
                 CanExecuteDelegate = x => ProcessingEnabled(),

                 ExecuteDelegate = x =>
                 {
                     // ConvertSpawn takes the target extension and a flag. The flag is true
                     // exactly for the commands whose names include Text.
                     ConvertSpawn("pdf", false);
                 }
             };

        /// <summary>
        /// Same PDF target as ConvertPDFCommand, but with the text flag set.
        /// </summary>
        public ICommand ConvertPDFTextCommand =>
             new SimpleCommand
             {
                 CanExecuteDelegate = x => ProcessingEnabled(),

                 ExecuteDelegate = x =>
                 {
                     ConvertSpawn("pdf", true);
                 }
             };

        /**********************************************/
        public ICommand ConvertTIFFCommand =>
             new SimpleCommand
             {
                 CanExecuteDelegate = x => ProcessingEnabled(),
                 ExecuteDelegate = x => ConvertSpawn("tif", false)
             };

        /// <summary>
        /// TIFF conversion that also passes a third argument of true, the only command here that
        /// does so.
        /// </summary>
        public ICommand ConvertTIFFBWCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ProcessingEnabled(),
                ExecuteDelegate = x => ConvertSpawn("tif", false, true)
            };

        /// <summary>
        /// TIFF target with the text flag set.
        /// </summary>
        public ICommand ConvertTIFFTextCommand =>
             new SimpleCommand
             {
                 CanExecuteDelegate = x => ProcessingEnabled(),
                 ExecuteDelegate = x => ConvertSpawn("tif", true)
             };

        /// <summary>
        /// Passes an empty extension together with the text flag, unlike the other conversion
        /// commands.
        /// </summary>
        public ICommand ConvertTextCommand =>
             new SimpleCommand
             {
                 CanExecuteDelegate = x => ProcessingEnabled(),
                 ExecuteDelegate = x => ConvertSpawn(string.Empty, true)
             };

        // ***********************************

        #endregion Command Properties/Methods

        #region Annotation properties

        public bool AutoBurnAnnotations
        {
            // Plain get/set with no change notification, unlike the other annotation properties in
            // this region.
            get { return _AutoBurnAnnotations; }
            set { _AutoBurnAnnotations = value; }
        }

        public Color LineColor
        {
            get { return _LineColor; }
            set
            {
                // The equality check means setting the same color again neither restyles the
                // selection nor raises a notification.
                if (_LineColor != value)
                {
                    _LineColor = value;
                    if (ataAnno.Annotations.SelectedAnnotations.Count > 0)
                    {
                        foreach (WpfAnnotationUI item in ataAnno.Annotations.SelectedAnnotations)
                        {
                            // Text annotations take the color as their font brush, which sets the
                            // text color. All other annotation types take it as their outline pen.
                            // Dialogs.DrawingColor turns the WPF color into the value the
                            // annotation brush and pen take.
                            if (item is WpfTextAnnotation)
                                (item as WpfTextAnnotation).FontBrush = new AnnotationBrush(Dialogs.DrawingColor(_LineColor));
                            else
                                item.SetValue(WpfAnnotationUI.OutlineProperty, new AnnotationPen(Dialogs.DrawingColor(_LineColor)));
                        }
                    }
                    // Raised after the selection has been restyled.
                    NotifyPropertyChanged("LineColor");
                }
            }
        }

        public Color FillColor
        {
            get { return _FillColor; }
            set
            {
                if (_FillColor != value)
                {
                    _FillColor = value;
                    if (ataAnno.Annotations.SelectedAnnotations.Count > 0)
                    {
                        foreach (WpfAnnotationUI item in ataAnno.Annotations.SelectedAnnotations)
                        {
                            // The fill is applied to every selected annotation, text annotations
                            // included.
                            item.SetValue(WpfAnnotationUI.FillProperty, new AnnotationBrush(Dialogs.DrawingColor(_FillColor)));
                        }
                    }
                    NotifyPropertyChanged("FillColor");
                }
            }
        }

        public int FontSize
        {
            get { return _FontSize; }
            set
            {
                int res;
                // The parsed value is the same int as the one passed in, so any new value is
                // accepted and stored.
                if (_FontSize != value)
                    if (int.TryParse(value.ToString(), out res))
                    {
                        _FontSize = res;
                        // Here the notification comes before the selection is updated, which is
                        // the opposite order from the color setters.
                        NotifyPropertyChanged("FontSize");
                        if (ataAnno.Annotations.SelectedAnnotations.Count > 0)
                        {
                            foreach (WpfAnnotationUI item in ataAnno.Annotations.SelectedAnnotations)
                            {
                                // Only WpfTextAnnotation items get the new size. Other selected
                                // annotations keep their font.
                                if (item is WpfTextAnnotation)
                                    (item as WpfTextAnnotation).Font.Size = (float)_FontSize;
                            }
                        }
                    }
            }
        }

        /// <summary>Necessary to fix text annotations transferring from the Pdf class</summary>
        private void FixTextAnnoFontSize()
        {
            // Forces every text annotation on every layer to the current _FontSize. Any exception
            // is swallowed, so the loop can stop part way through without reporting anything.
            try
            {
                foreach (WpfLayerAnnotation layer in ataAnno.Annotations.Layers)
                {
                    foreach (WpfAnnotationUI item in layer.Items)
                    {
                        if (item is WpfTextAnnotation)
                            (item as WpfTextAnnotation).Font.Size = (float)_FontSize;
                    }
                }
            }
            catch { }
        }

        public bool ShowAnnotations
        {
            get { return _ShowAnnotations; }
            set
            {
                if (_ShowAnnotations != value)
                {
                    _ShowAnnotations = value;
                    // The notification is raised before the visibility switch.
                    PropertyChanged.Notify(() => ShowAnnotations);
                    // Hidden keeps the annotation layer in the layout and only stops drawing it.
                    // The annotations are not removed.
                    if (_ShowAnnotations)
                        ataAnno.Annotations.Visibility = Visibility.Visible;
                    else
                        ataAnno.Annotations.Visibility = Visibility.Hidden;
                }
            }
        }

        private bool AnnotationEnabled()
        {
            // Annotation tools are off while a search is active that is not a new search, while no
            // image is displayed, or during scanning. Every drawing-tool command uses this as its
            // CanExecute.
            if ((_SearchText && !_newSearch) || !ImageDisplayed() || _scanning)
                return false;
            else
                return true;
        }

        private bool AnnotationSelected()
        {
            // The null check on ataAnno comes first, so the short-circuit prevents Annotations
            // from being read when there is no annotation control.
            if (ataAnno == null || ataAnno.Annotations.ActiveAnnotation == null)
                return false;
            else
                return true;
        }

        /// <summary>Gets set true when an annotation on the canvas has changed</summary>
        public void Annotation_Changed(object sender, EventArgs e)
        {
            // Only raises the flag. It is cleared elsewhere, for example by BurnAnnotations and
            // AddRectangle.
            _annotationChanged = true;
        }

        /**********************************************************/
        public ICommand DeleteAnnotationCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => AnnotationSelected(),

                ExecuteDelegate = x => DeleteAnnotation(false)
            };

        /// <summary>
        /// CanExecute only checks for a selection. The confirmation prompt below guards the actual
        /// deletion.
        /// </summary>
        public ICommand DeleteAllAnnotationsCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => FileOrPageSelected(),

                ExecuteDelegate = x =>
                {
                    // _DoubleDelete stops a second invocation while the confirmation is open. It
                    // is cleared right after the thread starts, so it covers the prompt and thread
                    // start, not the deletion itself.
                    if (_DoubleDelete)
                        return;
                    _DoubleDelete = true;
                    if (Dialogs.MsgBoxYesNo("All annotations on all pages in the document will be deleted. Are you sure?", "Delete All Annotations"))
                    {
                        // CreateUndoFile runs before the viewer is cleared or the file is changed.
                        CreateUndoFile(_DisplayFile);
                        // The viewer is cleared before the worker rewrites the file.
                        ClearImage(true, true);
                        StatusMessage = "Deleting All Annotations in " + Files.GetFileName(_DisplayFile);
                        // Copy of the path for the worker thread, so later changes to _DisplayFile
                        // do not affect it.
                        string OldFile = _DisplayFile;
                        Thread thread = new Thread(() =>
                        {
                            // DeleteAnnotations reports its own errors through HandleErr.
                            annoEdit.DeleteAnnotations(OldFile);
                            ProgressDispatcher.BeginInvoke(new Action(() =>
                            {
                                StatusMessage = "Delete Annotations Complete";
                                // The file is reloaded only when the page thumbnail list is empty
                                // and the user has not cancelled.
                                if (ataThumbPage.Items.Count == 0 && !_CancelClicked)
                                    RefreshFile();
                            }));
                        });
                        // The apartment state can only be set before Start, so it is set here.
                        // Code running on the thread that needs a single-threaded apartment
                        // depends on this.
                        thread.SetApartmentState(ApartmentState.STA);
                        thread.Name = "Delete Annotations";
                        thread.Start();
                    }
                    _DoubleDelete = false;
                }
            };

        /**********************************************************/

        private void DeleteAnnotation(bool prompt = true)
        {
            // The prompt defaults to true, but DeleteAnnotationCommand passes false, so the
            // command deletes without asking. Only the active annotation is removed.
            if (AnnotationSelected() && !_DoubleDelete)
            {
                _DoubleDelete = true;
                bool res = true;
                if (prompt)
                    res = Dialogs.MsgBoxYesNo("Delete selected annotations?", "Delete Annotations");
                if (res)
                {
                    ataAnno.Annotations.ActiveAnnotation.Remove();
                    _annotationChanged = true;
                }
                // Cleared even when the user declines, so the next delete is not blocked.
                _DoubleDelete = false;
            }
        }

        /**********************************************/
        public ICommand BurnAnnotationsCommand =>
            new SimpleCommand
            {
                CanExecuteDelegate = x => ImageDisplayed(),

                ExecuteDelegate = x =>
                {
                    // _AnnotationPrompt is cleared after the first run whatever the answer, so
                    // later burns in the same session skip the confirmation.
                    bool prompt = _AnnotationPrompt;
                    bool res = true;
                    if (prompt)
                        res = Dialogs.MsgBoxYesNo("All annotations will be made permanent. Text or images behind opaque objects will be erased. Annotated text pages will be converted to images. Continue?", "Burn Annotations");
                    _AnnotationPrompt = false;
                    if (res)
                    {
                        // Burns into the displayed image, then clears all layers so the viewer
                        // keeps no annotation objects for content that is now part of the image.
                        ataAnno.Burn();
                        _annotationChanged = true;
                        ataAnno.Annotations.Layers.Clear();
                    }
                }
            };

        /// <summary>Burns annotations to all selected files</summary>
        public void BurnAnnotations()
        {
            // The selected files are read before spawning, so the work uses the selection as it
            // was when the call was made.
            string[] selFiles = ThumbnailEdit.GetSelectedFiles(ataThumbFolder);
            ProcessSpawn(() =>
            {
                foreach (string file in selFiles)
                {
                    StatusMessage = "Saving Annotations to " + file;
                    // The annotations are burned into the file itself.
                    annoEdit.BurnAnnotations(file);
                }
            },
                           "Burn Annotations", true, false);
            // Reset as soon as ProcessSpawn returns.
            _annotationChanged = false;
        }

        /// <summary> Show or hide any annotation that looks like an unknown annotation.</summary>
        public void UnknownAnnotationDisplay(bool Show)
        {
            // Walks every layer. Matching ignores case through ToUpper, and only text annotations
            // are checked. Matching items are hidden or shown through IsVisible, never removed.
            foreach (WpfLayerAnnotation layer in ataAnno.Annotations.Layers)
                foreach (WpfAnnotationUI item in layer.Items)
                    if (item is WpfTextAnnotation)
                        if ((item as WpfTextAnnotation).Text.ToUpper().Contains("UNKNOWN ANNOTATION"))
                            item.IsVisible = Show;
        }
        /*****************************************************/

        private void AddPdfMarkup(PdfMarkupType markupType)
        {
            // _PdfMarkup records the last markup type requested.
            _annotationChanged = true;
            _PdfMarkup = markupType;
            // A highlight gets a yellow fill with alpha 120 of 255, so the text underneath stays
            // readable, and no pen. Every other markup type gets a black 1-unit pen and no fill.
            // Both record Environment.UserName and the current time.
            if (markupType == PdfMarkupType.Highlight)
                ataAnno.Annotations.CreateAnnotation(new WpfPdfMarkupAnnotation(null, markupType,
                                                                                new AnnotationBrush(System.Drawing.Color.FromArgb(120,
                                                                                    System.Drawing.Color.Yellow)), null,
                                                                                string.Empty,
                                                                                System.Environment.UserName,
                                                                                DateTime.Now));
            else
                ataAnno.Annotations.CreateAnnotation(new WpfPdfMarkupAnnotation(null, markupType, null,
                                                      new AnnotationPen(System.Drawing.Color.Black, 1f), string.Empty,
                                                      System.Environment.UserName, DateTime.Now));
        }

        /// <summary>
        /// The only markup type this command offers is Highlight.
        /// </summary>
        public ICommand PDFMarkupCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddPdfMarkup(PdfMarkupType.Highlight)
                };
            }
        }

        /*****************************************************/
        private void AddPdfLine()
        {
            _annotationChanged = true;
            // Starts as a zero-length line at the origin, styled with the current line color. The
            // user's drawing supplies the real end points, as with the empty rectangle below.
            ataAnno.Annotations.CreateAnnotation(new WpfPdfLineAnnotation(new Point(0, 0),
                                                                          new Point(0, 0),
                                                                          true, null,
                                                                          new AnnotationPen(Dialogs.DrawingColor(_LineColor)),
                                                                          string.Empty,
                                                                          System.Environment.UserName,
                                                                          DateTime.Now));
        }

        public ICommand PDFLineCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddPdfLine()
                };
            }
        }

        /*****************************************************/
        private void AddCallout()
        {
            _annotationChanged = true;
            // Placeholder text "Callout" in Verdana at _FontSize. The text brush and both pens use
            // _LineColor, and the fill uses _FillColor. The 20 is passed to the constructor as is.
            WpfCalloutAnnotation anno = new WpfCalloutAnnotation("Callout",
                                                                 new AnnotationFont("Verdana", _FontSize),
                                                                 new AnnotationBrush(Dialogs.DrawingColor(_LineColor)),
                                                                 new AnnotationPen(Dialogs.DrawingColor(_LineColor), 1),
                                                                 20,
                                                                 new AnnotationBrush(Dialogs.DrawingColor(_FillColor)),
                                                                 new AnnotationPen(Dialogs.DrawingColor(_LineColor), 1));
            // The mirrored and rotated editing settings are copied when the annotation is created,
            // so changing them later does not affect callouts that already exist.
            anno.CanEditMirrored = _mirroredTextEditing;
            anno.CanEditRotated = _rotatedTextEditing;
            // Puts a 12 by 12 arrow on the end of the callout's leader line.
            anno.Leader.EndCap = new AnnotationLineCap(AnnotationLineCapStyle.Arrow, new System.Drawing.SizeF(12, 12));
            ataAnno.Annotations.CreateAnnotation(anno);
        }

        public ICommand CalloutCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddCallout()
                };
            }
        }

        /*****************************************************/
        private void AddEllipse()
        {
            _annotationChanged = true;
            // Empty rectangle, sized when drawn, with the current fill color and a 1-unit
            // line-color pen.
            WpfEllipseAnnotation ellipse = new WpfEllipseAnnotation(new Rect(0, 0, 0, 0),
                                                                    new AnnotationBrush(Dialogs.DrawingColor(_FillColor)),
                                                                    new AnnotationPen(Dialogs.DrawingColor(_LineColor), 1));
            ataAnno.Annotations.CreateAnnotation(ellipse);
        }

        public ICommand EllipseCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddEllipse()
                };
            }
        }

        /*****************************************************/
        private void AddEmbeddedImage()
        {
            // If the dialog is cancelled, nothing is created and _annotationChanged is left as it
            // was.
            string fileName = Dialogs.OpenDialog(_DisplayFolder, "Images|*.jpg;*.png;*.tif", ".jpg");
            if (!string.IsNullOrEmpty(fileName))
            {
                _annotationChanged = true;
                // The image file is loaded into an AnnotationImage that the annotation carries, in
                // contrast to the referenced image tool, which keeps only the file name.
                AnnotationImage img = new AnnotationImage(fileName);
                WpfEmbeddedImageAnnotation anno = new WpfEmbeddedImageAnnotation(img, new Point(0, 0), null, new Point(0, 0));
                ataAnno.Annotations.CreateAnnotation(anno);
            }
        }

        public ICommand EmbeddedImageCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddEmbeddedImage()
                };
            }
        }

        /*****************************************************/
        private void AddFreehand()
        {
            _annotationChanged = true;
            // 1-unit pen in the current line color, with the Freehand line type. The false
            // argument is passed as is.
            WpfFreehandAnnotation anno = new WpfFreehandAnnotation(new AnnotationPen(Dialogs.DrawingColor(_LineColor), 1f), WpfFreehandLineType.Freehand, false);
            // MidPoint grips are used for editing the drawn path.
            anno.GripMode = AnnotationGripMode.MidPoint;
            ataAnno.Annotations.CreateAnnotation(anno);
        }

        public ICommand FreehandCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddFreehand()
                };
            }
        }

        /*****************************************************/
        private void AddLine()
        {
            _annotationChanged = true;
            // Zero-length line, 2 units wide in the current line color.
            WpfLineAnnotation anno = new WpfLineAnnotation(new Point(0, 0), new Point(0, 0),
                                                           new AnnotationPen(Dialogs.DrawingColor(_LineColor), 2));
            // 10 by 10 diamond caps are put on both ends.
            anno.Outline.StartCap = new AnnotationLineCap(AnnotationLineCapStyle.Diamond, new System.Drawing.SizeF(10, 10));
            anno.Outline.EndCap = new AnnotationLineCap(AnnotationLineCapStyle.Diamond, new System.Drawing.SizeF(10, 10));
            ataAnno.Annotations.CreateAnnotation(anno);
        }

        public ICommand LineCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddLine()
                };
            }
        }

        /*****************************************************/
        private void AddLines()
        {
            _annotationChanged = true;
            // No initial points, so the path comes entirely from drawing. It has a rounded arrow
            // at the start and a plain arrow at the end, both 10 by 10.
            WpfLinesAnnotation anno = new WpfLinesAnnotation(null, new AnnotationPen(Dialogs.DrawingColor(_LineColor), 2));
            anno.Outline.StartCap = new AnnotationLineCap(AnnotationLineCapStyle.RoundedArrow, new System.Drawing.SizeF(10, 10));
            anno.Outline.EndCap = new AnnotationLineCap(AnnotationLineCapStyle.Arrow, new System.Drawing.SizeF(10, 10));
            ataAnno.Annotations.CreateAnnotation(anno);
        }

        public ICommand LinesCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddLines()
                };
            }
        }

        /*****************************************************/
        private void AddPolygon()
        {
            _annotationChanged = true;
            // No initial points; filled with the current fill color and outlined with a 1-unit pen
            // in the line color.
            WpfPolygonAnnotation anno = new WpfPolygonAnnotation(null, new AnnotationBrush(Dialogs.DrawingColor(_FillColor)),
                                                                 new AnnotationPen(Dialogs.DrawingColor(_LineColor), 1), null,
                                                                 new Point(0, 0));
            ataAnno.Annotations.CreateAnnotation(anno);
        }

        public ICommand PolygonCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => AnnotationEnabled(),
                    ExecuteDelegate = x => AddPolygon()
                };
            }
        }

        /*****************************************************/
        private void AddRectangleAnnotation()
        {
            _annotationChanged = true;
            // An empty rectangle is used; the rectangle gets its size when it is drawn.
            ataAnno.Annotations.CreateAnnotation(new WpfRectangleAnnotation(new Rect(0, 0, 0, 0),
                                                                            new AnnotationBrush(Dialogs.DrawingColor(_FillColor)),
                                                                            new AnnotationPen(Dialogs.DrawingColor(_LineColor), 1)));
        }

        /// <summary>
        /// Like every drawing tool here, it is enabled by AnnotationEnabled.
        /// </summary>
        public ICommand RectangleCommand => new SimpleCommand
        {
            CanExecuteDelegate = x => AnnotationEnabled(),
            ExecuteDelegate = x => AddRectangleAnnotation()
        };

        /*****************************************************/
        private void AddReferencedImage()
        {
            // Same image filter and cancel handling as AddEmbeddedImage.
            string fileName = Dialogs.OpenDialog(_DisplayFolder, "Images|*.jpg;*.png;*.tif", ".jpg");
            // Unlike an embedded image, only the file name is kept in the annotation.
            if (!string.IsNullOrEmpty(fileName))
            {
                _annotationChanged = true;
                ataAnno.Annotations.CreateAnnotation(new WpfReferencedImageAnnotation(fileName, new Point(0, 0), null, new Point(0, 0)));
            }
        }

        public ICommand ReferencedImageCommand => new SimpleCommand
        {
            CanExecuteDelegate = x => AnnotationEnabled(),
            ExecuteDelegate = x => AddReferencedImage()
        };

        /*****************************************************/
        private void AddRubberStamp()
        {
            _annotationChanged = true;
            // The text comes from _RubberStampText. The current line color is used for both the
            // text and the 2-unit border, and the empty rectangle gets its size when drawn.
            ataAnno.Annotations.CreateAnnotation(new WpfRubberStampAnnotation(_RubberStampText,
                                                                              new AnnotationFont("Verdana", _FontSize),
                                                                              new AnnotationBrush(Dialogs.DrawingColor(_LineColor)),
                                                                              new Rect(0, 0, 0, 0), null,
                                                                              new AnnotationPen(Dialogs.DrawingColor(_LineColor), 2)));
        }

        public ICommand RubberStampCommand => new SimpleCommand
        {
            CanExecuteDelegate = x => AnnotationEnabled(),
            ExecuteDelegate = x => AddRubberStamp()
        };

        /*****************************************************/
        private void AddText()
        {
            _annotationChanged = true;
            // Placeholder text "Text" in Verdana at _FontSize. The line color is used for the text
            // and the fill color for the background.
            WpfTextAnnotation anno = new WpfTextAnnotation("Text", new AnnotationFont("Verdana", _FontSize),
                                                           new AnnotationBrush(Dialogs.DrawingColor(_LineColor)),
                                                           new Rect(0, 0, 0, 0),
                                                           new AnnotationBrush(Dialogs.DrawingColor(_FillColor)), null);
            // The editing settings are copied at creation, as in AddCallout.
            anno.CanEditMirrored = _mirroredTextEditing;
            anno.CanEditRotated = _rotatedTextEditing;
            ataAnno.Annotations.CreateAnnotation(anno);
        }

        public ICommand TextCommand => new SimpleCommand
        {
            CanExecuteDelegate = x => AnnotationEnabled(),
            ExecuteDelegate = x => AddText()
        };

        /*****************************************************/
        public void AddRectangles(string[] coordinates)
        {
            // Each entry must be "x|y|w|h" in integers, for example "10|20|30|40". Convert.ToInt32
            // throws on non-numeric parts, fewer than four parts throws IndexOutOfRangeException,
            // and any extra parts are ignored.
            foreach (var item in coordinates)
            {
                string[] tmp = item.Split('|');
                AddRectangle(Convert.ToInt32(tmp[0]), Convert.ToInt32(tmp[1]), Convert.ToInt32(tmp[2]), Convert.ToInt32(tmp[3]));
            }
        }

        private void AddRectangle(int x, int y, int w, int h)
        {
            // Unlike the drawing tools, this clears the change flag rather than setting it.
            _annotationChanged = false;

            // The rectangle is added straight to CurrentLayer.Items rather than through
            // CreateAnnotation, so a layer must exist and be current first.
            if (ataAnno.Annotations.Layers.Count == 0)
                ataAnno.Annotations.Layers.Add(new WpfLayerAnnotation());
            if (ataAnno.Annotations.CurrentLayer == null)
                ataAnno.Annotations.CurrentLayer = ataAnno.Annotations.Layers[0];

            double Multiplier = 1;
            // Coordinates are scaled only for PDFs rendered at a different resolution than they
            // are saved at.
            if (FileTypes.IsPDF(DisplayFile) && RenderResolution != SaveResolution)
            {
                // Both values are cast to double to avoid integer division. For example, with
                // RenderResolution 200 and SaveResolution 100 the multiplier is 2, so
                // (10,20,30,40) becomes (20,40,60,80).
                Multiplier = (double)RenderResolution / (double)SaveResolution;
                // The casts truncate: at a multiplier of 0.5, an x of 15 becomes 7.
                x = (int)(x * Multiplier);
                y = (int)(y * Multiplier);
                w = (int)(w * Multiplier);
                h = (int)(h * Multiplier);
            }
            // A transparent fill with a green 3-unit outline marks the area without hiding what is
            // underneath.
            WpfRectangleAnnotation rect = new WpfRectangleAnnotation(new Rect(x, y, w, h), new AnnotationBrush(System.Drawing.Color.Transparent),
                new AnnotationPen(System.Drawing.Color.Green, 3));
            ataAnno.Annotations.CurrentLayer.Items.Add(rect);
        }
        /*****************************************************/

        #endregion Annotation properties
    }
}
