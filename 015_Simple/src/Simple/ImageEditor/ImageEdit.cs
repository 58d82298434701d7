/*
 * Edits pages of PDF, TIFF and JPEG documents through an annotation viewer and a file client. It
 * writes a viewer's changes back into one page, deletes or burns annotations, tests pages for
 * annotations, blankness, resolution and colour depth, and applies image commands to single pages,
 * chosen pages or whole batches of files. Multi-page edits usually split the document into one
 * temporary file per page, change those pages, then delete the original and merge the pieces back
 * under its name. The batch methods share the progress fields, the timer, the status text and the
 * cancel flag, and callers can read these between pages. Errors go to the handler given to the
 * constructor, or else a default handler stores them in StatusMessage and LastException.
 */
#pragma warning disable 1591
using System;
using System.IO;
using System.Linq;
using System.Collections;
using System.Diagnostics;
using System.Drawing;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.Codec.Tiff;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.ImageProcessing.Transforms;
using Atalasoft.Imaging.ImageProcessing.Color;
using Atalasoft.Imaging.ImageProcessing.Document;
using Atalasoft.Imaging.ImageProcessing.Filters;
using Atalasoft.Imaging.Wpf;
using Atalasoft.Annotate;
using Atalasoft.Annotate.UI;
using Atalasoft.Annotate.Wpf;
using Atalasoft.Annotate.Exporters;
using Atalasoft.Annotate.Importers;
using Atalasoft.Annotate.Formatters;
using Atalasoft.Utils.Geometry;
using Atalasoft.PdfDoc;
using System.Threading;

namespace Simple.ImageEditor {
    public class ImageEdit {
        /// <summary>
        /// The viewer shown in the UI. SavePdfAnnotations, SaveImage and CheckAndApplyCommand fall
        /// back to it when no viewer or image viewer is passed.
        /// </summary>
        public AtalaAnnotationViewer ataAnno;
        /// <summary>
        /// Off-screen viewer, created on first use, that opens single pages for inspection or
        /// rewriting. DeleteAnnotations and BurnAnnotations set the backing field to null so each
        /// run starts with a new viewer.
        /// </summary>
        private AtalaAnnotationViewer ataTemp { get { if (_ataTemp == null) { _ataTemp = new AtalaAnnotationViewer(); } return _ataTemp; } }
        /// <summary>
        /// Created on first use unless the constructor was given a client. All splitting, merging,
        /// page-count and encoder lookups go through this one instance.
        /// </summary>
        public Simple.FileEditor.Client.FileClient fc { get { if (_fc == null) { _fc = new Simple.FileEditor.Client.FileClient(); } return _fc; } }

        /// <summary>
        /// Default quality. The constructor pushes it to a new client, or replaces it with a
        /// supplied client's own value.
        /// </summary>
        private int _JpegQuality = 90;

        /// <summary>
        /// Each batch method resets and restarts this timer, then reports its elapsed milliseconds
        /// in the final status.
        /// </summary>
        public Stopwatch Timer = new Stopwatch();

        private AtalaAnnotationViewer _ataTemp;
        private Simple.FileEditor.Client.FileClient _fc;

        /// <summary>
        /// Checked between files or pages by the batch loops. Each batch resets it to false when it
        /// starts, so a cancel set before a batch begins is cleared.
        /// </summary>
        private bool _CancelCurrentOp;
        private string[] _filesToProcess;
        public string FileBeingProcessed;

        /// <summary>
        /// Counts files when several are processed, or pages when ProcessMultipleFiles gets a
        /// single file, in which case ProgressMax becomes that file's frame count.
        /// </summary>
        public int CurrentProgress;
        public int ProgressMax;

        private string _StatusMessage;
        public Exception LastException;

        /// <summary>
        /// Callers pass warn and title, but the default handler ignores both.
        /// </summary>
        public delegate void ErrorHandler(Exception ex, bool warn, string title = "");

        private ErrorHandler HandleErr;

        /// <summary>
        /// Reference values for ThumbResolutionCompare and ThumbColorCompare. Nothing in this class
        /// assigns them, so the caller must set them before those comparisons mean anything.
        /// </summary>
        public int PageResolutionX;
        public int PageResolutionY;
        public int ColorBitsPerPixel;

        /// <summary>
        /// Both optional arguments may be null. A missing handler becomes DefaultErrHandler, and a
        /// missing client is created lazily by the fc getter.
        /// </summary>
        public ImageEdit(AtalaAnnotationViewer ataAnnoUI, ErrorHandler ExceptionHandler = null, Simple.FileEditor.Client.FileClient UseThisClient = null) {
            ataAnno = ataAnnoUI;

            if (ExceptionHandler == null) {
                HandleErr = new ErrorHandler(DefaultErrHandler);
            } else {
                HandleErr = ExceptionHandler;
            }

            // A supplied client keeps its own JPEG quality, which this object adopts. A new client
            // instead receives the default 90.
            if (UseThisClient != null) {
                this._fc = UseThisClient;
                this._JpegQuality = fc.JpegQuality;
            } else fc.SetJpegQuality(_JpegQuality);
        }

        public int JpegQuality {
            get { return _JpegQuality; }
            // The setter keeps the local copy and the client's setting equal. Reading the property
            // never queries the client.
            set {
                _JpegQuality = value;
                fc.SetJpegQuality(_JpegQuality);
            }
        }

        public bool CancelCurrentOp {
            get { return _CancelCurrentOp; }
            set {
                // This acts only on a real change. Turning the flag on prefixes the status, so
                // "Processing: a.pdf" becomes "(Cancel Pending) Processing: a.pdf". Turning it off
                // leaves the text alone, and batch methods write _CancelCurrentOp directly,
                // bypassing this prefix.
                if (value != _CancelCurrentOp) {
                    _CancelCurrentOp = value;
                    if (_CancelCurrentOp) {
                        if (string.IsNullOrEmpty(StatusMessage)) StatusMessage = "(Cancel Pending) Finishing last operation";
                        else StatusMessage = "(Cancel Pending) " + StatusMessage;
                    }
                }
            }
        }

        public string StatusMessage {
            get { return this._StatusMessage; }
            set {
                // The value is stored only when it differs from the current text. No change
                // notification is raised here.
                if (value != this._StatusMessage) {
                    this._StatusMessage = value;

                }
            }
        }

        /// <summary>
        /// Replaces the status text with the full exception text and keeps the exception for later
        /// inspection.
        /// </summary>
        private void DefaultErrHandler(Exception ex, bool warn, string title = "") {
            StatusMessage = ex.ToString();
            LastException = ex;
        }

        /// <summary>
        /// Writes the viewer's current layer into an existing PDF file at the given page index,
        /// which is zero-based (SaveImage passes 0 for its one-page file). Existing annotations on
        /// that page are overwritten. Without a current layer the file is not touched. An
        /// InvalidOperationException is swallowed silently, and other failures are reported as
        /// warnings.
        /// </summary>
        private void SavePdfAnnotations(string fileName, int page, AtalaAnnotationViewer av = null) {
            try {
                if (av == null) av = ataAnno;
                if (av.Annotations.CurrentLayer != null) {
                    // The file is opened for read and write because the exporter rewrites the same
                    // stream it reads.
                    using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)) {
                        PdfAnnotationDataExporter pdf = new PdfAnnotationDataExporter();
                        pdf.AlwaysEmbedAnnotationData = false;

                        // Passing the image's pixel size and resolution with AnnotationUnit.Pixel
                        // lets the exporter map viewer pixel coordinates onto the PDF page.
                        Size imageSize = av.ImageViewer.Image.Size;
                        SizeF loc = new SizeF(imageSize.Width, imageSize.Height);
                        Dpi r = av.ImageViewer.Image.Resolution;

                        LayerData ld = (LayerData)av.Annotations.CurrentLayer.CreateDataSnapshot();

                        pdf.OverwriteExistingAnnotations = true;
                        pdf.ExportOver(fs, loc, AnnotationUnit.Pixel, r, ld, page);
                    }
                }
            } catch (InvalidOperationException) {
                return;
            } catch (Exception e) {
                HandleErr(e, true, "Save PDF Annotations");
            }
        }

        private void SaveAsAnnotations() {
            try {
                string FileName = Simple.ControlLibrary.Dialogs.SaveDialog("XMP Data (*.xml)|*.xml|WANG Data (*.wng)|*.wng", "PDF files|*.pdf|TIFF files|*.tif|JPEG files|*.jpg", ".pdf");

                if (!string.IsNullOrEmpty(FileName)) {
                    // The suffix test has no dot, so "notes.xml" and "notes.myxml" both save as
                    // XMP, and every other name saves in WANG format.
                    if (FileName.EndsWith("xml", StringComparison.CurrentCultureIgnoreCase)) {
                        ataAnno.Annotations.Save(FileName, new XmpFormatter());
                    } else {
                        ataAnno.Annotations.Save(FileName, new WangFormatter());
                    }
                }
            } catch (Exception e) {
                HandleErr(e, true, "Save Annotations");
            }
        }

        private void LoadAnnotations() {
            try {
                string FileName = Simple.ControlLibrary.Dialogs.OpenDialog(string.Empty, "XMP Data (*.xml)|*.xml|WANG Data (*.wng)|*.wng", ".xml");

                if (!string.IsNullOrEmpty(FileName)) {
                    // This uses the same suffix rule as saving: a name ending in "xml" loads with
                    // XMP, and anything else loads with WANG.
                    if (FileName.EndsWith("xml", StringComparison.CurrentCultureIgnoreCase)) {
                        ataAnno.Annotations.Load(FileName, new XmpFormatter());
                    } else {
                        ataAnno.Annotations.Load(FileName, new WangFormatter());
                    }
                }
            } catch (Exception e) {
                HandleErr(e, true);
            }
        }

        /// <summary>
        /// Returns one flag per imported annotation layer, true when that layer's Size is not
        /// empty. PDFs use the PDF importer, and TIFF and JPEG files use the XMP importer. The
        /// result is null for other file types or when any exception occurs, because the catch
        /// discards all errors.
        /// </summary>
        public bool[] PagesWithAnnotations(string FileName) {
            bool[] results = null;
            try {
                if (Simple.FileFunctions.FileTypes.IsInType(FileName, "pdf", "tif", "jpg,jpe")) {
                    using (AtalaFileStream fs = new AtalaFileStream(FileName, FileMode.Open, FileAccess.Read)) {
                        AnnotationDataCollection data;
                        if (Simple.FileFunctions.FileTypes.IsInType(FileName, "pdf")) {
                            PdfAnnotationDataImporter pdf = new PdfAnnotationDataImporter(fs);
                            data = pdf.Import();
                        } else {
                            XmpAnnotationDataImporter xmp = new XmpAnnotationDataImporter(fs);
                            data = xmp.Import();
                        }
                        // Index i of the result matches data[i] in the imported collection.
                        results = new bool[data.Count];
                        for (int i = 0; i < results.Length; i++) {
                            if (data[i].Size.IsEmpty)
                                results[i] = false;
                            else
                                results[i] = true;
                        }
                    }
                }
            } catch { }
            return results;
        }

        /// <summary>
        /// Removes every annotation from each page of a PDF, TIFF or JPEG file. The file is split
        /// into per-page temporary files. Each page is opened from the original stream and cleared,
        /// then saved over its own temporary file. Finally the original is deleted and the pieces
        /// are merged back under its name. Pages with no layers keep the temporary file that
        /// SplitFile produced. If the operation is cancelled, the loop stops, but all split pages
        /// are still merged, so no page is lost.
        /// </summary>
        public void DeleteAnnotations(string FileName) {
            try {
                Simple.FileFunctions.Files.WaitForFileInUse(FileName);
                _ataTemp = null;

                if (Simple.FileFunctions.FileTypes.IsInType(FileName, "pdf", "tif", "jpg,jpe")) {

                    string tempFile = Simple.FileFunctions.Files.TempFileExt(Simple.FileFunctions.FileTypes.GetFileExtension(FileName), "Simple Software");
                    string[] tempFiles = fc.SplitFile(FileName, tempFile);

                    using (FileStream sourceFile = new FileStream(FileName, FileMode.Open, FileAccess.ReadWrite)) {
                        int pageCount = fc.GetPageCount(sourceFile, Simple.FileFunctions.FileTypes.GetFileType(FileName));

                        for (int i = 0; i < pageCount; i++) {
                            if (_CancelCurrentOp) break;

                            // Open reads the page from the shared stream, so the stream must be
                            // rewound before each page.
                            sourceFile.Position = 0;
                            ataTemp.Open(sourceFile, i);
                            if (ataTemp.Annotations.Layers.Count > 0) {
                                // Removing index 0 until the count reaches zero empties the layer
                                // without skipping items as indices shift.
                                while (ataTemp.Annotations.CurrentLayer.Items.Count > 0) {
                                    ataTemp.Annotations.CurrentLayer.Items.RemoveAt(0);
                                }

                                ataTemp.Save(tempFiles[i], fc.GetImageEncoder(FileName));
                            }
                        }
                    }
                    // The original must be deleted before MergeFile writes a file with the same
                    // name.
                    File.Delete(FileName);
                    fc.MergeFile(tempFiles, FileName, true);
                }
            } catch (Exception ex) {
                HandleErr(ex, true, "Delete Annotations");
            }
        }

        /// <summary>
        /// Uses the same split, edit and merge flow as DeleteAnnotations. Pages that have
        /// annotations are burned into the image pixels, and their annotation items are then
        /// removed so they do not also remain as editable overlays. Errors are swallowed without
        /// calling the handler. Unsupported file types still return true, because nothing throws.
        /// </summary>
        public bool BurnAnnotations(string FileName) {
            bool retVal = false;
            try {
                Simple.FileFunctions.Files.WaitForFileInUse(FileName);
                _ataTemp = null;

                if (Simple.FileFunctions.FileTypes.IsInType(FileName, "pdf", "tif", "jpg,jpe")) {

                    string tempFile = Simple.FileFunctions.Files.TempFileExt(Simple.FileFunctions.FileTypes.GetFileExtension(FileName), "Simple Software");
                    string[] tempFiles = fc.SplitFile(FileName, tempFile);

                    using (FileStream sourceFile = new FileStream(FileName, FileMode.Open, FileAccess.ReadWrite)) {
                        int pageCount = fc.GetPageCount(sourceFile, Simple.FileFunctions.FileTypes.GetFileType(FileName));

                        for (int i = 0; i < pageCount; i++) {
                            if (_CancelCurrentOp) break;

                            sourceFile.Position = 0;
                            ataTemp.Open(sourceFile, i);
                            if (ataTemp.Annotations.CountAnnotations() > 0) {
                                // Burn must run before the items are removed, or there would be
                                // nothing to render into the page.
                                ataTemp.Burn();

                                while (ataTemp.Annotations.CurrentLayer.Items.Count > 0) {
                                    ataTemp.Annotations.CurrentLayer.Items.RemoveAt(0);
                                }

                                ataTemp.Save(tempFiles[i], fc.GetImageEncoder(tempFiles[i]));
                            }
                        }
                    }
                    File.Delete(FileName);
                    fc.MergeFile(tempFiles, FileName, true);
                }
                // retVal starts as false and is set to true only when the burn completes, so
                // failures return false.
                retVal = true;
            } catch { }
            return retVal;
        }

        /// <summary>
        /// Opens the frame in the off-screen viewer and reports whether it holds any annotations.
        /// The loaded image is disposed afterwards. Any failure, including an unsupported file
        /// type, returns false.
        /// </summary>
        public bool PageHasAnnotation(Simple.FileEditor.FileFramePair index) {
            bool results = false;
            try {
                if (Simple.FileFunctions.FileTypes.IsInType(index.FileName, "tif", "jpg,jpe", "pdf")) {
                    ataTemp.Open(index.FileName, index.Frame);
                    if (ataTemp.Annotations.CountAnnotations() > 0) results = true;
                    ataTemp.ImageViewer.Image.Dispose();
                }
            } catch { }
            return results;
        }

        private LayerCollection ConvertToLayerCollection(AnnotationDataCollection data) {
            LayerCollection results = new LayerCollection();
            // Each layer's data is wrapped in a LayerAnnotation, and its UI objects are built from
            // an empty factory collection before the layer is added.
            foreach (LayerData ld in (data as CollectionBase)) {
                LayerAnnotation la = new LayerAnnotation(ld);
                la.CreateAnnotationUIObjects(new AnnotationUIFactoryCollection());
                results.Add(la);
            }
            return results;
        }

        //Saves changes done to an image that are stored in the 
        //actively referenced viewer control
        //SourceFile: File being used as source.
        //PageNumber: the page within SourceFile to replace.
        //av: The viewer you are grabbing the changes out of and saving to the file
        //fs: The stream to read the source document from instead of SourceFile
        //DestFile: If this needs to be saved to another location
        public void SaveImage(string SourceFile, int PageNumber, AtalaAnnotationViewer av = null, AtalaFileStream fs = null, string DestFile = "", bool ForceReplace = false) {
            // A stream supplied by the caller is read but never closed here. Without one, the TIFF
            // branch opens and closes its own stream on SourceFile.
            bool usethesestreams = fs != null;
            try {
                if (av == null) av = ataAnno;
                ImageEncoder enc = fc.GetImageEncoder(SourceFile);

                // If no encoder exists for the source type, the method does nothing.
                if (enc != null) {
                    Simple.FileFunctions.FileTypes.DocFileTypes fileType = Simple.FileFunctions.FileTypes.GetFileType(SourceFile);

                    string tempFile;
                    // Without DestFile, output goes to a temporary file that is moved over
                    // SourceFile at the end. With DestFile, output is written there directly and
                    // SourceFile is left unchanged.
                    if (string.IsNullOrEmpty(DestFile)) tempFile = Simple.FileFunctions.Files.TempFileExt(Simple.FileFunctions.FileTypes.GetFileExtension(SourceFile), "Simple Software");
                    else tempFile = DestFile;

                    switch (fileType) {
                        // The viewer is saved to a one-frame TIFF, which is read back and placed
                        // into the parsed source at index PageNumber - 1. For example, PageNumber
                        // 3 replaces tf.Images[2]. The whole document is then saved to tempFile.
                        case Simple.FileFunctions.FileTypes.DocFileTypes.TIFF:
                            TiffFile tf = new TiffFile();
                            TiffFile tf2 = new TiffFile();

                            string tempViewerOutput = Simple.FileFunctions.Files.TempFileExt("tif", "Simple Software");
                            av.Save(tempViewerOutput, enc);
                            using (FileStream fin = new FileStream(tempViewerOutput, FileMode.Open, FileAccess.Read)) {
                                tf2.Read(fin);

                                Simple.FileFunctions.Files.WaitForFileInUse(SourceFile);
                                if (!usethesestreams) fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.ReadWrite);
                                tf.Read(fs);
                                tf.Images[PageNumber - 1] = tf2.Images[0];
                                tf.Save(tempFile);
                                if (!usethesestreams) fs.Close();
                            }
                            File.Delete(tempViewerOutput);
                            break;
                        // A one-page PDF for the edited page is built first. It comes from the
                        // supplied stream's page, from a direct copy of a native PDF page, or from
                        // the viewer's saved image. The viewer's annotations are then exported
                        // onto its page 0. Finally every source page is copied, except index
                        // PageNumber - 1, which comes from the one-page file. For a 5-page source
                        // and PageNumber 2, the output is pages 1, new, 3, 4 and 5.
                        case Simple.FileFunctions.FileTypes.DocFileTypes.PDF:
                            string tempViewerOutput2 = Simple.FileFunctions.Files.TempFileExt("pdf", "Simple Software");

                            if (usethesestreams) {
                                PdfDocument fs2 = new PdfDocument(fs);
                                PdfDocument pagefile = new PdfDocument();
                                pagefile.Pages.Add(fs2.Pages[PageNumber - 1]);
                                pagefile.Save(tempViewerOutput2);
                                pagefile.Close();
                            } else if (fc.IsNativePDFPage(SourceFile, PageNumber) && !ForceReplace) {
                                fc.SavePDFPage(SourceFile, tempViewerOutput2, PageNumber);
                            } else {
                                av.Save(tempViewerOutput2, enc);
                            }

                            // The annotations are exported in both branches, so even a copied
                            // native page carries the viewer's current annotation layer.
                            SavePdfAnnotations(tempViewerOutput2, 0, av);

                            PdfDocument fs3 = null;
                            PdfDocument fs4 = new PdfDocument();
                            if (usethesestreams) {
                                fs3 = new PdfDocument(fs);
                            } else {
                                fs3 = new PdfDocument(SourceFile);
                            }

                            PdfDocument tempfile = new PdfDocument(tempViewerOutput2);

                            for (int i = 0; i < fs3.Pages.Count; i++) {
                                if (i == PageNumber - 1) fs4.Pages.Add(tempfile.Pages[0]);
                                else fs4.Pages.Add(fs3.Pages[i]);
                            }

                            fs4.Save(tempFile);
                            fs4.Close();
                            tempfile.Close();
                            File.Delete(tempViewerOutput2);

                            if (!usethesestreams) fs3.Close();

                            break;
                        default:
                            // All other types hold a single image, which is written straight from
                            // the image viewer with the source's encoder.
                            av.ImageViewer.Save(tempFile, enc);
                            break;
                    }

                    if (string.IsNullOrEmpty(DestFile)) Simple.FileFunctions.Files.Move(tempFile, SourceFile, true, true);
                }
            } catch (Exception ex) {
                // Failures here are reported with warn set to false.
                HandleErr(ex, false);
            }
        }

        /// <summary>
        /// Builds a quadrilateral from the four corners of the annotation's Bounds and passes them
        /// in bottom-left, bottom-right, top-left, top-right order. The bottom corners use Y minus
        /// Height.
        /// </summary>
        private static QuadrilateralF BoundingQuad(AnnotationUI anno) {
            PointF topleft = new PointF(anno.Bounds.X, anno.Bounds.Y);
            PointF topright = new PointF(anno.Bounds.X + anno.Bounds.Width, anno.Bounds.Y);
            PointF bottomleft = new PointF(anno.Bounds.X, anno.Bounds.Y - anno.Bounds.Height);
            PointF bottomright = new PointF(anno.Bounds.X + anno.Bounds.Width, anno.Bounds.Y - anno.Bounds.Height);
            QuadrilateralF bounds = new QuadrilateralF(bottomleft, bottomright, topleft, topright);
            return bounds;
        }

        /// <summary>
        /// Loads one frame and runs blank-page detection on any pixel format, with border removal.
        /// Unlike the thumb comparisons, exceptions from loading or detection reach the caller.
        /// </summary>
        public bool PageIsBlank(Simple.FileEditor.FileFramePair index) {
            BlankPageDetectionCommand bpdc = new BlankPageDetectionCommand();
            bpdc.ApplyToAnyPixelFormat = true;
            bpdc.RemoveBorder = true;
            bpdc.SpeedFactor = RunSpeed.Normal;
            BlankPageDetectionResults results = null;

            using (AtalaImage img = new AtalaImage(index.FileName, index.Frame)) {
                results = (BlankPageDetectionResults)bpdc.Apply(img);
            }
            return results.IsImageBlank;
        }

        private int ConvertRes(int res) {
            // Resolutions whose decimal digits end in 99 are raised by one: 199 becomes 200, 299
            // becomes 300 and 99 becomes 100, while 200 is returned unchanged.
            if (res.ToString().EndsWith("99")) return ++res;
            return res;
        }

        public bool ThumbResolutionCompare(Simple.FileEditor.FileFramePair index) {
            try {
                bool retVal = false;
                using (AtalaImage img = new AtalaImage(index.FileName, index.Frame)) {
                    // Each axis is truncated to int before ConvertRes, so 199.6 becomes 199 and
                    // then 200. Both axes must match the reference values, which are not adjusted
                    // themselves.
                    retVal = (ConvertRes((int)img.Resolution.X) == PageResolutionX && ConvertRes((int)img.Resolution.Y) == PageResolutionY);
                }
                return retVal;
            } catch {
                return false;
            }
        }

        public bool ThumbColorCompare(Simple.FileEditor.FileFramePair index) {
            try {
                bool retVal = false;
                using (AtalaImage img = new AtalaImage(index.FileName, index.Frame)) {
                    // True only when the frame's bit depth equals ColorBitsPerPixel exactly. Any
                    // failure to load the frame gives false.
                    retVal = (img.ColorDepth == ColorBitsPerPixel);
                }
                return retVal;
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Returns an empty string on success or when there is no image to work on. If the pixel
        /// format is unsupported, it returns a message built from the command's type name and the
        /// format's enum name. If applying the command throws, it reports the error and returns the
        /// exception message. ProcessFilePage discards whatever this returns.
        /// </summary>
        public string CheckAndApplyCommand(ImageCommand cmd, AtalaImageViewer Viewer) {
            try {
                if (Viewer == null) Viewer = ataAnno.ImageViewer;

                if (Viewer == null || Viewer.Image == null) return string.Empty;

                if (!cmd.IsPixelFormatSupported(Viewer.Image.PixelFormat)) {
                    string errMsg = cmd.GetType().Name + " can't be applied to an image of type " + Enum.GetName(typeof(PixelFormat), Viewer.Image.PixelFormat) + ".";
                    return errMsg;
                } else {
                    Viewer.ApplyCommand(cmd);
                }
                return string.Empty;
            } catch(Exception ex) {
                HandleErr(ex, true, "Apply Image Processing Command");
                return ex.Message;
            }
        }

        /// <summary>
        /// Applies a command to one page, with PageNumber one-based. A natively PDF page is not
        /// rasterized: only RotateCommand is handled, by rotating a one-page copy and replacing
        /// that page in DestFile, and any other command returns a skipping message. A raster page
        /// is opened in the viewer at index PageNumber - 1, and the command is applied. The result
        /// is then saved in place through SaveImage when SourceFile equals DestFile, or written
        /// with enc to TempFile otherwise. Each stage swallows its own exceptions.
        /// </summary>
        public string ProcessFilePage(ImageCommand command, AtalaAnnotationViewer av, string SourceFile, int PageNumber, string DestFile, ImageEncoder enc, int resX = 200, int resY = 200) {
            string retMessage = string.Empty;

            string TempFile = Simple.FileFunctions.Files.TempFileExt(Simple.FileFunctions.FileTypes.GetFileExtension(SourceFile), "Simple Software");

            if (fc.IsNativePDFPage(SourceFile, PageNumber)) {
                //Handle PDFs without rasterization
                try {
                    PDFEdit.PDFTransforms pdf = new PDFEdit.PDFTransforms();
                    fc.SavePDFPage(SourceFile, TempFile, PageNumber);

                    if (command is RotateCommand) {
                        RotateCommand r = (RotateCommand)command;
                        pdf.RotatePages(TempFile, TempFile, (int)r.Angle, 1);

                        fc.ReplacePDFPage(TempFile, DestFile, 1, PageNumber);
                        File.Delete(TempFile);
                    } else
                        return "Page " + PageNumber.ToString() + " is not a scanned image -- skipping.";
                } catch { }
            } else {
                av.Open(SourceFile, PageNumber - 1);

                if (command is ResampleCommand) {
                    try {
                        // Scale factors are the target dpi over the current dpi, using
                        // floating-point division. At 300 dpi with a target of 200, a 2550 x 3300
                        // page becomes 1700 x 2200, and its resolution is then set to 200 so the
                        // metadata matches the new pixel count.
                        float newResX = (float)(resX / av.ImageViewer.Image.Resolution.X);
                        float newResY = (float)(resY / av.ImageViewer.Image.Resolution.Y);

                        // When both factors are exactly 1, no resample happens, but the page is
                        // still saved below.
                        if (newResX != 1 || newResY != 1) {
                            Size newSize = new Size((int)(av.ImageViewer.Image.Width * newResX), (int)(av.ImageViewer.Image.Height * newResY));
                            Dpi newDpi = new Dpi(resX, resY, av.ImageViewer.Image.Resolution.Units);
                            ResampleCommand resample = new ResampleCommand(newSize);
                            CheckAndApplyCommand(resample, av.ImageViewer);
                            av.ImageViewer.Image.Resolution = newDpi;
                        }

                        if (SourceFile == DestFile) SaveImage(SourceFile, PageNumber, av);
                        else av.Save(TempFile, enc);


                    } catch { }
                } else {
                    try {
                        CheckAndApplyCommand(command, av.ImageViewer);
                        if (SourceFile == DestFile) SaveImage(SourceFile, PageNumber, av);
                        else av.Save(TempFile, enc);
                    } catch { }
                }
            }

            if (SourceFile != DestFile) {
                try {
                    // Page 1 starts DestFile afresh by replacing it with TempFile. Later pages are
                    // appended, and only this path sets the "Success" or failure message.
                    if (PageNumber == 1) {
                        File.Delete(DestFile);
                        File.Move(TempFile, DestFile);
                    } else {
                        if (fc.AppendFiles(TempFile, DestFile)) retMessage = "Success";
                        else retMessage = "Failed to save file: " + DestFile;

                        File.Delete(TempFile);
                    }
                } catch { }
            }

            return retMessage;
        }

        /// <summary>
        /// Runs the supplied function on each file in order. A false return sets the cancel flag,
        /// so the remaining files are skipped. Frame counts are summed only for the final "N pages
        /// processed" status. The cleanup after the try block runs even when an exception is
        /// reported.
        /// </summary>
        public void ProcessMultipleFiles(Func<string, bool> FileFunction, string[] filenames) {
            try {
                int framecount = 0;

                _CancelCurrentOp = false;

                Timer.Reset();
                Timer.Start();
                CurrentProgress = 0;
                ProgressMax = filenames.Count();
                _filesToProcess = filenames;

                int pagecount = 0;

                foreach (string file in filenames) {
                    if (_CancelCurrentOp) break;
                    FileBeingProcessed = file;
                    StatusMessage = "Processing: " + FileBeingProcessed;

                    // Frame count is taken from the decoder's image info for frame 0 of the file.
                    framecount = RegisteredDecoders.GetImageInfo(file, 0).FrameCount;
                    pagecount += framecount;

                    if (!FileFunction(file)) _CancelCurrentOp = true;
                    CurrentProgress++;
                }
                StatusMessage = pagecount.ToString() + " pages processed in " + Simple.FileFunctions.Strings.ConvertMSToSeconds(Timer.ElapsedMilliseconds) + " seconds";
                // When the batch was cancelled, or stopped by a false return from the function,
                // the status gains a "(CANCELED)" prefix.
                if (_CancelCurrentOp) StatusMessage = "(CANCELED) " + StatusMessage;
            } catch (Exception ex) {
                HandleErr(ex, true, "Process Files");
            }

            FileBeingProcessed = string.Empty;
            _filesToProcess = null;
            Timer.Stop();
        }

        /// <summary>
        /// Applies one command to every page of each file and replaces the file with the result. A
        /// single shared off-screen viewer is reused for all pages. With a single file (datakeep),
        /// progress counts pages, and the page loops stop on cancel. With several files, progress
        /// counts files, and a cancel takes effect at the next file.
        /// </summary>
        public void ProcessMultipleFiles(ImageCommand command, string[] filenames, int resX, int resY) {
            try {
                string TempFile = string.Empty;
                int framecount = 0;

                _CancelCurrentOp = false;

                Timer.Reset();
                Timer.Start();

                CurrentProgress = 0;
                bool datakeep = filenames.Count() == 1;
                ProgressMax = filenames.Count();
                _filesToProcess = filenames;

                AtalaAnnotationViewer av = new AtalaAnnotationViewer();
                ImageEncoder enc = null;

                int pagecount = 0;

                foreach (string file in filenames) {
                    if (_CancelCurrentOp) break;
                    FileBeingProcessed = file;
                    StatusMessage = "Processing: " + FileBeingProcessed;

                    framecount = RegisteredDecoders.GetImageInfo(file, 0).FrameCount;
                    pagecount += framecount;

                    if (datakeep) ProgressMax = framecount;
                    enc = fc.GetImageEncoder(file);
                    TempFile = Simple.FileFunctions.Files.TempFileExt(Simple.FileFunctions.FileTypes.GetFileExtension(file), "Simple Software");

                    // Files of more than 5000 frames are split into one file per page. Each piece
                    // is processed in place as page 1 of itself, and the pieces are then merged
                    // into TempFile.
                    if (framecount > 5000) {
                        StatusMessage = "Splitting large file";

                        string[] tempFiles = fc.SplitFile(file, TempFile);
                        File.Delete(TempFile);

                        StatusMessage = "Processing pages in " + FileBeingProcessed;
                        foreach (string fileToProcess in tempFiles) {
                            if (_CancelCurrentOp) if (datakeep) break;
                            ProcessFilePage(command, av, fileToProcess, 1, fileToProcess, enc, resX, resY);
                            if (datakeep) CurrentProgress++;
                        }

                        StatusMessage = "Creating output file";
                        fc.MergeFile(tempFiles, TempFile, true);
                    } else {
                        // Otherwise each page is written to its own unique path derived from
                        // TempFile. The pages are then joined according to type: PDFs with
                        // PdfDocument.Combine, a single page of a non-TIFF type by a plain copy,
                        // and everything else as a TIFF.
                        string[] temppages = new string[framecount];

                        for (int i = 1; i <= framecount; i++) {
                            if (_CancelCurrentOp) if (datakeep) break;

                            //Runs through each page of the file and applies the function
                            temppages[i - 1] = Simple.FileFunctions.Files.UniqueFile(TempFile);
                            ProcessFilePage(command, av, file, i, temppages[i - 1], enc, resX, resY);
                            if (datakeep) CurrentProgress++;
                        }

                        StatusMessage = "Creating Output File";
                        // TempFile is deleted first so the combine or copy step can create it
                        // anew.
                        File.Delete(TempFile);
                        if (Simple.FileFunctions.FileTypes.IsInType(TempFile, "pdf")) {
                            PdfDocument.Combine(TempFile, temppages);
                        } else if (framecount == 1 && !Simple.FileFunctions.FileTypes.IsTIFF(TempFile)) {
                            // A single page of a one-page type (JPEG, PNG) keeps its own encoding.
                            File.Copy(temppages[0], TempFile);
                        } else {
                            TiffDocument.Combine(TempFile, temppages);
                        }

                        foreach (string tf in temppages) {
                            File.Delete(tf);
                        }
                    }

                    // The original is replaced only when an output file was produced, so a failed
                    // combine leaves the source file as it was.
                    if (File.Exists(TempFile)) Simple.FileFunctions.Files.Move(TempFile, file, true, true);
                    if (!datakeep) CurrentProgress++;
                }
                StatusMessage = pagecount.ToString() + " pages processed in " + Simple.FileFunctions.Strings.ConvertMSToSeconds(Timer.ElapsedMilliseconds) + " seconds";
                if (_CancelCurrentOp) StatusMessage = "(CANCELED) " + StatusMessage;
            } catch (Exception ex) {
                HandleErr(ex, true, "Process Files");
            }

            FileBeingProcessed = string.Empty;
            _filesToProcess = null;
            Timer.Stop();
        }

        /// <summary>
        /// Applies a command to the listed frames, where Frame is zero-based and is passed on as
        /// Frame + 1. Above 100 entries, the file of the first pair is split, each listed frame is
        /// processed in its piece, and the pieces are merged back over that file. Up to 100
        /// entries, each page is processed in place in its own file. Because source and destination
        /// are the same, SaveImage picks the encoder, so enc can stay null.
        /// </summary>
        public void ProcessPages(ImageCommand command, Simple.FileEditor.FileFramePair[] framelist, int resX, int resY) {
            try {
                Timer.Reset();
                Timer.Start();

                CurrentProgress = 0;
                _CancelCurrentOp = false;
                ProgressMax = framelist.Count();

                AtalaAnnotationViewer av = new AtalaAnnotationViewer();
                ImageEncoder enc = null;

                int pagecount = framelist.Count();

                if (pagecount > 100) {
                    StatusMessage = "Splitting large file";

                    string TempFile = Simple.FileFunctions.Files.TempFileExt(Simple.FileFunctions.FileTypes.GetFileExtension(framelist[0].FileName), "Simple Software");
                    string[] tempFiles = fc.SplitFile(framelist[0].FileName, TempFile);

                    FileBeingProcessed = framelist[0].FileName;

                    StatusMessage = "Processing pages in " + FileBeingProcessed;

                    foreach (Simple.FileEditor.FileFramePair pag in framelist) {
                        if (_CancelCurrentOp) break;
                        // In the split path every pair is looked up in the pieces of
                        // framelist[0].FileName, using its Frame as the index into tempFiles.
                        ProcessFilePage(command, av, tempFiles[pag.Frame], 1, tempFiles[pag.Frame], enc, resX, resY);
                        CurrentProgress++;
                    }

                    StatusMessage = "Creating output file";
                    fc.MergeFile(tempFiles, FileBeingProcessed, true);
                } else
                    foreach (Simple.FileEditor.FileFramePair pag in framelist) {
                        if (_CancelCurrentOp) break;
                        FileBeingProcessed = pag.FileName;
                        ProcessFilePage(command, av, pag.FileName, pag.Frame + 1, pag.FileName, enc, resX, resY);
                        CurrentProgress++;
                    }

                // Unlike the file batches, this status never carries a "(CANCELED)" prefix.
                StatusMessage = pagecount.ToString() + " pages processed in " + Simple.FileFunctions.Strings.ConvertMSToSeconds(Timer.ElapsedMilliseconds) + " seconds";
            } catch (Exception ex) {
                HandleErr(ex, true, "Process Pages");
            }

            // Cleanup runs after the try block, so the progress state is cleared even when an
            // exception was reported.
            FileBeingProcessed = string.Empty;
            _filesToProcess = null;
            Timer.Stop();
        }
    }
}
#pragma warning restore 1591
