using Atalasoft.Annotate;
using Atalasoft.Annotate.Exporters;
using Atalasoft.Annotate.Formatters;
using Atalasoft.Annotate.Importers;
using Atalasoft.Annotate.Renderer;
using Atalasoft.Annotate.Wpf;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.Codec.Tiff;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.ImageProcessing.Document;
using Atalasoft.Imaging.ImageProcessing.Transforms;
using Atalasoft.Imaging.Metadata;
using Atalasoft.Imaging.WinControls;
using Atalasoft.Pdf.TextExtract;
using Atalasoft.PdfDoc;
using Atalasoft.Utils.Geometry;
using Simple.ControlLibrary;
using Simple.FileEditor;
using Simple.FileFunctions;
using Simple.PDFEdit;
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Windows.Media;

namespace Simple.ImageEdit
{
    public class AnnoEditor : FileClient
    {
        #region local properties
        public AtalaAnnotationViewer ataAnno;
        public ThumbnailView ataThumbPage;
        public ThumbnailView ataThumbFolder;
        AtalaAnnotationViewer _ataTemp;
        public int PageResolutionX;
        public int PageResolutionY;
        public int ColorBitsPerPixel;
        private PdfDocumentSearch _pdfSearch;
        private Atalasoft.Annotate.Pdf.PdfMarkupType _PdfMarkup;
        private System.Windows.Media.Color _FillColor = Colors.LightYellow;
        private string _SearchTerm = string.Empty;
        public bool NewSearch = true;
        public int SearchPageNumber = 1;
        private bool _SearchRegEx;
        /// <summary>
        /// Created on first use and reset to null by operations that need a fresh viewer.
        /// </summary>
        private AtalaAnnotationViewer ataTemp
        {
            get
            {
                if (_ataTemp == null)
                {
                    _ataTemp = new AtalaAnnotationViewer();
                }
                return _ataTemp;
            }
        }
        #endregion

        public AnnoEditor(AtalaAnnotationViewer ataAnnoUI = null, ThumbnailView ataThumbPageUI = null, ThumbnailView ataThumbFolderUI = null, ErrorHandler ExceptionHandler = null)
        {
            ataAnno = ataAnnoUI;
            ataThumbPage = ataThumbPageUI;
            ataThumbFolder = ataThumbFolderUI;
            if (ExceptionHandler != null)
            {
                HandleErr += ExceptionHandler;
            }
        }
        #region annotate functions
        //saves the CURRENT file with the annotations
        void SavePdfAnnotations(string fileName, int page, AtalaAnnotationViewer av = null)
        {
            try
            {
                if (av == null)
                {
                    av = ataAnno;
                }
                using (FileStream atalaFilestream = new FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))
                {
                    PdfAnnotationDataExporter exporter = new PdfAnnotationDataExporter { AlwaysEmbedAnnotationData = false };
                    Size size = av.ImageViewer.Image.Size;
                    SizeF imageSize = new SizeF((float)size.Width, (float)size.Height);
                    Dpi resolution = av.ImageViewer.Image.Resolution;
                    LayerData data = null;
                    if (av.Annotations.CurrentLayer != null)
                        data = (LayerData)((WpfAnnotationUI)av.Annotations.CurrentLayer).CreateDataSnapshot();
                    else data = new LayerData();
                    exporter.OverwriteExistingAnnotations = true;
                    exporter.ExportOver(atalaFilestream, imageSize, AnnotationUnit.Pixel, resolution, data, page);
                }
            }
            catch (InvalidOperationException ex)
            {
                // InvalidOperationException during export is swallowed without reporting, unlike
                // other errors.
                int l = ex.Message.Length;
            }
            catch (Exception anException)
            {
                HandleErr(anException, true, "Save PDF Annotations");
            }
        }
        void SaveAsAnnotations()
        {
            try
            {
                string fileToSave = Dialogs.SaveDialog(string.Empty, "XMP Data (*.xml)|*.xml|WANG Data (*.wng)|*.wng", ".xml");
                if (!string.IsNullOrEmpty(fileToSave))
                {
                    // The .xml files offered by the filter are XMP data; any other name goes to the
                    // WANG formatter.
                    if (fileToSave.EndsWith("xml", StringComparison.CurrentCultureIgnoreCase))
                    {
                        ataAnno.Annotations.Save(fileToSave, new XmpFormatter());
                    }
                    else
                    {
                        ataAnno.Annotations.Save(fileToSave, new WangFormatter());
                    }
                }
            }
            catch (Exception anException)
            {
                HandleErr(anException, true, "Save Annotations");
            }
        }
        void LoadAnnotations()
        {
            try
            {
                string fileToOpen = Dialogs.OpenDialog(string.Empty, "XMP Data (*.xml)|*.xml|WANG Data (*.wng)|*.wng", ".xml");
                if (!string.IsNullOrEmpty(fileToOpen))
                {
                    if (fileToOpen.EndsWith("xml", StringComparison.CurrentCultureIgnoreCase))
                    {
                        ataAnno.Annotations.Load(fileToOpen, new XmpFormatter());
                    }
                    else
                    {
                        ataAnno.Annotations.Load(fileToOpen, new WangFormatter());
                    }
                }
            }
            catch (Exception anException)
            {
                HandleErr(anException, true, "");
            }
        }

        public bool[] PagesWithAnnotations(string FileName)
        {
            bool[] returnValue = null;
            try
            {
                if (FileTypes.IsInType(FileName, "pdf", "tif", "jpg,jpe"))
                {
                    using (AtalaFileStream afs = new AtalaFileStream(FileName, FileMode.Open, FileAccess.Read))
                    {
                        AnnotationDataCollection adc;
                        if (FileTypes.IsInType(FileName, "pdf"))
                        {
                            adc = new PdfAnnotationDataImporter(afs).Import();
                        }
                        else
                        {
                            adc = new XmpAnnotationDataImporter(afs).Import();
                        }
                        // One flag per imported annotation page; a page with empty size counts as
                        // having no annotations.
                        returnValue = new bool[adc.Count];
                        for (int i = 0; i < returnValue.Length; i++)
                        {
                            if (adc[i].Size.IsEmpty)
                            {
                                returnValue[i] = false;
                            }
                            else
                            {
                                returnValue[i] = true;
                            }
                        }
                    }
                }
            }
            catch
            {

            }
            // Returns null when the type is not supported or any failure occurs, so callers must
            // check for null before indexing.
            return returnValue;
        }
        public bool[] PagesThatAreBlank(string FileName)
        {
            bool[] returnValue = null;
            try
            {
                if (FileTypes.IsInType(FileName, "pdf", "tif", "jpg,jpe"))
                {
                    using (AtalaFileStream afs = new AtalaFileStream(FileName, FileMode.Open, FileAccess.Read))
                    {
                        int frames = GetPageCount(afs);
                        returnValue = new bool[frames];
                        for (int i = 0; i < frames; i++)
                        {
                            // Each frame is decoded from the start of the stream, so the shared
                            // stream is rewound before every page.
                            afs.Seek(0L, SeekOrigin.Begin);
                            using (AtalaImage ai = new AtalaImage(afs, i))
                            {
                                returnValue[i] = PageIsBlank(ai);
                            }
                        }
                    }
                }
            }
            catch
            {

            }
            return returnValue;
        }
        /// <summary>
        /// This routine removes all annotations from the selected file, page by page.
        /// </summary>
        /// <param name="FileName">File to remove annotations from.</param>
        public void DeleteAnnotations(string FileName)
        {
            try
            {
                FileFunctions.Files.WaitForFileInUse(FileName, 1000, 100);
                // Drops the cached viewer so the lazy property creates a fresh one for this file.
                _ataTemp = null;
                if (FileTypes.IsInType(FileName, "pdf", "tif", "jpg,jpe"))
                {
                    string tf = Files.TempFileExt(FileTypes.GetFileExtension(FileName), "Brightfield Labs");
                    // Pages are processed as separate single-page files and then merged back over
                    // the original name.
                    string[] fn = SplitFile(FileName, tf);
                    foreach (string f in fn)
                    {
                        ataTemp.Open(f);
                        if (ataTemp.Annotations.Layers.Count > 0)
                        {
                            ataTemp.Annotations.Layers.Clear();
                            SavePdfAnnotations(f, 0, ataTemp);
                        }
                    }
                    // The original is deleted before the merge; if MergeFile fails, only the split
                    // page files remain.
                    File.Delete(FileName);
                    MergeFile(fn, FileName, true);
                }
            }
            catch (Exception anException)
            {
                HandleErr(anException, true, "Delete Annotations");
            }

        }

        /// <summary>
        /// This routines bakes/burns the annotations into the file, page by page.
        /// </summary>
        /// <param name="FileName">The file to burn in the annotations to.</param>
        /// <returns>true or false indicating the success of the operation.</returns>
        public bool BurnAnnotations(string FileName)
        {
            bool returnValue = false;
            try
            {
                FileFunctions.Files.WaitForFileInUse(FileName, 1000, 100);
                _ataTemp = null;
                // This local viewer hides the ataTemp property for the rest of the method.
                Atalasoft.Annotate.UI.AnnotateViewer ataTemp = new Atalasoft.Annotate.UI.AnnotateViewer();
                if (FileTypes.IsInType(FileName, "pdf", "tif", "jpg,jpe"))
                {
                    string tf = Files.TempFileExt(FileTypes.GetFileExtension(FileName), "Brightfield Labs");
                    string[] fn = SplitFile(FileName, tf);
                    for (int i = 0; i < fn.Length; i++)
                    {
                        // Each page is opened, burned and re-saved in place of its own split file
                        // before the merge.
                        using (new Atalasoft.Annotate.UI.AnnotationController())
                        {
                            ataTemp.Open(fn[i], 0);
                            using (BurnedFileImageSource ise = new BurnedFileImageSource(fn[i], ataTemp.Annotations.Layers))
                            {
                                MultiFramedImageEncoder ie;
                                if (FileTypes.IsTIFF(FileName))
                                {
                                    ie = new TiffEncoder();
                                }
                                else
                                {
                                    ie = DefaultPdfEncoder;
                                }
                                // The source reads the page file while the burned page is written, so it
                                // goes to a file beside it first.
                                using (Stream stream = File.Open(fn[i] + ".burn", FileMode.Create, FileAccess.ReadWrite, FileShare.Read))
                                {
                                    // A JPEG holds its one page as JPEG data.
                                    if (FileTypes.IsInType(FileName, "jpg,jpe"))
                                    {
                                        GetImageEncoder(FileName).Save(stream, ise.AcquireNext(), null);
                                    }
                                    else
                                    {
                                        ie.Save(stream, ise, null);
                                    }
                                }
                            }
                            Files.Move(fn[i] + ".burn", fn[i], true, true, false);
                        }
                    }
                    File.Delete(FileName);
                    MergeFile(fn, FileName, true);
                }
                // Also true when the file type is not supported and nothing was changed.
                returnValue = true;
            }
            catch
            {
            }
            return returnValue;
        }

        /// <summary>
        /// This routine returns a boolean value of whether or not an annotation is stored for the given FileFramePair.
        /// </summary>
        /// <param name="index">the file and page combo to investigate.</param>
        /// <returns>boolean</returns>
        /// <summary>The pages of the file that carry annotations.</summary>
        public FileFramePair[] DetectAnnotatedPages(string FileName)
        {
            return SelectMatchingFrames(PagesWithAnnotations, FileName);
        }

        /// <summary>The blank pages of the file; the blank-page command's own threshold decides.</summary>
        public FileFramePair[] DetectBlankPages(string FileName, double Threshold)
        {
            return SelectMatchingFrames(PagesThatAreBlank, FileName);
        }

        /// <summary>Reloads the folder thumbnails of a file that has changed.</summary>
        public void UpdateThumb(string FileName)
        {
            for (int i = 0; i < ataThumbFolder.Items.Count; i++)
            {
                Thumbnail t = ataThumbFolder.Items[i];
                if (t.FilePath == FileName)
                {
                    ataThumbFolder.Items[i] = new Thumbnail(FileName, t.FrameIndex, t.Text) { Tag = t.Tag, Selected = t.Selected };
                }
            }
        }

        public bool PageHasAnnotation(FileFramePair index)
        {
            bool returnValue = false;
            try
            {
                if (FileTypes.IsInType(index.FileName, "tif", "jpg,jpe", "pdf"))
                {
                    ataTemp.Open(index.FileName, index.Frame);
                    if (ataTemp.Annotations.CountAnnotations() > 0)
                    {
                        returnValue = true;
                    }
                    // Disposes the page image after the check, since the shared viewer is reused
                    // for every call.
                    ataTemp.ImageViewer.Image.Dispose();
                }
            }
            catch
            {
            }
            return returnValue;
        }

        /// <summary>
        /// Take in a collection of annotation datas, 
        /// format them correctly for use within the viewer as 
        /// Annotation UIs, and return those objects.
        /// </summary>
        /// <param name="data">AnnotationDataCollection containing the desired annotations.</param>
        /// <returns>LayerCollection of editable annotations suitable for loading into an image.</returns>
        private Atalasoft.Annotate.UI.LayerCollection ConvertToLayerCollection(AnnotationDataCollection data)
        {
            Atalasoft.Annotate.UI.LayerCollection l = new Atalasoft.Annotate.UI.LayerCollection();

            foreach (AnnotationData d in data)
            {
                Atalasoft.Annotate.UI.LayerAnnotation la = new Atalasoft.Annotate.UI.LayerAnnotation((LayerData)d);
                la.CreateAnnotationUIObjects(new Atalasoft.Annotate.UI.AnnotationUIFactoryCollection());
                l.Add(la);
            }
            return l;
        }

        /// <summary>
        /// Reads the TIFF from the start of the stream and sets the PhotometricInterpretation tag
        /// of its first image to zero, if it is not already zero.
        /// </summary>
        /// <param name="fsAnno"></param>
        /// <param name="tiffAnno"></param>
        public void SetBWTiffTag(FileStream fsAnno, TiffFile tiffAnno)
        {
            fsAnno.Seek(0, SeekOrigin.Begin);
            tiffAnno.Read(fsAnno);
            TiffTag ttag = tiffAnno.Images[0].Tags.LookupTag(TiffTagID.PhotometricInterpretation);
            // The tag is compared as text, so any stored value whose string form is not "0" is
            // replaced with a Short value of zero.
            if (ttag.Data.ToString() != "0")
            {
                TiffTag tmpTag = new TiffTag(TiffTagID.PhotometricInterpretation, 0, TiffTagDataType.Short);
                tiffAnno.Images[0].Tags.Remove(ttag);
                tiffAnno.Images[0].Tags.Add(tmpTag);
            }
        }

        /// <summary>
        /// Takes the currently loaded annotations and separates them from the image,
        /// saving them to the desired format with the supplied encoding method.
        /// </summary>
        /// <param name="SourceFile">This is the source file that the image is contained in.</param>
        /// <param name="PageNumber">This is the one-based page number in the source file that the image is contained in.</param>
        /// <param name="av">an Atalasoft Annotation Viewer control that has the images and annotations you want to save. If left blank uses the default AnnoEditor ataAnno control.</param>
        /// <param name="fs">an atalafilestream to the source file. This is required if there is any chance at all the source file could be in use by Windows or the preview screen. The program will copy the required page from the stream instead of making changes to the actual file. If left blank will do the operation like normal.</param>
        /// <param name="DestFile">The destination file to save the image and annotation overlay to.</param>
        public void SaveImage(string SourceFile, int PageNumber, AtalaAnnotationViewer av = null, AtalaFileStream fs = null, string DestFile = "", bool ForceReplace = false)
        {
            // True when the caller owns the stream; the stream is then never closed here.
            bool callerOwnsStream = fs != null;
            try
            {
                if (av == null)
                {
                    av = ataAnno;
                }
                ImageEncoder enc = GetImageEncoder(SourceFile);
                if (enc != null)
                {
                    FileTypes.DocFileTypes FType = FileTypes.GetFileType(SourceFile);
                    string DestName = DestFile;
                    if (string.IsNullOrEmpty(DestFile))
                    {
                        DestName = Files.TempFileExt(FileTypes.GetFileExtension(SourceFile), "Brightfield Labs");
                    }
                    TiffFile sourceTiff;
                    TiffFile editedPageTiff;
                    string tempFile;
                    string tempPath;
                    switch (FType)
                    {
                        case FileTypes.DocFileTypes.TIFF:
                            sourceTiff = new TiffFile();
                            editedPageTiff = new TiffFile();
                            tempFile = Files.TempFileExt("tif", "Brightfield Labs");
                            // The temp name must differ from the destination, otherwise saving the
                            // merged TIFF would overwrite the page file still being read.
                            if (DestName == tempFile)
                            {
                                tempFile = Files.UniqueFile(tempFile, 4, "_", true);
                            }
                            av.Save(tempFile, enc);
                            using (FileStream fsAnno = new FileStream(tempFile, FileMode.Open, FileAccess.Read))
                            {
                                editedPageTiff.Read(fsAnno);
                                FileFunctions.Files.WaitForFileInUse(SourceFile, 1000, 100);
                                if (!callerOwnsStream)
                                {
                                    fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.ReadWrite);
                                }
                                sourceTiff.Read(fs);
                                // PageNumber is one-based, so page 3 replaces Images[2] of the
                                // source TIFF with the single re-saved page from the temp file.
                                sourceTiff.Images[PageNumber - 1] = editedPageTiff.Images[0];
                                FileFunctions.Files.WaitForFileInUse(DestName, 250, 50);
                                sourceTiff.Save(DestName);
                                if (!callerOwnsStream)
                                {
                                    fs.Close();
                                }
                            }
                            File.Delete(tempFile);
                            break;
                        case FileTypes.DocFileTypes.JPEG:
                        default:
                            av.ImageViewer.Save(DestName, enc);
                            break;
                        case FileTypes.DocFileTypes.PDF:
                            tempPath = Files.TempFileExt("pdf", "Brightfield Labs");
                            // Same rule as the TIFF case: the single-page temp PDF must not share
                            // a name with the destination.
                            if (DestName == tempPath)
                            {
                                tempPath = Files.UniqueFile(tempPath, 4, "_", true);
                            }
                            // With a caller-supplied stream the page is copied from that stream
                            // instead of reopening the source file, which may be held open
                            // elsewhere.
                            if (callerOwnsStream)
                            {
                                PdfDocument pdfLayer = new PdfDocument(fs);
                                PdfDocument pdfDoc1 = new PdfDocument
                                {
                                    Pages = {
                                        pdfLayer.Pages [PageNumber - 1]
                                    }
                                };
                                pdfDoc1.Save(tempPath);
                                pdfDoc1.Close();
                            }
                            else if (IsNativePDFPage(SourceFile, PageNumber) && !ForceReplace)
                            {
                                SavePDFPage(SourceFile, tempPath, PageNumber);
                            }
                            else
                            {
                                av.Save(tempPath, enc);
                            }
                            // Annotations are written onto page 0 of the single-page temp PDF
                            // before it is spliced into the full document.
                            SavePdfAnnotations(tempPath, 0, av);
                            PdfDocument sourceDoc = null;
                            PdfDocument rebuiltDoc = new PdfDocument();
                            if (callerOwnsStream)
                            {
                                sourceDoc = new PdfDocument(fs);
                            }
                            else
                            {
                                sourceDoc = new PdfDocument(SourceFile);
                            }
                            PdfDocument editedPageDoc = new PdfDocument(tempPath);
                            // Rebuilds the document page by page, taking only the edited page from
                            // the temp file; the page count always follows the source document.
                            for (int i1 = 0; i1 < sourceDoc.Pages.Count; i1++)
                            {
                                if (i1 == (PageNumber - 1))
                                {
                                    rebuiltDoc.Pages.Add(editedPageDoc.Pages[0]);
                                }
                                else
                                {
                                    rebuiltDoc.Pages.Add(sourceDoc.Pages[i1]);
                                }
                            }
                            FileFunctions.Files.WaitForFileInUse(DestName, 250, 50);
                            rebuiltDoc.Save(DestName);
                            rebuiltDoc.Close();
                            editedPageDoc.Close();
                            FileFunctions.Files.WaitForFileInUse(tempPath, 250, 50);
                            File.Delete(tempPath);
                            // A caller-supplied stream is left open for its owner; only a document
                            // this method opened itself is closed.
                            if (!callerOwnsStream)
                            {
                                sourceDoc.Close();
                            }
                            break;
                    }
                    // With no destination given, the result was written to a temp file and now
                    // replaces the source file.
                    if (string.IsNullOrEmpty(DestFile))
                    {
                        Files.Move(DestName, path2: SourceFile, bOverWrite: true);
                    }
                }
            }
            catch (Exception ex)
            {
                HandleErr(ex);
            }
        }

        /// <summary>
        /// Returns bounding quad for the given annotation using its bounds.
        /// </summary>
        /// <param name="anno">The particular annotation to generate the quad from.</param>
        /// <returns>An equivalent quad representing the bounds of the annotation.</returns>
        static QuadrilateralF BoundingQuad(Atalasoft.Annotate.UI.AnnotationUI anno)
        {
            var ptTL = new PointF(anno.Bounds.X, anno.Bounds.Y);
            var ptTR = new PointF(anno.Bounds.X + anno.Bounds.Width, anno.Bounds.Y);
            // The bottom edge is Y minus Height, so this quad assumes a Y-up coordinate space as
            // used by PDF, not screen pixels.
            var ptBL = new PointF(anno.Bounds.X, anno.Bounds.Y - anno.Bounds.Height);
            var ptBR = new PointF(anno.Bounds.X + anno.Bounds.Width, anno.Bounds.Y - anno.Bounds.Height);
            return new QuadrilateralF(ptBL, ptBR, ptTL, ptTR);
        }
        #endregion

        #region blank page
        public bool PageIsBlank(FileFramePair index)
        {
            using (AtalaImage ai = new AtalaImage(index.FileName, index.Frame))
            {
                return PageIsBlank(ai);
            }
        }

        /// <summary>
        /// Runs the blank page detection on the given image and returns the result.
        /// </summary>
        /// <param name="ai">the image to check</param>
        /// <returns>true or false indicating if the image is blank or not</returns>
        public bool PageIsBlank(AtalaImage ai)
        {
            bool returnValue = false;
            try
            {
                returnValue = ((BlankPageDetectionResults)new BlankPageDetectionCommand
                {
                    ApplyToAnyPixelFormat = true,
                    RemoveBorder = true,
                    SpeedFactor = RunSpeed.Fastest
                }.Apply(ai)).IsImageBlank;
            }
            catch
            {
            }
            return returnValue;
        }
        #endregion

        public string ProcessFilePage(ImageCommand command, AtalaAnnotationViewer av, string SourceFile, int PageNumber, string DestFile, ImageEncoder enc, int resX = 200, int resY = 200)
        {
            string retValue = string.Empty;

            string TempFile = Files.TempFileExt(FileTypes.GetFileExtension(SourceFile), "Brightfield Labs");

            // PDF pages with native content are never rasterised; they are only rotated as PDF
            // pages, and other commands skip them with a status message.
            if (IsNativePDFPage(SourceFile, PageNumber) || (command is RotateCommand && FileTypes.IsInType(SourceFile, new string[] { "pdf" })))
            {
                try
                {
                    PDFEditor ie = new PDFEditor();
                    SavePDFPage(SourceFile, TempFile, PageNumber);
                    if (command is RotateCommand rc)
                    {
                        // The temp file holds only the extracted page, so page 1 is rotated and
                        // then put back at PageNumber in the destination.
                        ie.RotatePages(TempFile, TempFile, (int)rc.Angle, 1);
                        ReplacePDFPage(TempFile, DestFile, 1, PageNumber);
                    }
                    else
                    {
                        StatusMessage = "Page " + PageNumber + " is not a scanned image -- skipping.";
                    }
                }
                catch
                {
                }
            }
            else
            {
                FileFunctions.Files.WaitForFileInUse(SourceFile, 1000, 100);
                av.Open(SourceFile, PageNumber - 1);
                // The command result replaces the viewer image before it is saved.
                av.ImageViewer.Image = AtaFunctions.ApplyCommand(command, av.ImageViewer.Image, true, resX, resY);
                // Editing in place goes through SaveImage, which replaces just this page in the
                // source file.
                if (SourceFile == DestFile)
                {
                    SaveImage(SourceFile, PageNumber, av);
                }
                else
                {
                    av.Save(TempFile, enc);
                }
            }
            //test to make sure this file is not source in same operation
            if (SourceFile != DestFile)
            {
                try
                {
                    // The first page starts a new output file; later pages are appended, so pages
                    // must be processed in ascending order for a fresh destination.
                    if (PageNumber == 1)
                    {
                        if (File.Exists(TempFile))
                        {
                            Files.Move(TempFile, path2: DestFile, bOverWrite: true);
                        }
                    }
                    else
                    {
                        if (AppendFiles(TempFile, DestFile))
                        {
                            retValue = "Success";
                        }
                        else
                        {
                            retValue = "Failed to save file: " + DestFile;
                        }
                        // The temp file is removed whether or not the append succeeded.
                        File.Delete(TempFile);
                    }
                }
                catch (Exception anException)
                {
                    HandleErr(anException, true, "Creating Processing Output File");
                    return (anException.Message);
                }
            }
            return retValue;
        }

        int ConvertRes(int res)
        {
            string s = res.ToString();
            // Rounds resolutions ending in 99 up by one, so a DPI read as 299 compares equal to
            // 300; 200 stays 200.
            if (s.EndsWith("99"))
            {
                return (res += 1);
            }
            return res;
        }

        public bool ThumbResolutionCompare(FileFramePair index)
        {
            try
            {
                bool returnValue = false;
                using (AtalaImage ai = new AtalaImage(index.FileName, index.Frame))
                {
                    // Both axes must match the stored page resolution after rounding for the
                    // thumbnail to count as a match.
                    returnValue = (ConvertRes((int)ai.Resolution.X) == PageResolutionX) && ConvertRes((int)ai.Resolution.Y) == PageResolutionY;
                }
                return returnValue;
            }
            catch
            {
                return false;
            }
        }

        public bool ThumbColorCompare(FileFramePair index)
        {
            try
            {
                bool returnValue = false;
                using (AtalaImage ai = new AtalaImage(index.FileName, index.Frame))
                {
                    returnValue = ai.ColorDepth == ColorBitsPerPixel;
                }
                return returnValue;
            }
            catch
            {
                return false;
            }
        }

        public void StartSearch(string SearchTerm, int StartPage, bool SearchRegEx, Atalasoft.Annotate.Pdf.PdfMarkupType MarkupType, System.Windows.Media.Color FillColor)
        {
            _SearchTerm = SearchTerm;
            SearchPageNumber = StartPage;
            _PdfMarkup = MarkupType;
            _FillColor = FillColor;
            _SearchRegEx = SearchRegEx;
        }

        public void SearchSelectedFiles(string[] selFiles, bool Redact)
        {
            if (string.IsNullOrEmpty(_SearchTerm) || selFiles == null)
            {
                return;
            }
            StartProgress(selFiles.Length, selFiles);
            for (int i = 0; i < selFiles.Length; i++)
            {
                if (CancelCurrentOp)
                {
                    break;
                }
                UpdateFileProgress(i);
                if (FileTypes.IsPDF(selFiles[i]))
                {
                    SearchNextText(true, selFiles[i], Redact);
                }
            }
            EndProgress();
        }

        /// <summary>
        /// Searches the available pdf pages for the given search item. With AutoHighlight, all matches in the file are
        /// highlighted or redacted; otherwise the next match is highlighted.
        /// </summary>
        /// <param name="AutoHighlight">TRUE to mark all matches in the file, FALSE to find the next match.</param>
        /// <returns>The matched text, or an empty string if nothing was found.</returns>
        public string SearchNextText(bool AutoHighlight = false, string fileName = "", bool Redact = false)
        {
            string MatchText = string.Empty;
            try
            {
                bool firstCall = true;
                if (string.IsNullOrEmpty(fileName))
                {
                    return MatchText;
                }
                //create new pdfsearch object when it was closed after last call or just created for this search
                if (NewSearch)
                {
                    if (AutoHighlight)
                    {
                        _pdfSearch = new PdfDocumentSearch(0);
                    }
                    else
                    {
                        try
                        {
                            // SearchPageNumber is one-based; a start page out of range falls back
                            // to the first page.
                            _pdfSearch = new PdfDocumentSearch(SearchPageNumber - 1);
                        }
                        catch (IndexOutOfRangeException)
                        {
                            NewSearch = true;
                            SearchPageNumber = 0;
                            _pdfSearch = new PdfDocumentSearch(0);
                        }
                    }
                    NewSearch = false;
                }
                _pdfSearch.currentFile = fileName;
                PdfFindHighlighter pfh;
                string tmpFile = string.Empty;

                //create highlighter
                if (AutoHighlight)
                {
                    tmpFile = Files.TempFileExt("pdf", "Brightfield Labs");
                    string[] fn = SplitFile(fileName, tmpFile);
                    AtalaAnnotationViewer loopTemp = new AtalaAnnotationViewer();
                    for (int i = 0; i < fn.Length; i++)
                    {
                        if (CancelCurrentOp)
                        {
                            break;
                        }
                        tmpFile = fn[i];
                        // Each split page is searched from scratch, with firstCall forcing at
                        // least one FindNext before the loop depends on the last match.
                        firstCall = true;
                        _pdfSearch.currentFile = tmpFile;
                        _pdfSearch.ResetSearch(0);
                        pfh = new PdfFindHighlighter(this, loopTemp, PDFXResolution, tmpFile, Redact);
                        if (Redact)
                        {
                            pfh.HighlightColor = System.Drawing.Color.Black;
                        }
                        else
                        {
                            pfh.HighlightColor = Simple.ControlLibrary.Dialogs.DrawingColor(_FillColor);
                        }
                        pfh.markup = _PdfMarkup;

                        using (AtalaFileStream afs = new AtalaFileStream(tmpFile, FileMode.Open, FileAccess.Read))
                        {
                            // Repeats FindNext while matches keep coming, so every match on the
                            // page gets marked.
                            while (!CancelCurrentOp && (!string.IsNullOrEmpty(MatchText)) | firstCall == true)
                            {
                                firstCall = false;
                                MatchText = _pdfSearch.FindNext(afs, _SearchTerm, false, false, pfh.HighlightAllFoundText, AutoHighlight, _SearchRegEx);
                            }
                        } // using

                        if (pfh.SavedFiles != null)
                        {
                            _pdfSearch.totalFindPages += pfh.SavedFiles.Length;
                            // The marked output replaces the page file so the merge below picks it
                            // up.
                            Files.Move(pfh.SavedFiles[0], path2: tmpFile, bOverWrite: true);
                        }
                        _pdfSearch.ProcessedFiles++;
                    }
                    // Reduces the running total by one when it exceeds one; a total of 0 or 1 is
                    // left unchanged.
                    if (_pdfSearch.totalFindPages > 1)
                    {
                        _pdfSearch.totalFindPages--;
                    }
                    tmpFile = Files.TempFileExt("pdf", "Brightfield Labs");
                    MergeFile(fn, tmpFile, true);
                    Files.Move(tmpFile, path2: fileName, bOverWrite: true);
                }
                else
                {
                    pfh = new PdfFindHighlighter(this, PageResolutionX, string.Empty);
                    pfh.markup = Atalasoft.Annotate.Pdf.PdfMarkupType.Highlight;
                    pfh.HighlightColor = Simple.ControlLibrary.Dialogs.DrawingColor(_FillColor);
                    using (AtalaFileStream afs = new AtalaFileStream(fileName, FileMode.Open, FileAccess.Read))
                    {
                        MatchText = _pdfSearch.FindNext(afs, _SearchTerm, false, false, pfh.HighlightFoundText, AutoHighlight, _SearchRegEx);
                    }
                }

                // Marking a whole file or finding nothing ends the search, so the next call starts
                // over.
                if (AutoHighlight || string.IsNullOrEmpty(MatchText))
                {
                    NewSearch = true;
                }
            }

            catch (Exception ex)
            {
                NewSearch = true;
                HandleErr(ex, true, "PDF Search");
            }
            return MatchText;
        }

        #region Internal PDF text extractor and helpers
        //this is used to extract text from a pdf by point. Only it first letter on page;
        //add page width; word between (c isn't a seperate char.
        private string _lastPDFFile = string.Empty;
        private PdfTextDocument _lastPDFDoc;
        private PdfTextPage _lastPDFTextPage;
        private int _lastPDFFrame = -1;
        public string CurrentPageText = string.Empty;
        public PdfTextPage GetPDFPageText(string SourceFile, int frame, AtalaFileStream afs = null)
        {
            // Page text is reloaded only when the file, frame or cached objects change; repeated
            // calls on one page reuse the cache.
            if ((SourceFile != _lastPDFFile) || (_lastPDFFrame != frame) || (_lastPDFDoc == null) || (_lastPDFTextPage == null))
            {
                if (afs == null)
                {
                    // When no stream is given, a temporary stream is opened here and closed after
                    // the page text is read.
                    using (afs = new AtalaFileStream(SourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                    {
                        GetPDFTextDoc(SourceFile, afs);
                        OpenPdfTextPage(frame, afs);
                    }
                }
                else
                {
                    _lastPDFFile = SourceFile;
                    OpenPdfTextPage(frame, afs);
                }
            }
            CurrentPageText = _lastPDFTextPage.GetText(0, _lastPDFTextPage.CharCount);
            return _lastPDFTextPage;
        }

        private void GetPDFTextDoc(string SourceFile, AtalaFileStream afs = null)
        {
            if ((SourceFile != _lastPDFFile) || (_lastPDFDoc == null))
            {
                if (_lastPDFDoc != null)
                {
                    _lastPDFDoc.Dispose();
                }
                if (afs == null)
                {
                    _lastPDFDoc = new PdfTextDocument(SourceFile);
                }
                else
                {
                    _lastPDFDoc = new PdfTextDocument(afs);
                }
                _lastPDFFile = SourceFile;
                // Resetting the frame after loading a new document ensures a cached page is never
                // reused across files.
                _lastPDFFrame = 0;
            }
        }

        public void OpenPdfTextPage(int frame, AtalaFileStream afs)
        {
            // The text document is built from the given stream on every call, replacing the cached
            // one, because the stream may hold another file than the cached document.
            if (_lastPDFDoc != null)
            {
                _lastPDFDoc.Dispose();
            }
            _lastPDFDoc = new PdfTextDocument(afs);
            CurrentPageText = string.Empty;
            _lastPDFTextPage = _lastPDFDoc.GetPage(frame);
            CurrentPageText = _lastPDFTextPage.GetText(0, _lastPDFTextPage.CharCount);
            _lastPDFFrame = frame;
        }

        public string GetPDFTextPoint(string SourceFile, int frame, int x, int y, Dpi PDFdpi)
        {
            PdfTextPage tp = GetPDFPageText(SourceFile, frame);
            PointF pt = new PointF(x, y);
            PointF pti = new PointF(tp.ConvertPixelsToPdfUnits(pt, PDFdpi).X, tp.ConvertPixelsToPdfUnits(pt, PDFdpi).Y);
            int i = tp.GetIndexFromPoint(pti, 10);
            if (i >= 0)
            {
                int Istart = i;
                int Iend = 0;
                //make sure istart isn't in the first 25 chars, otherewise istart calc fails
                if (i < 25)
                {
                    Istart = 25;
                }
                else
                {
                    Istart = i;
                }
                // Istop is passed as a length to GetText starting at Istart - 25, so the window
                // runs from 25 characters before the hit to the end of the page. When i is under
                // 25, Istart is forced to 25 so the start offset is zero; for example i = 10 gives
                // GetText(0, CharCount).
                int Istop = tp.CharCount - Istart + 25;
                string tpText = tp.GetText(Istart - 25, Istop);
                // After the window is read, Istart and Iend are re-based to the hit's position
                // inside tpText: the raw index when the window starts at zero, otherwise 25
                // because the window begins 25 characters before the hit.
                if (i < 25)
                {
                    Istart = i;
                    Iend = i;
                }
                else
                {
                    Istart = 25;
                    Iend = 25;
                }
                // Walks left to the nearest whitespace before the hit; stops at index 0 if none is
                // found, so a word at the start of the window keeps its first character.
                do
                {
                    Istart--;
                }
                while ((Istart > 0) && (!Char.IsWhiteSpace(tpText[Istart])));
                // A stop above zero landed on the whitespace itself, so the word starts one
                // character later.
                if (Istart > 0)
                {
                    Istart = Istart + 1;
                }
                else if (Istart < 0)
                {
                    Istart = 0;
                }
                // Walks right to the next whitespace or the end of the window; the substring below
                // excludes that whitespace.
                do
                {
                    ++Iend;
                }
                while ((Iend < tpText.Length) && (!Char.IsWhiteSpace(tpText[Iend])));
                return tpText.Substring(Istart, Iend - Istart);
            }
            return string.Empty;
        }

        public string GetPDFTextRect(string SourceFile, int frame, System.Windows.Rect rect, Dpi PDFdpi)
        {
            try
            {
                PdfTextPage tp = GetPDFPageText(SourceFile, frame);
                //set up a rect pair
                PointF topLeft = new PointF((float)rect.Left, (float)rect.Top);
                PointF bottomRight = new PointF((float)rect.Right, (float)rect.Bottom);
                // Both corners are converted separately; the rectangle is then built from their
                // differences, so its height can be negative in PDF space.
                PointF ptOrigin = new PointF(tp.ConvertPixelsToPdfUnits(topLeft, PDFdpi).X, tp.ConvertPixelsToPdfUnits(topLeft, PDFdpi).Y);
                PointF ptFarEdge = new PointF(tp.ConvertPixelsToPdfUnits(bottomRight, PDFdpi).X, tp.ConvertPixelsToPdfUnits(bottomRight, PDFdpi).Y);
                RectangleF R = new RectangleF(ptOrigin.X, ptOrigin.Y, ptFarEdge.X - ptOrigin.X, ptFarEdge.Y - ptOrigin.Y);
                return tp.GetTextInBox(R);
            }
            catch
            {
                return string.Empty;
            }
        }

        public void ClosePDF()
        {
            if (_lastPDFDoc != null)
            {
                _lastPDFDoc.Dispose();
            }
            _lastPDFDoc = null;
            CurrentPageText = string.Empty;
        }
        #endregion

        #region thumbnail functions
        /// <summary>
        /// Selects thumbnails based on the boolean value passed by the supplied function.
        /// Passed function must expect a FileFramePair and return true or false if the thumbnail is eligible for selection.
        /// </summary>
        /// <param name="ataThumbs">the Atalasoft Thumbnail Viewer object you are investigating</param>
        /// <param name="ThumbCompare">the function that accepts a FileFramePair and returns a boolean value indicating if the thumbnail needs to be selected.</param>
        /// <param name="CompareValue">the boolean value that the thumbnail will be selected depending on.</param>
        /// <returns>FileFramePair[] indicating which thumbnails were selected by this process.</returns>
        public FileFramePair[] SelectThumbnailsFunc(ThumbnailView ataThumbs, Func<FileFramePair, bool> ThumbCompare, bool CompareValue, bool FileMode, bool SelectValue, Func<string, bool[]> MultiPageCompare = null)
        {
            int i = 0;
            FileFramePair[] selectedPages = null;
            try
            {
                // File-wide comparison only uses the first thumbnail's file, and its flags are
                // indexed by thumbnail position.
                if (FileMode == false && !(MultiPageCompare == null))
                {
                    StartProgress(ataThumbs.Items.Count, null);
                    FileBeingProcessed = ataThumbs.Items[0].FilePath;
                    bool[] ThumbA = MultiPageCompare(FileBeingProcessed);
                    for (i = 0; i < ataThumbs.Items.Count; i++)
                    {
                        if (CancelCurrentOp)
                        {
                            break;
                        }
                        // A thumbnail beyond the length of the returned flag array raises an
                        // exception, which is passed to the error handler.
                        if (ThumbA[i])
                        {
                            ataThumbs.Items[i].Selected = SelectValue;
                        }
                        CurrentProgress++;
                    }
                    selectedPages = ThumbnailEdit.GetSelectedPages(ataThumbs);
                }
                else
                {
                    StartProgress(ataThumbs.Items.Count, null);
                    for (int k = 0; k < ProgressMax; k++)
                    {
                        if (CancelCurrentOp)
                        {
                            break;
                        }
                        CurrentProgress++;
                        int j = k;
                        // Only thumbnails not already in the wanted state are tested, which skips
                        // the compare function for them.
                        if ((ataThumbs.Items[j].Selected != SelectValue) && (ThumbCompare(new FileFramePair(ataThumbs.Items[j].FilePath, 0)) == CompareValue))
                        {
                            ataThumbs.Items[j].Selected = SelectValue;
                        }
                    }
                    selectedPages = ThumbnailEdit.GetSelectedPages(ataThumbs);
                }
                EndProgress();
                if (!(selectedPages == null))
                {
                    StatusMessage = string.Format("{0} pages selected", selectedPages.Length);
                }
            }
            catch (Exception anException)
            {
                HandleErr(anException);
            }
            return selectedPages;
        }
        #endregion

        #region private methods
        /// <summary>
        /// Burn the given annotation into the bitmap using the supplied resolution.
        /// All annotations are supported.
        /// Handles LayerData correctly.
        /// Currently does NOT handle AnnotationData with no attached renderer correctly
        /// (none exist that have this right now.)
        /// </summary>
        /// <param name="data">The particular annotation data being encoded into the bitmap.</param>
        /// <param name="bmp">The original bitmap.</param>
        /// <param name="resolution">The resolution for rendering the annotation.</param>
        /// <param name="units">The units for rendering the annotation.</param>
        private void BurnAnnotationsIntoBitmap(AnnotationData data, System.Drawing.Bitmap bmp, PointF resolution, AnnotationUnit units)
        {
            // Layers are walked recursively so nested layers burn every leaf annotation.
            if (data is LayerData layer)
            {
                // Lots o' recursion here.

                foreach (AnnotationData d in layer.Items)
                {
                    BurnAnnotationsIntoBitmap(d, bmp, resolution, units);
                }
            }
            else
            {
                // Get a concrete annotation renderer for the given annotation.

                IAnnotationRenderer ar = AnnotationRenderers.Get(data.GetType());

                // Burn that sucker into the bitmap.

                BurnAnnotationIntoBitmap(data, ar, bmp, resolution, units);
            }
        }

        private void BurnAnnotationIntoBitmap(AnnotationData data, IAnnotationRenderer renderer, System.Drawing.Bitmap bmp, PointF resolution, AnnotationUnit units)
        {
            // Allocate a rendering environment object to point to that annotation.

            RenderEnvironment rEnv = new RenderEnvironment(new AnnotationImage(bmp), resolution, units, null);

            // Do the rendering thing and hope it fixes what ails ya'.

            renderer.RenderAnnotation(data, rEnv);
        }

        /// <summary>
        /// Convert the annotation into a simple bitmap representation
        /// so that it can be saved as some specific type of image. Since conversion happens
        /// as an entirely new transaction, we have to make the conversion from scratch.
        /// </summary>
        /// <param name="targetAnnotation">the annotation to transfer into the bitmap</param>
        /// <param name="resolution">the resolution to render the annotation at</param>
        /// <returns>a Bitmap object containing the rendered annotation</returns>
        private Bitmap AnnotationToBitmap(Atalasoft.Annotate.UI.AnnotationUI targetAnnotation, Dpi resolution)
        {
            // Clone the data object so we don't corrupt the thing
            // we're trying to save.  Couple of ways to do this,
            // we'll do it directly.  Unbox!

            AnnotationData data = (AnnotationData)targetAnnotation.Data.Clone();

            // We make a new copy so we can fix-up negative locations caused by
            // moving the obect off screen.  The renderer chokes on negative values.

            PointF newLocation = new PointF(data.Location.X - data.Bounds.X, data.Location.Y - data.Bounds.Y);
            // Shifting the location by the bounds offset moves the annotation to non-negative
            // coordinates before rendering.
            data.Location = newLocation;

            // Calculate the minimal bitmap size necessary to render
            // the bounds of the annotation into 1:1 pixel space.

            int bmpWidth = (int)Math.Round(data.Bounds.Size.Width, 0) + (int)Math.Round(newLocation.X, 0);
            int bmpHeight = (int)Math.Round(data.Bounds.Size.Height, 0) + (int)Math.Round(newLocation.Y, 0);
            // The canvas is a white 24-bit image, so areas outside the annotation stay white.
            Bitmap bmp = new AtalaImage(bmpWidth, bmpHeight, Atalasoft.Imaging.PixelFormat.Pixel24bppBgr, System.Drawing.Color.White).ToBitmap();

            // NOTICE:  Atalasoft has some capabilities in the Annotation Object Model (AOM) for
            // actually encoding the annoations into the pixels of images right now,
            // but we're ignoring that and doing it the hard way anyway.  If this
            // stuff is important to the viewer, go ahead and use that.

            PointF Resolution = new PointF((float)resolution.X, (float)resolution.Y);
            AnnotationUnit ResUnits = AnnotationUnit.Pixel; // Hacky Pixel Based Units Are Simpler

            BurnAnnotationsIntoBitmap(data, bmp, Resolution, ResUnits);
            return bmp;
        }
        #endregion
    }
}
