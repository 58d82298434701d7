/*
 * Reads, converts, splits, merges, repairs and edits multipage TIFF and PDF files and single-page
 * images with the dotImage codecs and PDF document classes, on top of FileBase for settings,
 * progress and error reporting. The constructor creates one decoder and one encoder per format. It
 * also hooks PDF and TIFF compression callbacks, which pick each page's compression at save time
 * from ColorConvert, BWCompression and ColorCompression. Many edits read a source through
 * PdfDocument, TiffDocument or an image source, write to a temporary file and then move that file
 * over the destination. PDF repair gathers problem text from RepairOptions events into a shared
 * field that FixPDF returns. Long operations report through StartProgress, UpdateFileProgress,
 * CurrentProgress and EndProgress, stop when CancelCurrentOp is set, and send errors to HandleErr
 * or StatusMessage.
 */
using System;
using System.IO;
using System.Text;
using System.Drawing;
using System.Threading;
using System.Diagnostics;
using System.Security;
using System.Windows.Forms;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Security.Permissions;

using Atalasoft.PdfDoc;
using Atalasoft.Imaging;
using Atalasoft.Pdf.TextExtract;
using Atalasoft.PdfDoc.Examiner;
using Atalasoft.PdfDoc.Repair;
using Atalasoft.PdfDoc.Generating;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.Codec.Tiff;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Imaging.ImageProcessing.Channels;
using Atalasoft.Imaging.ImageProcessing.Transforms;
using Atalasoft.Imaging.Codec.Office;
using Simple.FileFunctions;
using PdfDocument = Atalasoft.PdfDoc.PdfDocument;
using PdfPage = Atalasoft.PdfDoc.PdfPage;

namespace Simple.ImageEdit {
  /// <summary>
  /// File and image editing support class.
  /// </summary>
  public class FileClient : Simple.FileEditor.FileBase {
    #region Global Declarations
    //Declarations
    private bool _UseAdvancedPDFDecoder = true;
    /// <summary>
    /// Advanced PDF decoder used for every PDF read through GetImageDecoder while
    /// _UseAdvancedPDFDecoder is true; PdfPassword, SetPDFResolution, SetPDFAdjustedHeight and
    /// DisableExtract push their settings into it.
    /// </summary>
    private AdvancedPdfDecoder _pdfd;
    /// <summary>
    /// Assigned only in the branch for the basic PDF decoder, so with _UseAdvancedPDFDecoder
    /// initialized to true it stays null.
    /// </summary>
    private PdfDecoder _decPDF;
    /// <summary>
    /// The TIFF, Office and PDF decoders come from the process-wide RegisteredDecoders list, so
    /// other code using that list shares them; the other decoders are private to this instance.
    /// </summary>
    private TiffDecoder _decTIFF;
    private JpegDecoder _decJPEG;
    private GifDecoder _decGIF;
    private PngDecoder _decPNG;
    private BmpDecoder _decBMP;
    private OfficeDecoder _decOFF;
    private PcxDecoder _decPCX;
    private TgaDecoder _decTGA;
    private WmfDecoder _decWMF;
    private EmfDecoder _decEMF;
    private PsdDecoder _decPSD;
    private WbmpDecoder _decWBMP;
    private TlaDecoder _decTLA;
    private PcdDecoder _decPCD;

    /// <summary>
    /// Encoders live for the life of the instance, so their settings (quality, compression
    /// callbacks, UseAdvancedImageCompression) carry over from one save to the next.
    /// </summary>
    private PdfEncoder _encPDF;
    private TiffEncoder _encTIFF;
    private JpegEncoder _encJPEG;
    private GifEncoder _encGIF;
    private PngEncoder _encPNG;
    private BmpEncoder _encBMP;
    private PcxEncoder _encPCX;
    private TgaEncoder _encTGA;
    private WmfEncoder _encWMF;
    private EmfEncoder _encEMF;
    private PsdEncoder _encPSD;
    private WbmpEncoder _encWBMP;
    private TlaEncoder _encTLA;

    /// <summary>
    /// Used as both user and owner password whenever a PDF is opened, examined or text-extracted
    /// here; empty by default.
    /// </summary>
    private string _PdfPassword = "";
    /// <summary>
    /// Digit count handed to UniqueFile when numbering split or exported files; the
    /// FileNumberLength property keeps it within 1 to 24.
    /// </summary>
    private int _FileNumberLength = 4;
    private bool _NumberFirstFile = false;
    /// <summary>
    /// Separator handed to UniqueFile between base name and number in the SplitFile,
    /// SplitFileInTwo, SaveTiffPage and export overloads that read the field.
    /// </summary>
    private string _FileSeparator = "_";
    private bool _DisableExtract = false;
    private string _OCRLanguage;
    /// <summary>
    /// Collects repair problem lines from RepairOptions_ProblemEncountered; the path-based FixPDF
    /// clears it at the start, and its text is what the FixPDF overloads return.
    /// </summary>
    private string _PDFProblems = string.Empty;
    #endregion

    /// <summary>
    /// Delegate used by image worker threads.
    /// </summary>
    public delegate string ProcessImageProc(ImageSource source, AtalaImage image, ImageCommand cmd);

    /// <summary>
    /// Initalize FileClient dotImage support.
    /// </summary>
    public FileClient() {
      //Initialize Decoders
      _decJPEG = new JpegDecoder();
      // Plain format decoders are created privately and never registered, so only GetImageDecoder
      // hands them out.
      _decGIF = new GifDecoder();
      _decPNG = new PngDecoder();
      _decBMP = new BmpDecoder();
      _decPCX = new PcxDecoder();
      _decTGA = new TgaDecoder();
      _decWMF = new WmfDecoder();
      _decEMF = new EmfDecoder();
      _decPSD = new PsdDecoder();
      _decWBMP = new WbmpDecoder();
      _decTLA = new TlaDecoder();
      _decPCD = new PcdDecoder();
      try {
        // Reuses a TIFF decoder already in RegisteredDecoders; if the lookup throws, a new one is
        // created and added to that global list, so RegisteredDecoders.GetImageInfo and other
        // FileClient instances use the same object.
        _decTIFF = (TiffDecoder)RegisteredDecoders.GetDecoderFromType(typeof(TiffDecoder));
      } catch {
        _decTIFF = new TiffDecoder();
        RegisteredDecoders.Decoders.Add(_decTIFF);
      }
      try {
        // Same reuse-or-register pattern for the Office decoder.
        _decOFF = (OfficeDecoder)RegisteredDecoders.GetDecoderFromType(typeof(OfficeDecoder));
      } catch {
        _decOFF = new OfficeDecoder();
        RegisteredDecoders.Decoders.Add(_decOFF);
      }
      // _UseAdvancedPDFDecoder is set by its field initializer before this body runs, so as
      // written this branch is taken and only the advanced PDF decoder is looked up or registered.
      if (_UseAdvancedPDFDecoder) {
        try {
          _pdfd = (AdvancedPdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(AdvancedPdfDecoder));
        } catch {
          // A newly created advanced decoder starts at the base's current PDFXResolution; a
          // decoder found in the registry keeps its own resolution until SetPDFResolution changes
          // it.
          _pdfd = new AdvancedPdfDecoder(PDFXResolution);
          RegisteredDecoders.Decoders.Add(_pdfd);
        }
      } else {
        try {
          _decPDF = (PdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(PdfDecoder));
        } catch {
          _decPDF = new PdfDecoder();
          RegisteredDecoders.Decoders.Add(_decPDF);
        }
      }

      //Initialize Encoders
      _encPDF = new PdfEncoder();
      _encTIFF = new TiffEncoder();
      _encJPEG = new JpegEncoder();
      _encGIF = new GifEncoder();
      _encPNG = new PngEncoder();
      _encBMP = new BmpEncoder();
      _encPCX = new PcxEncoder();
      _encTGA = new TgaEncoder();
      _encWMF = new WmfEncoder();
      _encEMF = new EmfEncoder();
      _encPSD = new PsdEncoder();
      _encWBMP = new WbmpEncoder();
      _encTLA = new TlaEncoder();
      // Set Encoder options
      _encPDF.JpegQuality = base.JpegQuality;
      // Page compression for PDF and TIFF is chosen by event handlers during each save. Changes to
      // ColorConvert, BWCompression or ColorCompression therefore apply to the next save without
      // touching the encoders.
      _encPDF.SetEncoderCompression += new EncoderCompressionEventHandler(SetEncoderCompressionPDF);
      // PDFs written by this encoder are linearized.
      _encPDF.Linearized = true;
      _encTIFF.SetEncoderCompression += new EncoderCompressionEventHandler(SetEncoderCompressionTIFF);
      _encJPEG.Quality = base.JpegQuality;
    }
    /// <summary>
    /// Adds nothing to the base reset.
    /// </summary>
    public override void New() {
      base.New();
    }
    #region Encoder and Decoder selection
    /// <summary>
    /// Selects the PDF compression for each page being encoded.
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    public void SetEncoderCompressionPDF(object sender, EncoderCompressionEventArgs e) {
      try {
        // Bilevel path: taken when AtaFunctions.ActualColorDepth reports 1 and no conversion is
        // requested, or for any page when Binarize is chosen. For example, a 24-bit page with
        // Binarize still gets CCITT Group 4 when BWCompression is Group4, and no compression
        // otherwise.
        if ((AtaFunctions.ActualColorDepth(e.Image, false) == 1 && ColorConvert == ConvertOption.NoConvert) || ColorConvert == ConvertOption.Binarize) {
          if (BWCompression == CompressionType.Group4) {
            e.Compression = new PdfCodecCompression(PdfCompressionType.CcittGroup4);
          } else {
            e.Compression = new PdfCodecCompression(PdfCompressionType.None);
          }
        } else if (ColorCompression == CompressionType.Deflate) {
          e.Compression = new PdfCodecCompression(PdfCompressionType.Deflate);
        } else if (ColorCompression == CompressionType.Jpeg) {
          e.Compression = new PdfCodecCompression(PdfCompressionType.Jpeg);
        } else if (ColorCompression == CompressionType.Jpeg2000) {
          // Only JPEG 2000 gets an explicit quality, read from the PDF encoder's JpegQuality,
          // which SetJpegQuality keeps equal to the base value.
          e.Compression = new PdfCodecCompression(PdfCompressionType.Jpeg2000, _encPDF.JpegQuality);
        } else {
          e.Compression = new PdfCodecCompression(PdfCompressionType.None);
        }
      } catch (Exception ex) { this.HandleErr(ex); }
    }
    /// <summary>
    /// Selects the TIFF compression for each page being encoded.
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    public void SetEncoderCompressionTIFF(object sender, EncoderCompressionEventArgs e) {
      try {
        // Depth is measured per page, so one multipage save can mix bilevel and color compression.
        int depth = AtaFunctions.ActualColorDepth(e.Image, false);
        // Edits the compression object the encoder supplies in e instead of replacing it; if the
        // as-cast gives null, the resulting exception is reported through StatusMessage.
        TiffCodecCompression compression = e.Compression as TiffCodecCompression;
        if ((depth == 1 && ColorConvert == ConvertOption.NoConvert) || ColorConvert == ConvertOption.Binarize) {
          if (BWCompression == CompressionType.Group4) {
            compression.Compression = TiffCompression.Group4FaxEncoding;
          } else {
            compression.Compression = TiffCompression.Default;
          }
        } else if (ColorCompression == CompressionType.Deflate) {
          compression.Compression = TiffCompression.Deflate;
        } else if (ColorCompression == CompressionType.Jpeg || ColorCompression == CompressionType.Jpeg2000) {
          compression.Compression = TiffCompression.JpegCompression;
          compression.JpegQuality = JpegQuality;
        } else {
          compression.Compression = TiffCompression.Default;
        }
      } catch (Exception ex) {
        this.StatusMessage = ex.Message;
      }
    }
    /// <summary>
    /// Sets the TIFF encoder compression according to the image type.
    /// </summary>
    /// <param name="ai"></param>
    public void SetEncoderCompression(AtalaImage ai) {
      // Sets the TIFF encoder's default compression from one image instead of per page. A 1bpp
      // indexed image gets Group 4 only when BWCompression is Group4, otherwise Default.
      if (ai.PixelFormat == PixelFormat.Pixel1bppIndexed) {
        if (BWCompression == CompressionType.Group4) {
          _encTIFF.Compression = TiffCompression.Group4FaxEncoding;
          return;
        }
        _encTIFF.Compression = TiffCompression.Default;
        return;
      }
      // Color images: Deflate and Jpeg map directly; Jpeg2000 and any other value fall to Default.
      if (ai.ColorDepth > 1) {
        if (ColorCompression == CompressionType.Deflate) {
          _encTIFF.Compression = TiffCompression.Deflate;
          return;
        }
        if (ColorCompression == CompressionType.Jpeg) {
          _encTIFF.Compression = TiffCompression.JpegCompression;
          return;
        }
        _encTIFF.Compression = TiffCompression.Default;
        return;
      }
      // Reached only by an image that is neither 1bpp indexed nor deeper than 1 bit, which gets
      // Group 3 fax encoding.
      _encTIFF.Compression = TiffCompression.Group3FaxEncoding;
    }
    /// <summary>
    /// Returns the decoder for the type of the specified file.
    /// </summary>
    /// <param name="FilePath"></param>
    /// <returns></returns>
    public ImageDecoder GetImageDecoder(string FilePath) {
      try {
        // Type comes from FileTypes.GetFileType on the path. PDF and PDFNative share one decoder,
        // chosen by _UseAdvancedPDFDecoder.
        switch (FileFunctions.FileTypes.GetFileType(FilePath)) {
          case FileFunctions.FileTypes.DocFileTypes.JPEG:
            return _decJPEG;
          case FileFunctions.FileTypes.DocFileTypes.TIFF:
            return _decTIFF;
          case FileFunctions.FileTypes.DocFileTypes.PDF:
          case FileFunctions.FileTypes.DocFileTypes.PDFNative:
            if (_UseAdvancedPDFDecoder) {
              return _pdfd;
            }
            return _decPDF;
          case FileFunctions.FileTypes.DocFileTypes.GIF:
            return _decGIF;
          case FileFunctions.FileTypes.DocFileTypes.PNG:
            return _decPNG;
          case FileFunctions.FileTypes.DocFileTypes.BMP:
            return _decBMP;
          case FileFunctions.FileTypes.DocFileTypes.OFFICE:
            return _decOFF;
          case FileFunctions.FileTypes.DocFileTypes.WMF:
            return _decWMF;
          case FileFunctions.FileTypes.DocFileTypes.EMF:
            return _decEMF;
          case FileFunctions.FileTypes.DocFileTypes.PSD:
            return _decPSD;
          case FileFunctions.FileTypes.DocFileTypes.WBMP:
            return _decWBMP;
          case FileFunctions.FileTypes.DocFileTypes.TLA:
            return _decTLA;
          case FileFunctions.FileTypes.DocFileTypes.PCD:
            return _decPCD;
          case FileFunctions.FileTypes.DocFileTypes.TGA:
            return _decTGA;
          case FileFunctions.FileTypes.DocFileTypes.PCX:
            return _decPCX;
          // Unlisted types return null, and so does any exception (its message goes to
          // StatusMessage), so callers must check the result before calling Read.
          default:
            return null;
        }
      } catch (Exception ex) {
        this.StatusMessage = ex.Message;
        return null;
      }
    }
    /// <summary>
    /// Returns the encoder for the type of the specified file.
    /// </summary>
    /// <param name="FilePath"></param>
    /// <returns></returns>
    public ImageEncoder GetImageEncoder(string FilePath) {
      try {
        // Only JPEG, TIFF, PDF/PDFNative, GIF, PNG and BMP yield an encoder; every other type, and
        // any exception, falls through to the null return.
        switch (FileFunctions.FileTypes.GetFileType(FilePath)) {
          case FileFunctions.FileTypes.DocFileTypes.JPEG:
            return _encJPEG;
          case FileFunctions.FileTypes.DocFileTypes.TIFF:
            return _encTIFF;
          case FileFunctions.FileTypes.DocFileTypes.PDF:
          case FileFunctions.FileTypes.DocFileTypes.PDFNative:
            return _encPDF;
          case FileFunctions.FileTypes.DocFileTypes.GIF:
            return _encGIF;
          case FileFunctions.FileTypes.DocFileTypes.PNG:
            return _encPNG;
          case FileFunctions.FileTypes.DocFileTypes.BMP:
            return _encBMP;
        }
      } catch (Exception ex) {
        this.StatusMessage = ex.Message;
      }
      return null;
    }
    /// <summary>
    /// Returns true if the stream holds a valid file of the given type.
    /// </summary>
    /// <param name="fs"></param>
    /// <param name="fType"></param>
    /// <returns></returns>
    public bool IsValidFile(FileStream fs, FileFunctions.FileTypes.DocFileTypes fType) {
      try {
        // Each check uses a fresh decoder, and PDF is always tested with the basic PdfDecoder
        // whatever the advanced setting is. Types not listed count as valid without inspection; an
        // exception gives false with the message in StatusMessage.
        switch (fType) {
          case FileFunctions.FileTypes.DocFileTypes.TIFF:
            return new TiffDecoder().IsValidFormat(fs);
          case FileFunctions.FileTypes.DocFileTypes.PDF:
            return new PdfDecoder().IsValidFormat(fs);
          case FileFunctions.FileTypes.DocFileTypes.JPEG:
            return new JpegDecoder().IsValidFormat(fs);
          case FileFunctions.FileTypes.DocFileTypes.GIF:
            return new GifDecoder().IsValidFormat(fs);
          case FileFunctions.FileTypes.DocFileTypes.BMP:
            return new BmpDecoder().IsValidFormat(fs);
          case FileFunctions.FileTypes.DocFileTypes.PNG:
            return new PngDecoder().IsValidFormat(fs);
          default:
            return true;
        }
      } catch (Exception ex) {
        this.StatusMessage = ex.Message;
        return false;
      }
    }
    #endregion
    #region Property Access methods.
    /// <summary>
    /// Gets/Sets PDF Password access for Decoders.
    /// </summary>
    public string PdfPassword {
      get { return _PdfPassword; }
      set {
        _PdfPassword = value;
        // A null or empty value is stored here but not pushed to the decoder, which keeps the
        // password it had.
        if (!string.IsNullOrEmpty(_PdfPassword))
          _pdfd.Password = _PdfPassword;
      }
    }
    /// <summary>
    /// Gets/Sets number of digits to zero pad filenames to when splitting files.
    /// </summary>
    public int FileNumberLength {
      get { return _FileNumberLength; }
      // Values outside 1–24 are ignored; for example, setting 0 or 30 leaves the current length (4
      // by default).
      set { if (value > 0 && value < 25) _FileNumberLength = value; }
    }
    /// <summary>
    /// Gets/Sets true to put number first when splitting filenames. Default is false.
    /// </summary>
    public bool NumberFirstFile {
      get { return _NumberFirstFile; }
      set { _NumberFirstFile = value; }
    }
    /// <summary>
    /// Gets/Sets split filename separator. Default is "_"
    /// </summary>
    public string FileSeparator {
      get { return _FileSeparator; }
      set { _FileSeparator = value; }
    }
    /// <summary>
    /// Gets/Sets whether to disable extracting images from PDF 
    /// and use raw page images when using extra capacity
    /// Does not apply to native mode.
    /// </summary>
    public bool DisableExtract {
      get { return _DisableExtract; }
      set { _DisableExtract = value;
        // The flag is written to the decoder found in RegisteredDecoders, which is _pdfd whenever
        // the constructor found or registered it.
        if (_UseAdvancedPDFDecoder) {
          AdvancedPdfDecoder dec = (AdvancedPdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(AdvancedPdfDecoder));
          dec.DisableExtract = value;
        }
      }
    }
    public string OCRLanguage {
      get { return _OCRLanguage; }
      set { _OCRLanguage = value; }
    }
    /// <summary>
    /// Exposes the default PDF encoder for Form settings pages.
    /// </summary>
    public PdfEncoder DefaultPdfEncoder {
      // Returns the shared instance itself, so settings changed through it apply to every later
      // PDF save here, including ProcessFile and ConvertMultiPage.
      get { return _encPDF; }
    }
    #endregion
    #region FilePlugIn properties and methods passed to FileBase
    /// <summary>
    /// Sets the JpegQuality of all PDF, JPEG, and TIFF encoders.
    /// </summary>
    /// <param name="NewValue"></param>
    /// <param name="BWCompType"></param>
    /// <param name="ColorCompType"></param>
    public override void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType) {
      // The base keeps JpegQuality, which SetEncoderCompressionTIFF reads per page; the JPEG, PDF
      // and TIFF encoders also get the same value directly.
      base.SetJpegQuality(NewValue, BWCompType, ColorCompType);
      _encJPEG.Quality = NewValue;
      _encPDF.JpegQuality = NewValue;
      _encTIFF.JpegQuality = NewValue;
    }
    /// <summary>
    /// Sets the PDF resolution to the specified value for Advanced Decoder.
    /// </summary>
    /// <param name="xres"></param>
    /// <param name="yres"></param>
    public override void SetPDFResolution(int xres, int yres) {
      // Only the horizontal resolution reaches the advanced decoder; both values stay in the base
      // for the image sources that take X and Y separately.
      base.SetPDFResolution(xres, yres);
      if (_UseAdvancedPDFDecoder)
        _pdfd.Resolution = xres;
    }
    /// <summary>
    /// Sets the PDF Document Height in Points if non-zero for advanced decoder.
    /// </summary>
    /// <param name="PDFHeight"></param>
    public void SetPDFAdjustedHeight(int PDFHeight) {
      // Writes the base property and the advanced decoder together; _pdfd is used without checking
      // _UseAdvancedPDFDecoder.
      PDFAdjustedHeight = PDFHeight;
      _pdfd.AdjustedHeight = PDFHeight;
    }
    /// <summary>
    /// Sets up ColorConvert value.
    /// </summary>
    /// <param name="ColorConvertSetting"></param>
    public override void SetColorConvertOption(int ColorConvertSetting) {
      // Only forwards to the base.
      base.SetColorConvertOption(ColorConvertSetting);
    }
    /// <summary>
    /// Print PDF file to default printer.
    /// </summary>
    /// <param name="fileName"></param>
    /// <param name="showDialog"></param>
    public void PrintPDF(string fileName, bool showDialog = false) {
      // Does nothing unless the file exists and has a pdf type. Printing goes to the shell verb
      // registered for the file, Print or PrintTo, and the method returns once the process starts
      // without waiting for it.
      if (File.Exists(fileName) && fileName.IsInType("pdf")) {
        Process p = new Process();
        p.StartInfo.FileName = fileName;
        if (showDialog) {
          p.StartInfo.Verb = "PrintTo";
        } else {
          p.StartInfo.Verb = "Print";
        }
        p.StartInfo.CreateNoWindow = true;
        p.Start();
      }
    }
    #endregion // FilePlugIn properties and methods
    #region PDF Repair
    public bool PDFCanBeFixed(AtalaFileStream afs) {
      // Examines with PdfPassword as both passwords. The result is true when the file is not badly
      // damaged and either errors were recorded or the only finding is a header version too low
      // for an xref stream. A badly damaged file, a clean file or a null result gives false.
      ExaminerResults er = ExaminerResults.FromStream(afs, PdfPassword, PdfPassword);
      if (er != null) {
        if (er.IsIncorrectVersionForXrefStream) {
          if (!er.IsBadlyDamaged && er.ErrorsEncountered.Count == 0) {
            return true;
          }
        }
        if (er.IsBadlyDamaged) return false;
        if (er.ErrorsEncountered.Count > 0) return true;
        // Nothing needs doing.
      }
      return false;
    }
    /// <summary>
    /// Attempts recovery of badly damaged PDF file. 
    /// Returns a description of problems found or empty string.
    /// </summary>
    /// <param name="fileName"></param>
    public string FixPDF(string fileName, string fixedFileName) {
      try {
        // Cleared first so the returned text covers only this repair, plus anything added while
        // the options below are in use.
        _PDFProblems = string.Empty;
        string tempFile = fixedFileName;
        // An in-place repair cannot write to the file it is reading, so output goes to a temporary
        // name first.
        if (fileName == fixedFileName) tempFile = fileName.TempFileExt("RenraNix");
        try {
          // The first pass rebuilds the cross-reference table only where the repair sees a need. A
          // PdfException triggers a second pass with ForceRebuildCrossReferenceTable set.
          PdfDocument.Repair(fileName, tempFile, GetPDFRepairOptions());
        } catch (PdfException) {
          try {
            PdfDocument.Repair(fileName, tempFile, GetPDFRepairOptions(true));
          } catch (Exception ex) {
            // If both passes fail, the untouched original is copied to tempFile and a message
            // starting "FAILED!" is returned; FixOneFile tests for that prefix.
            File.Copy(fileName, tempFile);
            return "FAILED! " + ex.Message + Environment.NewLine + _PDFProblems;
          }
        }
        // Only the in-place case needs this step, which puts the repaired temporary file over
        // fixedFileName.
        if (tempFile != fixedFileName) Files.Move(tempFile, fixedFileName, true, true, false);
        // An empty string means the repair finished and raised no problem events.
        return _PDFProblems;
      } catch (Exception ex) {
        return "FAILED! " + ex.Message + Environment.NewLine + _PDFProblems;
      }
    }
    /// <summary>
    /// Does not clear _PDFProblems, so the returned text also carries lines gathered since the last
    /// path-based FixPDF.
    /// </summary>
    public string FixPDF(AtalaFileStream fs, string fixedFileName) {
      try {
        // Rewinds the caller's stream, which may already have been read; SplitFile passes one
        // after a failed PdfDocument load.
        fs.Seek(0, SeekOrigin.Begin);
        // FileMode.Create truncates any existing file at fixedFileName before the repair writes to
        // it.
        using (FileStream fos = new FileStream(fixedFileName, FileMode.Create, FileAccess.Write)) {
          try {
            PdfDocument.Repair(fs, fos, GetPDFRepairOptions());
          } catch (PdfException) {
            try {
              // Each later pass starts again from the start of the source and an empty target.
              fs.Seek(0, SeekOrigin.Begin); fos.SetLength(0);
              PdfDocument.Repair(fs, fos, GetPDFRepairOptions(true));
            } catch (Exception ex) {
              fs.Seek(0, SeekOrigin.Begin); fos.SetLength(0);
              // Fallback: the unchanged source bytes are copied into the emptied target, so
              // fixedFileName holds a plain copy of the input.
              fs.CopyTo(fos);
              return "FAILED! " + ex.Message + Environment.NewLine + _PDFProblems;
            }
          }
        }
        return _PDFProblems;
      } catch (Exception ex) {
        return "FAILED! " + ex.Message + Environment.NewLine + _PDFProblems;
      } 
    }
    /// <summary>
    /// This always returns true. Problems are reported only through StatusMessage.
    /// </summary>
    /// <summary>Repairs a PDF in place; the number of problems found (0 for a sound file).</summary>
    public int FixOneFile(string fileName) {
      // Repairs in place; example: a repair that logs two problems returns a text with two lines,
      // and this method returns 2.
      string problems = FixPDF(fileName, fileName);
      if (problems.StartsWith("FAILED!")) {
        this.StatusMessage = string.Format("PDF Error {0} found in {1}", problems, fileName);
        // A failed repair reports through StatusMessage and counts as 0, the same as a sound file.
        return 0;
      }
      // Every problem line begins with NewLine, so splitting on NewLine and dropping empty entries
      // gives one entry per reported problem.
      return problems.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries).Length;
    }
    public bool FixPDF(string fileName) {
      // Any non-empty result, including the problem list from a successful repair, is written to
      // StatusMessage.
      string errmsg = FixPDF(fileName, fileName);
      if (!string.IsNullOrEmpty(errmsg)) {
        this.StatusMessage = string.Format("PDF Error {0} found in {1}", errmsg, fileName);
      }
      return true;
    }
    // Returns true if the pdf header was repaired
    public bool FastFixPDF(AtalaFileStream afs) {
      bool fixApplied = false;
      //do a quick examination such that only inspected pdf needing recovery can be a target for the rebuild process
      var securePassword = new SecureString();
      Array.ForEach(PdfPassword.ToCharArray(), securePassword.AppendChar);
      var er = Atalasoft.PdfDoc.Examiner.ExaminerResults.FromStream(afs, securePassword, securePassword);
      if (er != null) {
        // Only a file whose single finding is a header version too low for its xref stream is
        // patched; anything else is left unchanged for FixPDF.
        if (er.IsIncorrectVersionForXrefStream) {
          if (!er.IsBadlyDamaged && er.ErrorsEncountered.Count == 0) {
            // TryRecover writes into afs, so the caller must pass a writable stream.
            if (TryRecover(afs)) fixApplied = true;
          }
        }
      }
      return fixApplied;
    }
    /// <summary>
    /// Corrects the PDF header version and returns true if it was changed.
    /// </summary>
    /// <param name="fs"></param>
    /// <returns></returns>
    private bool TryRecover(AtalaFileStream fs)
    {
      // Only the first 1024 bytes are searched. If Read returns fewer, the rest of the buffer
      // stays zero and cannot match.
      fs.Seek(0, SeekOrigin.Begin);
      byte[] buffer = new byte[1024];
      fs.Read(buffer, 0, 1024);
      int headerLoc = -1;
      // Locate header at the start of a line
      for (int i = 0; i < buffer.Length; i++)
      {
        int ver;
        // MatchHeader is tried at offset 0 and just after each line break. The while loop below
        // skips to the next CR or LF, and the for increment steps past it.
        if (MatchHeader(buffer, i, out ver))
        {
          // A header already at 1.5 or later needs no change, so false is returned and nothing is
          // written; example: "%PDF-1.4" at offset 0 gives ver 4 and is rewritten.
          if (ver >= 5) return false;
          headerLoc = i;
          break;
        }
        while (i < buffer.Length && buffer[i] != (byte)'\n' && buffer[i] != (byte)'\r')
          i++;
      }
      if (headerLoc == -1) return false;

      // Correct header
      var newHeaderData = new ASCIIEncoding().GetBytes("%PDF-1.5");
      // The 8-byte "%PDF-1.5" overwrites the 8-byte "%PDF-1.x" in place, so no other byte moves
      // and the file length stays the same.
      fs.Seek(headerLoc, SeekOrigin.Begin);
      fs.Write(newHeaderData, 0, newHeaderData.Length);
      return true;
    }

    private bool MatchHeader(byte[] data, int index, out int subVer)
    {
      // The 7-byte prefix "%PDF-1." is compared byte for byte.
      var expectedHeader = new ASCIIEncoding().GetBytes("%PDF-1.");
      subVer = 0;
      // Requires at least one byte after the prefix so the version digit can be read; with a
      // 1024-byte buffer the last index tried is 1016, reading the digit at 1023.
      if (index + expectedHeader.Length >= data.Length)
        return false;
      for (int i = 0; i < Math.Min(data.Length - index, expectedHeader.Length); i++)
      {
        if (data[index + i] != expectedHeader[i])
          return false;
      }
      // For a digit byte this is its value, e.g. '4' minus '0' gives 4.
      subVer = data[index + expectedHeader.Length] - '0';
      return true;
    }

    private RepairOptions GetPDFRepairOptions(bool forceRebuild = false) {
      // Builds new options on every call with the problem handler attached. Problems from each
      // repair pass, and from each PdfDocument opened with these options, are appended to
      // _PDFProblems.
      var repairOptions = new RepairOptions();
      repairOptions.ProblemEncountered += new EventHandler<Atalasoft.Shared.Validation.ProblemEventArgs>(RepairOptions_ProblemEncountered);
      repairOptions.MaximumAllowableSeverity = Atalasoft.PdfDoc.Generating.Validation.Severity.High;
      // The cross-reference table may be rebuilt; forcing a rebuild happens only when forceRebuild
      // is true (FixPDF's second pass), and orphaned pages are not added back.
      repairOptions.StructureOptions.RebuildCrossReferenceTable = true;
      repairOptions.StructureOptions.ForceRebuildCrossReferenceTable = forceRebuild;
      repairOptions.StructureOptions.RestoreOrphanedPages = false;
      return repairOptions;
    }

    private void RepairOptions_ProblemEncountered(object sender, Atalasoft.Shared.Validation.ProblemEventArgs e) {
      // Each entry starts with a line break, so a non-empty _PDFProblems always begins with
      // NewLine; FixOneFile relies on that to count entries.
      _PDFProblems += Environment.NewLine + string.Format("Problem Encountered: {0}; {1}; {2}",
                      e.Problem.Name, e.Problem.Description, e.Problem.Consequences.Description);
    }
    #endregion
    #region PlugIn Core Functions - SaveToPdf, SaveToTiff, SaveToSinglePages, ProcessImages, ProcessFile, MergeSelected, SplitFile, InsertFile
    /// <summary>
    /// Called by overloaded SaveImages
    /// </summary>
    /// <param name="pdfpages"></param>
    /// <param name="outputFile"></param>
    public void SaveToPdf(ImageSource pdfpages, string outputFile) {
      // FileMode.Create overwrites any existing outputFile.
      using(FileStream fs = new FileStream(outputFile, FileMode.Create, FileAccess.Write)) {
        PdfEncoder encoder = _encPDF;
        // encoder and _encPDF are the same shared object. The flag is set on every call so a value
        // left by an earlier JPEG 2000 save does not carry over.
        if (ColorCompression == CompressionType.Jpeg2000) {
          encoder.UseAdvancedImageCompression = true;
          encoder.Save(fs, pdfpages, null);
        } else {
          _encPDF.UseAdvancedImageCompression = false;
          encoder.Save(fs, pdfpages, null);
        }
      }
    }
    /// <summary>
    /// Called by overloaded SaveImages
    /// </summary>
    /// <param name="tiffpages"></param>
    /// <param name="outputFile"></param>
    public void SaveToTiff(ImageSource tiffpages, string outputFile) {
      using(FileStream fs = new FileStream(outputFile, FileMode.Create, FileAccess.Write)) {
        // Each page's compression is set by SetEncoderCompressionTIFF during this Save.
        _encTIFF.Save(fs, tiffpages, null);
      }
    }
    /// <summary>
    /// Saves image source as a group of single page images using outputFile as base name
    /// </summary>
    /// <param name="source"></param>
    /// <param name="outputFile"></param>
    /// <param name="numberFirst"></param>
    /// <returns></returns>
    public string[] SaveToSinglePages(ImageSource source, string outputFile, bool numberFirst = true) {
      string[] fileNames = null;
      try {
        int i = 0;
        // The array is sized from TotalImages before reading. After an exception, HandleErr
        // reports it and the partly filled array is returned with nulls for pages not written.
        fileNames = new string[source.TotalImages];
        while (source.HasMoreImages()) {
          AtalaImage ai = source.AcquireNext();
          // Every page gets a fresh numbered name from UniqueFile, with numberFirst deciding where
          // the number goes.
          fileNames[i] = outputFile.UniqueFile(_FileNumberLength, _FileSeparator, numberFirst);
          // The encoder is chosen from outputFile's type, so every page uses the base name's
          // format.
          ai.Save(fileNames[i], this.GetImageEncoder(outputFile), null);
          // Each page is released right after saving so the source can free it before AcquireNext
          // loads the next one.
          source.Release(ai);
          i++;
        }
      } catch (Exception ex) { this.HandleErr(ex); }
      return fileNames;
    }
    /// <summary>
    /// Apply the image command to all images in source.
    /// </summary>
    /// <param name="source"></param>
    /// <param name="cmd"></param>
    public void ProcessImages(ImageSource source, ImageCommand cmd) {
      try {
        int PageNumber = 0;
        while (source.HasMoreImages()) {
          AtalaImage ai = source.AcquireNext();
          // ProcessImage's returned message is not kept here; per-page failures surface only
          // through HandleErr inside ProcessImage.
          ProcessImage(source, ai, cmd);
          source.Release(ai);
          PageNumber++;
          // Progress advances once per page, whether or not the command applied.
          this.CurrentProgress++;
        }
      } catch (Exception ex) { this.HandleErr(ex); }
    }
    /// <summary>
    /// Perform image processing on an image according to command.
    /// </summary>
    /// <param name="source"></param>
    /// <param name="image"></param>
    /// <param name="cmd"></param>
    /// <returns></returns>
    private string ProcessImage(ImageSource source, AtalaImage image, ImageCommand cmd) {
      try {
        // A command that does not support the page's pixel format is skipped, and a message naming
        // the command type and format is returned instead of throwing.
        if (!cmd.IsPixelFormatSupported(image.PixelFormat))
          return cmd.GetType().Name + " can't be applied to an image of type " +
                    Enum.GetName(typeof(Atalasoft.Imaging.PixelFormat), image.PixelFormat) + ".";
        cmd.Apply(image);
        return "";
      } catch (Exception ex) {
        // Exceptions are reported and their message returned; an empty string means the command
        // ran.
        this.HandleErr(ex);
        return ex.Message;
      }
    }
    /// <summary>
    /// Worker class for threading ProcessImage, uses reacquire to support processing in situ
    /// </summary>
    /// <param name="source"></param>
    /// <param name="image"></param>
    /// <param name="cmd"></param>
    /// <param name="proc"></param>
    public void CreateImageWorker(ImageSource source, AtalaImage image, ImageCommand cmd, ProcessImageProc proc) {
      // ReAcquire runs on the caller's thread before the worker exists, so the image stays
      // acquired from the source for the worker even if the caller releases its own hold.
      source.ReAcquire(image);
      Thread t = CreateImageWorkerThread(source, image, cmd, proc);
      // The thread starts and the method returns at once without joining; the string proc returns
      // is not observed.
      t.Start();
    }
    /// <summary>
    /// Provide ThreadStart parameterized w/ all parameters available from ProcessormageWorker() call.
    /// Thread t = CreateImageWorkerThread(......) 
    /// </summary>
    /// <param name="source"></param>
    /// <param name="image"></param>
    /// <param name="cmd"></param>
    /// <param name="proc"></param>
    /// <returns>t.Start(); in CreateImageWorker.</returns>
    private Thread CreateImageWorkerThread(ImageSource source, AtalaImage image, ImageCommand cmd, ProcessImageProc proc) {
      // The lambda captures all four arguments, so the worker sees the same objects the caller
      // passed.
      return new Thread(() => proc(source, image, cmd));
    }
   /// <summary>
    /// Processes multiple files using generic method pointer Func<string, bool>. 
    /// </summary>
    /// <param name="FileFunction"></param>
    /// <param name="filenames"></param>
    public void ProcessMultipleFiles(Func<string, bool> FileFunction, string[] filenames) {
      try {
        // GetTotalPageCount opens every file up front, both to set the progress total and to fill
        // PageCounts before any file is processed.
        this.StartProgress(GetTotalPageCount(filenames, out this.PageCounts), filenames);
        for (int i = 0; i < filenames.Length; i++) {
          if (this.CancelCurrentOp) break;
          this.UpdateFileProgress(i);
          // A false result sets CancelCurrentOp, which ends the loop at the next file's check.
          if (!FileFunction(filenames[i])) {
            this.CancelCurrentOp = true;
          }
        }
        // An exception skips EndProgress and is passed to HandleErr instead.
        this.EndProgress();
      } catch (Exception ex) { this.HandleErr(ex, true, "Process Files"); }
    }
    /// <summary>
    /// Process list of files as specified using ImageCommand.
    /// </summary>
    /// <param name="filenames"></param>
    public void ProcessMultipleFiles(ImageCommand command, string[] filenames, int resX, int resY) {
      try {
        this.StartProgress(GetTotalPageCount(filenames, out this.PageCounts), filenames);
        for (int i = 0; i < filenames.Length; i++) {
          if (this.CancelCurrentOp) break;
          this.UpdateFileProgress(i);
          // pages is null, so each file is processed in full at the given resolution.
          this.ProcessFile(command, filenames[i], null, resX, resY);
        }
        this.EndProgress();
      } catch (Exception ex) { this.HandleErr(ex, true, "Process Files"); }
    }
    /// <summary>
    /// Apply the command to selected pages.
    /// </summary>
    /// <param name="command"></param>
    public void ProcessPages(ImageCommand command, Simple.FileEditor.FileFramePair[] framelist, int resX, int resY) {
      try {
        // The progress total is the number of selected frames. ProcessFile runs once, on
        // ps.SourceFile with the page indices gathered by PageSelection.
        this.StartProgress(framelist.Length, null);
        Simple.FileEditor.PageSelection ps = new Simple.FileEditor.PageSelection(framelist);
        this.FileBeingProcessed = ps.SourceFile;
        this.StatusMessage = string.Format("Processing {0} pages in {1}", this.TotalPages, this.FileBeingProcessed);
        ProcessFile(command, ps.SourceFile, ps.Pages, resX, resY);
        this.EndProgress();
      } catch (Exception ex) { this.HandleErr(ex, true, "Process Pages"); }
    }
    /// <summary>
    /// Performs selected ImageProcessing command on a file using temporary file and replacing
    /// only selected pages if appropriate
    /// </summary>
    /// <param name="command"></param>
    /// <param name="SourceFile"></param>
    public void ProcessFile(ImageCommand command, string SourceFile, int[] pages, int resX, int resY) {
      try {
        // Sets the PDF rendering resolution for this run; the value stays set afterwards.
        this.SetPDFResolution(resX, resY);
        string destFile = SourceFile.TempFileExt("RenraNix");
        // The page count is taken before editing and compared again at the end to detect lost
        // pages.
        int pagecount = this.GetPageCount(SourceFile);
        // Rotating a PDF goes through PDFEditor.RotatePages on the document rather than the image
        // pipeline below, then the result replaces the source.
        if (command is RotateCommand && FileFunctions.FileTypes.IsPDF(SourceFile)) {
          new PDFEdit.PDFEditor().RotatePages(SourceFile, destFile, (int)((RotateCommand)command).Angle, -1, pages);
          Files.Move(destFile, SourceFile, true, true, false);
          // With pages null the whole count is added here; a selection is counted by the shared
          // line at the end.
          if (pages == null) this.CurrentProgress = this.CurrentProgress + pagecount;
        } else if (pages == null || pages.Length > pagecount * 0.75) {
          this.ProcessCommandOnPages(command, SourceFile, destFile, pages, resX, resY);
          // The sources give only the selected pages, so a partial selection is put back in place.
          if (pages == null || pages.Length == pagecount) Files.Move(destFile, SourceFile, true, true, false);
          else { ReplacePages(destFile, SourceFile, pages); Files.Delete(destFile, true, false, 2000); }
        } else {
          // A second temporary file receives only the selected pages; ExtractPages runs with
          // RemoveOriginals false, so the source keeps them.
          string tempFile = SourceFile.TempFileExt("RenraNix");
          if(ExtractPages(SourceFile, tempFile, pages, false)) {
            this.ProcessCommandOnPages(command, tempFile, destFile, null, resX, resY);
            // Pages are put back only when the command produced an output file; both temporary
            // files are then deleted.
            if (File.Exists(destFile)) {
              Files.Delete(tempFile, false, false, 2000);
              ReplacePages(destFile, SourceFile, pages);
            }
            Files.Delete(destFile, true, false, 2000);
          } 
        }
        // Any change in page count throws, and the message tells the user to restore the original
        // with Undo.
        int curcount = this.GetPageCount(SourceFile);
        if (pagecount != curcount) {
          throw new Exception("Unexpected error during processing. New file may be missing pages! Use Undo to restore original file.");
        }
        if (pages != null) this.CurrentProgress = this.CurrentProgress + pages.Length;
      } catch (Exception ex) {
        // Errors after a cancel are dropped; otherwise they propagate to the caller.
        if (!this.CancelCurrentOp) throw ex;
      }
    }
    private void ProcessCommandOnPages(ImageCommand command, string SourceFile, string DestFile, 
                                          int[] pages, int resX, int resY) {
      // The source is read-only and chosen by type: TIFF goes through TiffDocumentImageSource and
      // SaveToTiff, PDF through PdfDocumentImageSource and SaveToPdf, anything else through
      // ProcessImageSource to numbered single files. Each source receives the command, page list
      // and resolution, and reports progress through UpdatePageProgress while the save pulls
      // pages.
      using(AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
        if (FileFunctions.FileTypes.IsTIFF(SourceFile)) {
          TiffDocument doc = new TiffDocument(fs);
          using (var tiffpages = new TiffDocumentImageSource(doc, command, pages, resX, resY, this.UpdatePageProgress)) {
            this.SaveToTiff(tiffpages, DestFile);
          }
        } else if (FileFunctions.FileTypes.IsPDF(SourceFile)) {
          // The PDF is opened with PdfPassword and without repair options here.
          PdfDocument doc = new PdfDocument(this.PdfPassword, this.PdfPassword, fs, null, null);
          using (var pdfpages = new PdfDocumentImageSource(doc, command, pages, resX, resY, this.UpdatePageProgress)) {
            this.SaveToPdf(pdfpages, DestFile);
          }
        } else {
          using (var source = new ProcessImageSource(SourceFile, command, pages, resX, resY, this.UpdatePageProgress)) {
            this.SaveToSinglePages(source, DestFile, false);
          }
        }
      }
    }
    /// <summary>
    /// Runs the code block and returns true if it completed within the time limit.
    /// </summary>
    /// <param name="timeSpan"></param>
    /// <param name="codeBlock"></param>
    /// <returns></returns>
    public bool ExecuteWithTimeLimit(TimeSpan timeSpan, Action codeBlock) {
      try {
        // The block runs on a thread-pool task.
        Task task = Task.Factory.StartNew(() => codeBlock());
        // Wait returns when the time runs out but does not stop the task, which keeps running in
        // the background. For example, a 2-second limit on a 5-second block returns false after
        // about 2 seconds.
        task.Wait(timeSpan);
        return task.IsCompleted;
      } catch (AggregateException ae) {
        // A block that throws before the limit makes Wait throw AggregateException; the first
        // inner exception is rethrown so callers see its original type. An exception thrown after
        // the limit is not seen here.
        throw ae.InnerExceptions[0];
      }
    }
    /// <summary>
    /// Applies the selected cleanup operations to all pages of the listed files.
    /// </summary>
    public void ProcessMultipleFiles(string[] filenames, bool despeckle, bool deskew, int rotate, bool blackborder, bool holepunch, bool autorotate, bool invert) {
      // Commands are added in a fixed order: rotate, despeckle, deskew, border removal, hole-punch
      // removal, invert; e.g. rotate 90 with invert gives [Rotate(90), Invert].
      CompositeCommand composite = new CompositeCommand();
      // A rotate value of 0 adds no rotation.
      if (rotate != 0) {
        RotateCommand rotateCmd = new RotateCommand(rotate);
        composite.Commands.Add(rotateCmd);
      }
      if (despeckle) {
        composite.Commands.Add(new Atalasoft.Imaging.ImageProcessing.Document.DocumentDespeckleCommand());
      }
      if (deskew) {
        var deskewCmd = new Atalasoft.Imaging.ImageProcessing.Document.AutoDeskewCommand();
        // Deskew is limited to 10 degrees and crops back to the original size, so page dimensions
        // stay the same.
        deskewCmd.LimitAngle = 10;
        deskewCmd.CropMode = Atalasoft.Imaging.ImageProcessing.Document.AutoDeskewCropMode.CropToOriginalSize;
        composite.Commands.Add(deskewCmd);
      }
      if (blackborder) {
        composite.Commands.Add(new Atalasoft.Imaging.ImageProcessing.Document.BorderRemovalCommand());
      }
      if (holepunch) {
        var holePunchCmd = new Atalasoft.Imaging.ImageProcessing.Document.HolePunchRemovalCommand();
        // Automatic property configuration is switched off for hole-punch removal.
        holePunchCmd.AutoPropertyConfigurationEnabled = false;
        composite.Commands.Add(holePunchCmd);
      }
      if (invert) {
        composite.Commands.Add(new InvertCommand());
      }
      // Marks the composite to apply to any pixel format, so a page's format does not exclude it.
      composite.ApplyToAnyPixelFormat = true;
      // Resolution 0,0 is passed through to ProcessFile for every file.
      ProcessMultipleFiles(composite, filenames, 0, 0);
    }
    /// <summary>
    /// Applies the selected cleanup operations to all pages of a file.
    /// </summary>
    public void ProcessFile(string filename, bool despeckle, bool deskew, int rotate, bool blackborder, bool holepunch, bool autorotate, bool invert) {
      // A single file is processed through the multi-file path, with the same progress handling.
      ProcessMultipleFiles(new string[] { filename }, despeckle, deskew, rotate, blackborder, holepunch, autorotate, invert);
    }
    /// <summary>
    /// Applies the command to the even and/or odd pages of a file.
    /// </summary>
    public void ProcessEvenOdd(ImageCommand command, string SourceFile, bool EvenPages, bool OddPages) {
      // GetPages gives zero-based indices; it returns null for a one-page file with only even
      // pages selected, and then nothing is processed.
      int[] pages = GetPages(this.GetPageCount(SourceFile), EvenPages, OddPages);
      if (pages != null) {
        // Uses the current PDF resolution for rendering.
        ProcessFile(command, SourceFile, pages, PDFXResolution, PDFYResolution);
      }
    }
    /// <summary>
    /// Rotates the even and/or odd pages of a file by Angle.
    /// </summary>
    public void RotateEvenOdd(string SourceFile, bool EvenPages, bool OddPages, int Angle) {
      try {
        // Errors, including ProcessFile's page-count check, end up in StatusMessage instead of
        // propagating.
        RotateCommand command = new RotateCommand(Angle);
        ProcessEvenOdd(command, SourceFile, EvenPages, OddPages);
      } catch (Exception ex) {
        this.StatusMessage = ex.Message;
      }
    }
    /// <summary>
    /// Converts a multipage TIFF to PDF or a PDF to TIFF. Same types are simply moved.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <returns></returns>
    public bool ConvertMultiPage(string SourceFile, string DestFile) {
      try {
        FileFunctions.FileTypes.DocFileTypes stype = FileFunctions.FileTypes.GetFileType(SourceFile);
        FileFunctions.FileTypes.DocFileTypes dtype = FileFunctions.FileTypes.GetFileType(DestFile);
        // For the same type the file is moved, so SourceFile no longer exists afterwards; e.g.
        // a.tif to b.tif is a rename.
        if (stype == dtype) {
          Files.Move(SourceFile, DestFile, true, true, false);
        } else {
          ImageCommand command = null;
          using (FileStream fs = new FileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
            if (stype == FileFunctions.FileTypes.DocFileTypes.TIFF &&
                (dtype == FileFunctions.FileTypes.DocFileTypes.PDF || dtype == FileFunctions.FileTypes.DocFileTypes.PDFNative)) {
              // For JPEG 2000 output, pages are changed to 24-bit BGR unless binarizing.
              if (ColorConvert != ConvertOption.Binarize && ColorCompression == CompressionType.Jpeg2000) {
                command = new ChangePixelFormatCommand(PixelFormat.Pixel24bppBgr);
              }
              using (var tiffpages = new TiffDocumentImageSource(new TiffDocument(fs), command, null, PDFXResolution, PDFYResolution, this.UpdatePageProgress)) {
                // Binarize requests bilevel pages from the TIFF source.
                tiffpages.ConvertToBW = ColorConvert == ConvertOption.Binarize;
                this.SaveToPdf(tiffpages, DestFile);
              }
            } else if ((stype == FileFunctions.FileTypes.DocFileTypes.PDF || stype == FileFunctions.FileTypes.DocFileTypes.PDFNative) &&
                       dtype == FileFunctions.FileTypes.DocFileTypes.TIFF) {
              if (ColorConvert == ConvertOption.Binarize) {
                // Binarize uses dynamic thresholding, marked to apply to any pixel format.
                command = new Atalasoft.Imaging.ImageProcessing.Document.BinarizeCommand(Atalasoft.Imaging.ImageProcessing.Document.BinarizeMethod.DynamicThresholding);
                command.ApplyToAnyPixelFormat = true;
              }
              // Opened with repair options, so problems found while loading are appended to
              // _PDFProblems.
              PdfDocument doc = new PdfDocument(_PdfPassword, _PdfPassword, fs, null, GetPDFRepairOptions());
              using (var pdfpages = new PdfDocumentImageSource(doc, command, null, PDFXResolution, PDFYResolution, this.UpdatePageProgress)) {
                pdfpages.ConvertToBW = ColorConvert == ConvertOption.NoConvert;
                this.SaveToTiff(pdfpages, DestFile);
              }
            } else {
              // Any other pair, such as JPEG to PDF or PDF to PNG, writes nothing and returns
              // false.
              return false;
            }
          }
        }
        return true;
      } catch (Exception ex) {
        // Exceptions go to HandleErr and give false.
        this.HandleErr(ex);
        return false;
      }
    }
   #endregion // Plug In Core Functions
    #region File Operations for PlugIn - ExportSelected, AppendSelected, SavePagesAs, SaveImageAs
    /// <summary>
    /// Appends the single page or multipage SourceFile to the DestinationFile
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <returns></returns>
    public override bool AppendFiles(string SourceFile, string DestFile) {
      // The base check must pass first; a false result there stops the append.
      if (!base.AppendFiles(SourceFile, DestFile)) return false;
      try {
        FileFunctions.FileTypes.DocFileTypes stype = FileFunctions.FileTypes.GetFileType(SourceFile);
        FileFunctions.FileTypes.DocFileTypes dtype = FileFunctions.FileTypes.GetFileType(DestFile);
        string[] sFiles = null;
        // The temporary name is built from the destination's extension, so Combine output has the
        // destination's type.
        string tempFile = FileFunctions.FileTypes.GetFileExtension(DestFile).TempFileExt("RenraNix");
        if (stype == dtype) {
          // A missing destination simply receives a copy of the source, and the unused temporary
          // name is deleted.
          if (!File.Exists(DestFile)) {
            File.Copy(SourceFile, DestFile);
            Files.Delete(tempFile, true, false, 2000);
            return true;
          } else {
            // Destination first, then source, so the source's pages follow the existing ones.
            sFiles = new string[] { DestFile, SourceFile };
          }
          if (stype == FileFunctions.FileTypes.DocFileTypes.TIFF)  {
            TiffDocument.Combine(tempFile, sFiles);
          } else if (stype == FileFunctions.FileTypes.DocFileTypes.PDF || dtype == FileFunctions.FileTypes.DocFileTypes.PDFNative) {
            try {
              PdfDocument.Combine(tempFile, sFiles);
            } catch {
              try {
                Files.Delete(tempFile, true, false, 2000);
                //Combine failed -> assume (corruption) -> fix first
                foreach (var name in sFiles) {
                  FixPDF(name);
                }
                PdfDocument.Combine(tempFile, sFiles);
              } catch (Exception e) { throw e; }
            }
          }
          // The combined file replaces the destination.
          Files.Move(tempFile, DestFile, true, false, false);
          return true;
        } else {
          string tempSourceFile = FileFunctions.FileTypes.GetFileExtension(DestFile).TempFileExt("RenraNix");
          // A multipage source is converted as a whole by ConvertMultiPage into a temporary file
          // of the destination type before combining.
          if (stype.IsMultiPage()) {
            this.ConvertMultiPage(SourceFile, tempSourceFile);
            if (File.Exists(DestFile)) {
              sFiles = new string[] { DestFile, tempSourceFile };
              if (dtype == FileFunctions.FileTypes.DocFileTypes.TIFF) {
                TiffDocument.Combine(tempFile, sFiles);
              } else {
                PdfDocument.Combine(tempFile, sFiles);
              }
              Files.Move(tempFile, DestFile, true, true, false);
            } else {
              // With no destination yet, the converted file becomes the destination.
              Files.Move(tempSourceFile, DestFile, true, true, false);
            }
          } else {
            AtalaImage ai = null;
            using (FileStream fs = File.OpenRead(SourceFile)) {
              // The cast succeeds for the TIFF and PDF encoders that GetImageEncoder returns for
              // multipage destinations.
              MultiFramedImageEncoder encoder = (MultiFramedImageEncoder)GetImageEncoder(DestFile);
              ai = GetImageDecoder(SourceFile).Read(fs, null);
              // The decoded page is resampled to the PDF resolution and the current ColorConvert
              // before saving, so it matches pages produced by conversion.
              ai = this.ResampleImage(ai, this.PDFXResolution, this.PDFYResolution, ColorConvert);
              ai.Save(tempSourceFile, encoder, null);
              ai.Dispose();
              if (File.Exists(DestFile)) {
                sFiles = new string[] { DestFile, tempSourceFile };
              } else {
                sFiles = new string[] { tempSourceFile };
              }
              if (dtype == FileFunctions.FileTypes.DocFileTypes.TIFF) {
                TiffDocument.Combine(tempFile, sFiles);
              } else {
                PdfDocument.Combine(tempFile, sFiles);
              }
            }
            // The one-page temporary file is deleted once combined, then the result replaces the
            // destination.
            Files.Delete(tempSourceFile, true, false, 2000);
            Files.Move(tempFile, DestFile, true, false, false);
          }
          return true;
        }
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Exports multiple pages, single pages, or groups based upon destination type. 
    /// Multipage creates single file.
    /// Single page inputs to multipage output creates single file.
    /// Single/Multipage inputs to single page output may create multiple output files.
    /// RemovOriginals will delete the source file(s).
    /// </summary>
    /// <param name="SourceFiles"></param>
    /// <param name="DestFile"></param>
    /// <param name="Overwrite"></param>
    /// <param name="RemoveOriginals"></param>
    /// <returns></returns>
    public override bool ExportSelectedFiles(string[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals) {
      if (!base.ExportSelectedFiles(SourceFiles, DestFile, Overwrite, RemoveOriginals)) return false;
      bool retval = false;
      try {
        // StartProgress's result decides whether this call also updates and ends progress.
        bool UpdateProgress = this.StartProgress(GetTotalPageCount(SourceFiles, out this.PageCounts), SourceFiles);
        // The temporary file gathers all sources. It does not exist at first, so the first
        // AppendFiles copies or converts into it and later ones combine.
        string tempFile = FileFunctions.FileTypes.GetFileExtension(DestFile).TempFileExt("RenraNix");
        if (FileFunctions.FileTypes.IsMultiPage(DestFile)) {
          for(int i = 0; i < SourceFiles.Length; i++) {
            if (this.CancelCurrentOp) break;
            if (UpdateProgress) this.UpdateFileProgress(i);
            if (AppendFiles(SourceFiles[i], tempFile)) {
              if (RemoveOriginals) {
                // An original is deleted only after its own append succeeded and the gathered file
                // has a nonzero size.
                if (Files.GetFileSize(tempFile) > 0) {
                  Files.Delete(SourceFiles[i], true, false, 2000);
                }
              }
            } else {
              // A failed append rethrows LastException, which the outer catch passes to HandleErr.
              throw LastException;
            }
          }
          if (!this.CancelCurrentOp) {
            // An existing destination without Overwrite gets the gathered pages appended after its
            // own; otherwise the gathered file replaces it.
            if (File.Exists(DestFile) && Overwrite == false) {
              AppendFiles(tempFile, DestFile);
              Files.Delete(tempFile, true, false, 2000);
            } else {
              Files.Move(tempFile, DestFile, true, true, false);
            }
          }
        } else {
          string fileName;
          for(int i = 0; i < SourceFiles.Length; i++) {
            if (this.CancelCurrentOp) break;
            fileName = SourceFiles[i];
            if (UpdateProgress) this.UpdateFileProgress(i);
            // For a single-page destination, multipage sources are split into numbered files, and
            // each single-page source is saved under a new unique numbered name.
            if (fileName.IsMultiPage()) {
              using (FileSystemImageSource source = new FileSystemImageSource(fileName, true)) {
                this.SaveToSinglePages(source, DestFile, true);
              }
            } else {
              retval = this.SaveImageAs(fileName, Files.UniqueFile(DestFile, _FileNumberLength, _FileSeparator, true), 0);
            }
          }
        }
        if(UpdateProgress) this.EndProgress();
        // Set to true once the loop ends, whatever the individual SaveImageAs calls returned.
        retval = true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        retval = false;
      } finally {
        // Runs on both success and failure.
        this.FileBeingProcessed = "";
      }
      return retval;
    }
    /// <summary>
    /// Exports a single file (multipage or single page to single file(s).
    /// RemovOriginals will delete the source file(s).
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="Overwrite"></param>
    /// <param name="RemoveOriginals"></param>
    /// <returns></returns>
    public bool ExportFile(string SourceFile, string DestFile, bool Overwrite, bool RemoveOriginals) {
      return ExportSelectedFiles(FileFunctions.Strings.StringArray(SourceFile), DestFile, Overwrite, RemoveOriginals);
    }
    /// <summary>
    /// Exports selected pages from selected files.
    /// </summary>
    /// <param name="SourceFiles"></param>
    /// <param name="DestFile"></param>
    /// <param name="Overwrite"></param>
    /// <param name="RemoveOriginals"></param>
    /// <returns></returns>
    public bool ExportSelectedFrames(Simple.FileEditor.FileFramePair[] SourceFiles, 
                                        string DestFile, bool Overwrite, bool RemoveOriginals) {
      bool retval = false;
      try {
        // Only the first pair's file is used as the source.
        string fileName = SourceFiles[0].FileName;
        this.StartProgress(SourceFiles.Length, null);
        Simple.FileEditor.PageSelection ps = new Simple.FileEditor.PageSelection(SourceFiles);
        // Image destinations get one numbered file per page directly. Other destinations go
        // through a temporary file in the source's format, which AppendFiles then adds or converts
        // into DestFile, creating it if absent.
        if (DestFile.IsInType("jpg,jpe,gif,png")) {
          this.ExtractPages(SourceFiles[0].FileName, DestFile, ps.Pages, RemoveOriginals);
        } else {
          string tempFile = fileName.TempFileExt("RenraNix");
          // RemoveOriginals is passed on, so extracted pages are deleted from the source.
          this.ExtractPages(SourceFiles[0].FileName, tempFile, ps.Pages, RemoveOriginals);
          this.AppendFiles(tempFile, DestFile);
        }
        this.EndProgress();
        retval = true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        retval = false;
      }
      return retval;
    }
    /// <summary>
    /// Extract a group of pages from a source file into a destination file.
    /// Source file types TIF, PDF
    /// Destination file types JPG, GIF, PNG, TIF, PDF
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    public bool ExtractPages(string SourceFile, string DestFile, int[] pages, bool RemoveOriginals) {
      try {
        // Image destinations: TIFF and PDF pages are rendered at 300 dpi and written as numbered
        // single files; other source types write nothing in this branch.
        if (DestFile.IsInType("jpg,jpe,gif,png")) {
          using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
            if (FileFunctions.FileTypes.IsTIFF(SourceFile)) {
              TiffDocument doc = new TiffDocument(fs);
              using (var tiffpages = 
                new TiffDocumentImageSource(doc, null, pages, 300, 300, null)) {
                this.SaveToSinglePages(tiffpages, DestFile);
              }
            } else if (FileFunctions.FileTypes.IsPDF(SourceFile)) {
              PdfDocument doc = new PdfDocument(_PdfPassword, _PdfPassword, fs, null, GetPDFRepairOptions());
              using (var pdfpages = 
                new PdfDocumentImageSource(doc, null, pages, 300, 300, null)) {
                this.SaveToSinglePages(pdfpages, DestFile);
              }
            }
          }
        } else if (FileFunctions.FileTypes.IsPDF(SourceFile) || 
                      FileFunctions.FileTypes.IsTIFF(SourceFile)) {
          using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
            if (FileFunctions.FileTypes.IsPDF(SourceFile)) {
              PdfDocument doc = new PdfDocument(_PdfPassword, _PdfPassword, fs, null, GetPDFRepairOptions());
              // PDF to PDF copies page objects without rendering; the zero-based indices are taken
              // in array order, so {2,0} puts the third page first.
              if (FileFunctions.FileTypes.IsPDF(DestFile)) {
                using (AtalaFileStream os = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write)) {
                  PdfDocument newdoc = new PdfDocument();
                  foreach (int i in pages) {
                    newdoc.Pages.Add(doc.Pages[i]);
                  }
                  PdfSaveOptions options = new PdfSaveOptions();
                  newdoc.Save(os, options);
                }
              } else {
                // PDF to TIFF renders the pages at the current PDF resolution.
                PdfDocumentImageSource pdfpages = 
                  new PdfDocumentImageSource(doc, null, pages, this.PDFXResolution, this.PDFYResolution, null);
                this.SaveToTiff(pdfpages, DestFile);
              }
            } else if (FileFunctions.FileTypes.IsTIFF(SourceFile)) {
              TiffDocument doc = new TiffDocument(fs);
              // TIFF to TIFF copies pages unchanged; TIFF to another type is rendered and saved as
              // PDF.
              if (FileFunctions.FileTypes.IsTIFF(DestFile)) {
                using (AtalaFileStream os = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write)) {
                  TiffDocument newdoc = new TiffDocument();
                  foreach (int i in pages) {
                    newdoc.Pages.Add(doc.Pages[i]);
                  }
                  newdoc.Save(os);
                }
              } else {
                TiffDocumentImageSource tiffpages = 
                  new TiffDocumentImageSource(doc, null, pages, this.PDFXResolution, this.PDFYResolution, null);
                this.SaveToPdf(tiffpages, DestFile);
              }
            }
          }
        }
        // With RemoveOriginals the same indices are removed from the source, and DeletePages's
        // result becomes this method's result.
        if (RemoveOriginals) return DeletePages(SourceFile, pages);
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Delete a group of pages from a source file.
    /// Source file types TIF, PDF
    /// </summary>
    /// <param name="SourceFile"></param>
    public bool DeletePages(string SourceFile, int[] pages) {
      try {
        // The remaining pages are written to a temporary file that replaces the source at the end.
        string DestFile = SourceFile.TempFileExt("RenraNix");
        using (FileStream fs = new FileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
          using (FileStream os = new FileStream(DestFile, FileMode.Create, FileAccess.Write)) {
            if (FileFunctions.FileTypes.IsPDF(SourceFile)) {
              PdfDocument doc = new PdfDocument(_PdfPassword, _PdfPassword, fs, null, GetPDFRepairOptions());
              PdfDocument newdoc = new PdfDocument();
              // Sorts the caller's array in place.
              Array.Sort(pages);
              int curIndex = 0;
              // An empty array makes pages[0] throw, which HandleErr reports; false is returned
              // and the source is unchanged.
              int nextPage = pages[0];
              // Walk example: pages {3,1} sorted to {1,3} on 5 pages keeps indices 0, 2 and 4.
              for (int i = 0; i < doc.Pages.Count; i++) {
                if (i < nextPage) {
                  newdoc.Pages.Add(doc.Pages[i]);
                } else if (i == nextPage) {
                  curIndex++;
                  // After the last deletion nextPage moves past the end, so every remaining page
                  // takes the i < nextPage branch.
                  if (curIndex <= pages.GetUpperBound(0)) {
                    nextPage = pages[curIndex];
                  } else {
                    // add all remaining pages
                    nextPage = doc.Pages.Count + 1;
                  }
                }
              }
              PdfSaveOptions options = new PdfSaveOptions();
              newdoc.Save(os, options);
            } else if (FileFunctions.FileTypes.IsTIFF(SourceFile)) {
              TiffDocument doc = new TiffDocument(fs);
              TiffDocument newdoc = new TiffDocument();
              Array.Sort(pages);
              int curIndex = 0;
              int nextPage = pages[0];
              for (int i = 0; i < doc.Pages.Count; i++) {
                if (i < nextPage) {
                  newdoc.Pages.Add(doc.Pages[i]);
                } else if (i == nextPage) {
                  // The TIFF walk checks the bound before advancing; the {1,3} example also keeps
                  // 0, 2 and 4.
                  if (curIndex < pages.GetUpperBound(0)) {
                    curIndex++;
                    nextPage = pages[curIndex];
                  } else {
                    nextPage = doc.Pages.Count + 1;
                  }
                }
              }
              newdoc.Save(os);
            }
          }
        }
        // Runs after both streams are closed by their using blocks, then replaces the source.
        Files.Move(DestFile, SourceFile, true, true, false);
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Re-encodes the TIFF SourceFile into DestFile using the TIFF encoder settings.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <returns></returns>
    public override bool ConvertTiffFile(string SourceFile, string DestFile) {
      if (base.ConvertTiffFile(SourceFile, DestFile)) {
        try {
          using(AtalaFileStream asf = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
            // ImageCollection reads every frame into memory. One Save then writes them with the
            // shared TIFF encoder, whose callback picks each page's compression.
            ImageCollection ic = new ImageCollection(asf, null);
            using(AtalaFileStream fs = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write)) {
              _encTIFF.Save(fs, ic, null);
            }
          }
          return true;
        } catch (Exception ex) {
          this.HandleErr(ex);
          return false;
        }
      }
      return false;
    }
    /// <summary>
    /// Convert files in filename collection to target type
    /// </summary>
    /// <param name="SourceFiles"></param>
    /// <param name="FileType"></param>
    /// <returns></returns>
    public override bool ConvertFiles(string[] SourceFiles, string FileType) {
      if (base.ConvertFiles(SourceFiles, FileType)) {
        try {
          // Progress totals the pages of every source file.
          this.StartProgress(GetTotalPageCount(SourceFiles, out this.PageCounts), SourceFiles);
          string file;
          for (int i = 0; i < SourceFiles.Length; i++) {
            if (this.CancelCurrentOp) break;
            file = SourceFiles[i];
            this.UpdateFileProgress(i);
            if (!file.IsInType(FileType)) {
              // Each file is converted and the original is then deleted; a file that could not be
              // converted is kept. Files already of the target type are left unchanged.
              if (ConvertMultiPage(file, file.SetType(FileType))) Files.Delete(file, true, false, 2000);
            }
          }
          this.EndProgress();
          return true;
        } catch (Exception ex) {
          this.HandleErr(ex);
          return false;
        }
      }
      return false;
    }
    #endregion // File Operations for PlugIn
    #region File Manipulation - Split, Merge, Insert, Replace Pages
    /// <summary>
    /// Splits file into files of FileSize pages if file is more than 1 page
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="FileSize"></param>
    /// <returns></returns> 
    public override string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4,
                                                                                                int FileSize = 1) {
      // Forwards with no page selection.
      return SplitFile(SourceFile, DestFile, Separator, PageNumberLength, FileSize, null);
    }
    public string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4, 
                                                                                            int FileSize = 1, int[] SelPages = null) {
      // A non-null first entry from the base makes this method return null without splitting;
      // otherwise the array is rebuilt below.
      string[] fileNames = base.SplitFile(SourceFile, DestFile, Separator, PageNumberLength, FileSize);
      if (fileNames[0] != null) return null;
      int fileNumber = 0;
      try {
        string tempFile = string.Empty;
        int splitSize = FileSize;
        int pageCount = this.GetPageCount(SourceFile);
        int pageIndex = 0;
        // SelPages holds split points. The first entry is the size of the first file, later
        // entries are positions where new files start, and a leading 0 is skipped. Example: {3,5}
        // on 8 pages gives files of 3, 2 and 3 pages; {0} alone throws "No pages selected."
        if (SelPages != null && SelPages.Length > 0) { 
          splitSize = SelPages[pageIndex];
          if (splitSize == 0) {
            if (SelPages.Length > 1) {
              pageIndex++;
              splitSize = SelPages[pageIndex];
            } else {
              throw new Exception("No pages selected.");
            }
          }
        }
        // A one-page source is copied as is, to DestFile or, if that exists, to a unique numbered
        // name.
        if (pageCount == 1) {
          fileNames[0] = DestFile;
          if (!File.Exists(DestFile)) {
            File.Copy(SourceFile, DestFile);
          } else {
            File.Copy(SourceFile, DestFile.UniqueFile(PageNumberLength, Separator, true));
          }
        } else {
          bool UpdateProgress = this.StartProgress(pageCount, null);
          using(AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
            if (SourceFile.IsInType("pdf")) {
              PdfDocument doc = null;
              PdfDocument newdoc = new PdfDocument();
              try {
                // If loading fails, the stream is repaired into a temporary file with FixPDF and
                // that file is opened without a password.
                doc = new PdfDocument(_PdfPassword, _PdfPassword, fs, null, null);
              } catch {
                // If we have a problem lets try to repair and then retry
                var tempName = SourceFile.TempFileExt("RenraNix");
                FixPDF(fs, tempName);
                doc = new PdfDocument(tempName);
              }
              // initialize file size array
              if (doc.Pages.Count % FileSize > 0) {
                // One name per chunk, rounded up: 10 pages with FileSize 3 gives 10 / 3 + 1 = 4
                // entries. FileSize 0 throws here, and the catch returns null.
                fileNames = new string[doc.Pages.Count / FileSize + 1];
              } else {
                fileNames = new string[doc.Pages.Count / FileSize];
              }
              // Split loop
              foreach (PdfPage page in doc.Pages) {
                if (this.CancelCurrentOp) break;
                // Pages collect into newdoc until splitSize reaches 0. The chunk is then saved
                // under the next unique name, and a new document starts.
                newdoc.Pages.Add(page);
                splitSize--;
                if (UpdateProgress) this.CurrentProgress = this.CurrentProgress + 1;
                if (splitSize == 0) {
                  tempFile = DestFile.UniqueFile(PageNumberLength, Separator, true);
                  fileNames[fileNumber] = tempFile;
                  newdoc.Save(tempFile);
                  newdoc.Close();
                  newdoc = new PdfDocument();
                  splitSize = FileSize;
                  if (SelPages != null) {
                    pageIndex = pageIndex + 1;
                    if (pageIndex < SelPages.Length) {
                      // Each later chunk's size is the gap between consecutive split points; after
                      // the last point, all remaining pages form one chunk.
                      splitSize = SelPages[pageIndex] - SelPages[pageIndex - 1];
                    } else {
                      splitSize = doc.Pages.Count - SelPages[SelPages.Length - 1];
                    }
                  }
                  fileNumber++;
                }
              }
              // Writes the final partial chunk. This also runs after a cancel, so pages gathered
              // before the break are still saved.
              if (splitSize > 0 && newdoc.Pages.Count > 0) {
                if (UpdateProgress) this.CurrentProgress = this.CurrentProgress + 1;
                tempFile = DestFile.UniqueFile(PageNumberLength, Separator, true);
                fileNames[fileNumber] = tempFile;
                fileNumber++;
                newdoc.Save(tempFile);
                newdoc.Close();
              }
              doc.Close();
              newdoc = null;
              doc = null;
            } else if (SourceFile.IsInType("tif")) {
              TiffDocument doc = new TiffDocument(fs);
              TiffDocument newdoc = new TiffDocument();
              // initialize file size array
              if (doc.Pages.Count % FileSize > 0) {
                fileNames = new string[doc.Pages.Count / FileSize + 1];
              } else {
                fileNames = new string[doc.Pages.Count / FileSize];
              }
              // Split Loop
              foreach (TiffPage page in doc.Pages) {
                // Same chunking for TIFF; here progress is counted before the page is added.
                if (this.CancelCurrentOp) break;
                if (UpdateProgress) this.CurrentProgress = this.CurrentProgress + 1;
                newdoc.Pages.Add(page);
                splitSize--;
                if (splitSize == 0) {
                  tempFile = DestFile.UniqueFile(PageNumberLength, Separator, true);
                  fileNames[fileNumber] = tempFile;
                  newdoc.Save(tempFile);
                  newdoc = new TiffDocument();
                  splitSize = FileSize;
                  fileNumber++;
                  if (SelPages != null) {
                    pageIndex = pageIndex + 1;
                    if (pageIndex < SelPages.Length) {
                      splitSize = SelPages[pageIndex] - SelPages[pageIndex - 1];
                    } else {
                      splitSize = doc.Pages.Count - SelPages[SelPages.Length - 1];
                    }
                  }
                }
              }
              if (splitSize > 0 && newdoc.Pages.Count > 0) {
                if (UpdateProgress) this.CurrentProgress = this.CurrentProgress + 1;
                tempFile = DestFile.UniqueFile(PageNumberLength, Separator, true);
                fileNames[fileNumber] = tempFile;
                newdoc.Save(tempFile);
                newdoc = null;
                fileNumber++;
              }
              newdoc = null;
              doc = null;
            }
          }
          if (UpdateProgress) this.EndProgress();
        }
      } catch (Exception ex) {
        this.HandleErr(ex);
        return null;
      }
      return fileNames;
    }
    public string[] SplitFile(string SourceFile, string DestFile, bool DeleteOriginal, int FileSize = 1) {
      string[] newFileNames = SplitFile(SourceFile, DestFile, this._FileSeparator, this._FileNumberLength, FileSize, null);
      // The original is deleted only when the split returned a non-null array.
      if (DeleteOriginal && newFileNames != null) Files.Delete(SourceFile, true, false, 2000);
      return newFileNames;
    }
    public string[] SplitFile(string SourceFile, string DestFile, bool DeleteOriginal, int FileSize = 1, int[] SelPages = null) {
      string[] newFileNames = SplitFile(SourceFile, DestFile, this._FileSeparator, this._FileNumberLength, FileSize, SelPages);
      if (DeleteOriginal && newFileNames != null) Files.Delete(SourceFile, true, false, 2000);
      return newFileNames;
    }
    /// <summary>
    /// Splits file in two if it is more than 1 page
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="PageNumber"></param>
    /// <returns></returns>
    public bool SplitFileInTwo(string SourceFile, string DestFile, int PageNumber) {
      // Splitting before page 1 would move nothing, so it returns false.
      if (PageNumber == 1) {
        return false;
      }
      try {
        if (SourceFile == DestFile) {
          // When both paths are the same, the destination gets a unique name so extraction does
          // not overwrite the source.
          DestFile = Files.UniqueFile(DestFile, _FileNumberLength, _FileSeparator, _NumberFirstFile);
        }
        int[] pages = new int[PageNumber - 1];
        // Example: PageNumber 4 gives {0,1,2}; those pages go to DestFile and are removed from
        // SourceFile, which keeps page 4 onward.
        for (int i = 0; i < PageNumber - 1; i++) pages[i] = i;
        return ExtractPages(SourceFile, DestFile, pages, true);
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Merges several tiff or pdf files in any order. New file name is put in FileName.
    /// If the filenames list is empty this will fail.
    /// </summary>
    /// <param name="SourceFiles"></param>
    /// <param name="RemoveSource"></param>
    /// <returns></returns>
    public override bool MergeFile(string[] SourceFiles, string DestFile, bool RemoveSource = true) {
      try {
        if (base.MergeFile(SourceFiles, DestFile, RemoveSource)) {
          // The destination is removed first so Combine writes a fresh file. Text files are
          // appended in order; a single file of a one-page type is copied. Nothing else is merged,
          // so the sources stay.
          if (File.Exists(DestFile)) Files.Delete(DestFile, false, false, 2000);
          if (DestFile.IsInType("pdf")) {
            // Combine writes the pages of SourceFiles in array order.
            PdfDocument.Combine(DestFile, SourceFiles);
          } else if (DestFile.IsInType("tif")) {
            TiffDocument.Combine(DestFile, SourceFiles);
          } else if (DestFile.IsInType("txt")) {
            foreach (string sfile in SourceFiles) {
              FileFunctions.TextFiles.AppendTextFiles(DestFile, sfile);
            }
          } else if (SourceFiles.Length == 1 && FileFunctions.FileTypes.GetFileType(SourceFiles[0]) == FileFunctions.FileTypes.GetFileType(DestFile)) {
            File.Copy(SourceFiles[0], DestFile);
          } else {
            return false;
          }
          // Sources are deleted only after a successful merge.
          if (RemoveSource) {
            foreach (string sfile in SourceFiles) {
              Files.Delete(sfile, true, false, 2000);
            }
          }
          return true;
        }
        return false;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Allows merge to different file type than source
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="InsertBeforePage"></param>
    /// <returns></returns>
    public override bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage) {
      return InsertPages(SourceFile, DestFile, InsertBeforePage, false);
    }
    /// <summary>
    /// Allows merge to different file type than source
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="InsertBeforePage"></param>
    /// <returns></returns>
    public bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage, bool ReplacePage) {
      if (!base.InsertPages(SourceFile, DestFile, InsertBeforePage)) return false;
      try {
        string tempFile = FileFunctions.FileTypes.GetFileExtension(DestFile).TempFileExt("RenraNix");
        // i sets where destination pages resume: 1 keeps the page at InsertBeforePage, 0 drops it
        // so the inserted pages replace it.
        int i = 1;
        if (ReplacePage) i = 0;
        if (FileFunctions.FileTypes.IsInType(DestFile, new string[] { "tif" })) {
          TiffDocument doc = new TiffDocument();
          using (AtalaFileStream insertfs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
            using (AtalaFileStream fs = new AtalaFileStream(DestFile, FileMode.Open, FileAccess.Read)) {
              TiffDocument ds = new TiffDocument(fs);
              TiffDocument insertDoc = new TiffDocument(insertfs);
              // Example: InsertBeforePage 3 on a 5-page file with 2 inserted pages gives d0, d1,
              // s0, s1, d2, d3, d4; with ReplacePage, d2 is dropped and 6 pages remain.
              for (int iBefore = 0; iBefore < InsertBeforePage - 1; iBefore++) doc.Pages.Add(ds.Pages[iBefore]);
              for (int iInsert = 0; iInsert < insertDoc.Pages.Count; iInsert++) doc.Pages.Add(insertDoc.Pages[iInsert]);
              for (int iAfter = InsertBeforePage - i; iAfter < ds.Pages.Count; iAfter++) doc.Pages.Add(ds.Pages[iAfter]);
              doc.Save(tempFile);
            }
          }
        } else {
          PdfDocument doc = new PdfDocument();
          // Both PDFs are opened by path with repair options, so load problems go to _PDFProblems.
          PdfDocument ds1 = new PdfDocument(_PdfPassword, _PdfPassword, DestFile, GetPDFRepairOptions());
          PdfDocument insertDoc = new PdfDocument(_PdfPassword, _PdfPassword, SourceFile, GetPDFRepairOptions());
          // This uses the same one-based layout as the TIFF branch. Both PDFs are opened with the
          // configured password.
          for (int iBefore = 0; iBefore < InsertBeforePage - 1; iBefore++) doc.Pages.Add(ds1.Pages[iBefore]);
          for (int iInsert = 0; iInsert < insertDoc.Pages.Count; iInsert++) doc.Pages.Add(insertDoc.Pages[iInsert]);
          for (int iAfter = InsertBeforePage - i; iAfter < ds1.Pages.Count; iAfter++) doc.Pages.Add(ds1.Pages[iAfter]);
          doc.Save(tempFile);
          ds1.Close();
          insertDoc.Close();
          doc.Close();
        }
        // The rebuilt file replaces the destination.
        Files.Move(tempFile, DestFile, true, false, false);
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Swaps out the pages of the destfile with corresponding pages from the sourcefile
    /// Sourcefile pages must correspond to order provided in pages array.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="pages"></param>
    /// <returns></returns>
    public bool ReplacePages(string SourceFile, string DestFile, int[] pages) {
      try {
        // Types must match, because pages are copied as document pages without conversion.
        if (FileFunctions.FileTypes.GetFileType(SourceFile) != FileFunctions.FileTypes.GetFileType(DestFile)) {
          return false;
        }
        if (!File.Exists(DestFile)) {
          // A missing destination receives the whole source through AppendFiles.
          AppendFiles(SourceFile, DestFile);
        } else {
          int i = 0;
          string tempFile = SourceFile.TempFileExt("RenraNix");
          using (AtalaFileStream sourceFs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
            using (AtalaFileStream destFs = new AtalaFileStream(DestFile, FileMode.Open, FileAccess.Read)) {
              if (SourceFile.IsPDF()) {
                PdfDocument sourceDoc = new PdfDocument(_PdfPassword, _PdfPassword, sourceFs, null, GetPDFRepairOptions());
                PdfDocument destDoc = new PdfDocument(_PdfPassword, _PdfPassword, destFs, null, GetPDFRepairOptions());
                PdfDocument tempDoc = new PdfDocument();
                for(int p = 0; p < destDoc.Pages.Count; p++) {
                  // pages must be ascending zero-based indices. Source page i fills destination
                  // position pages[i]; e.g. {1,3} over 5 pages gives d0, s0, d2, s1, d4. Entries
                  // at or beyond the destination count are never reached.
                  if (i < pages.Length && p == pages[i]) {
                    tempDoc.Pages.Add(sourceDoc.Pages[i]);
                    i++;
                  } else {
                    tempDoc.Pages.Add(destDoc.Pages[p]);
                  }
                }
                tempDoc.Save(tempFile);
                sourceDoc.Close();
                destDoc.Close();
                tempDoc.Close();
              } else {
                TiffDocument sourceDoc = new TiffDocument(sourceFs);
                TiffDocument destDoc = new TiffDocument(destFs);
                TiffDocument tempDoc = new TiffDocument();
                for (int p = 0; p < destDoc.Pages.Count; p++) {
                  if (i < pages.Length && p == pages[i]) {
                    tempDoc.Pages.Add(sourceDoc.Pages[i]);
                    i++;
                  } else {
                    tempDoc.Pages.Add(destDoc.Pages[p]);
                  }
                }
                tempDoc.Save(tempFile);
              }
            }
          }
          // The result replaces the destination; SourceFile is left for the caller to remove.
          Files.Move(tempFile, DestFile, true, false, false);
        }
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Replaces PDF page of DestFile with page InPageNumber from SourceFile.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="InPageNumber"></param>
    /// <param name="OutPageNumber"></param>
    /// <returns></returns>
    public override bool ReplacePDFPage(string SourceFile, string DestFile, int InPageNumber, int OutPageNumber) {
      try {
        if (!File.Exists(DestFile)) {
          AppendFiles(SourceFile, DestFile);
        } else {
          PdfDocument InDoc = new PdfDocument(_PdfPassword, _PdfPassword, SourceFile, GetPDFRepairOptions());
          PdfDocument OutDoc = new PdfDocument(_PdfPassword, _PdfPassword, DestFile, GetPDFRepairOptions());
          // Page numbers are one-based. A position past the end with a single-page source becomes
          // an append.
          if (OutDoc.Pages.Count < OutPageNumber && InDoc.Pages.Count == 1) {
            InDoc.Close();
            OutDoc.Close();
            AppendFiles(SourceFile, DestFile);
          } else {
            PdfDocument UpdatedDoc = new PdfDocument();
            for (int i = 0; i < OutDoc.Pages.Count; i++) {
              // Example: OutPageNumber 2 and InPageNumber 1 put the source's first page at index 1
              // and keep every other destination page.
              if (i == OutPageNumber - 1) {
                UpdatedDoc.Pages.Add(InDoc.Pages[InPageNumber - 1]);
              } else {
                UpdatedDoc.Pages.Add(OutDoc.Pages[i]);
              }
            }
            // The temporary name is built from the pdf extension, then the file replaces DestFile.
            string DestTempFile = "pdf".TempFileExt("RenraNix");
            UpdatedDoc.Save(DestTempFile);
            UpdatedDoc.Close();
            InDoc.Close();
            OutDoc.Close();
            Files.Move(DestTempFile, DestFile, true, false, false);
          }
        }
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    #endregion // File Manipulation
    #region Document Info functions - GetPageCount, GetPageCount(fs), GetPageCount(afs), GetPages, IsNativePDFPage
    /// <summary>
    /// Get the total pagecount of all files in the array and return sum. PageCounts is an out array of page counts.
    /// </summary>
    /// <param name="FileNames"></param>
    /// <param name="pageCounts"></param>
    /// <returns></returns>
    public int GetTotalPageCount(string[] FileNames, out int[] pageCounts) {
      int TotalPageCount = 0;
      int[] pageCountArray = new int[FileNames.Length];
      for (int i = 0; i < FileNames.Length; i++) {
        // Each file is opened once for its count; a file that cannot be read counts as 1.
        pageCountArray[i] = this.GetPageCount(FileNames[i]);
        TotalPageCount = TotalPageCount + pageCountArray[i];
      }
      pageCounts = pageCountArray;
      return TotalPageCount;
    }
    /// <summary>
    /// Returns the page count of the specified file.
    /// </summary>
    /// <param name="FileName"></param>
    /// <returns></returns>
    public override int GetPageCount(string SourceFile) {
      // When the image info cannot be read, 1 is returned so totals stay positive.
      int pageCount = 1;
      try {
        return Atalasoft.Imaging.Codec.RegisteredDecoders.GetImageInfo(SourceFile).FrameCount;
      } catch { }
      return pageCount;
    }
    /// <summary>
    /// Returns the page count of the open filestream
    /// </summary>
    /// <param name="fs"></param>
    /// <returns></returns>
    public int GetPageCount(FileStream fs) {
      // The caller's position is restored in finally; unlike the path overload, a failure gives 0.
      long pos = fs.Position;
      int frames = 0;
      try {
        frames = Atalasoft.Imaging.Codec.RegisteredDecoders.GetImageInfo(fs).FrameCount;
      } catch { 
      } finally {
        fs.Position = pos;
      }
      return frames;
    }
    /// <summary>
    /// Returns the page count of the open filestream
    /// </summary>
    /// <param name="fs"></param>
    /// <returns></returns>
    public int GetPageCount(AtalaFileStream fs) {
      // Same as the FileStream overload: position restored, 0 on failure.
      long pos = fs.Position;
      int frames = 0;
      try {
        frames = Atalasoft.Imaging.Codec.RegisteredDecoders.GetImageInfo(fs).FrameCount;
      } catch {
      } finally {
        fs.Position = pos;
      }
      return frames;
    }
    /// <summary>
    /// Returns an array of page index values for selecting even, odd or both pages.
    /// </summary>
    /// <param name="TotalPages"></param>
    /// <param name="EvenPages"></param>
    /// <param name="OddPages"></param>
    /// <returns></returns>
    public int[] GetPages(int TotalPages, bool EvenPages, bool OddPages) {
      int[] pages = null;
      // Both flags give every zero-based index.
      if (EvenPages && OddPages) {
        pages = new int[TotalPages];
        for (int i = 0; i < TotalPages; i++) pages[i] = i;
      } else {
        // With an odd total: 5 pages, even only, gives (5-1)/2 = 2 slots {1,3}; odd only gives 3
        // slots {0,2,4}; a 1-page file with even only leaves pages null.
        if ((TotalPages % 2) == 1) {
          if (EvenPages) {
            // Special case when total pages is 1
            if (TotalPages > 1) pages = new int[(TotalPages - 1) / 2];
          } else {
            pages = new int[(TotalPages + 1) / 2];
          }
        } else {
          // With an even total: 6 pages gives 3 slots, {1,3,5} for even or {0,2,4} for odd.
          pages = new int[TotalPages / 2];
        }
        if (pages != null) {
          for (int i = 0; i <= pages.GetUpperBound(0); i++) {
            // Even pages in one-based terms are odd zero-based indices; when both flags are false,
            // the odd-page indices are returned.
            if (EvenPages) {
              pages[i] = i * 2 + 1;
            } else {
              pages[i] = i * 2;
            }
          }
        }
      }
      return pages;
    }
    /// <summary>
    /// Returns true if the page for the specified PDF file can be processed natively by dotImage when converted to TIFF.
    /// </summary>
    /// <param name="fileName"></param>
    /// <param name="PageNum"></param>
    /// <returns></returns>
    public override bool IsNativePDFPage(string fileName, int PageNum) {
      if (base.IsNativePDFPage(fileName, PageNum)) {
        try {
          bool singlepage = false;
          // A non-PDF file is treated as a single image, so the result is false.
          if (fileName.IsInType("pdf")) {
            using (FileStream fNative = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)) {
              Document doc = new Document(fNative);
              // PageNum is one-based; the file is opened with shared read/write access so another
              // open handle does not block it.
              singlepage = doc.Pages[PageNum - 1].SingleImageOnly;
              doc.Dispose();
            }
          } else {
            singlepage = true;
          }
          // True only when the page holds more than a single image; any exception gives false.
          return !singlepage;
        } catch {
          return false;
        }
      }
      return false;
    }
    #endregion // Document Info functions
    #region Conversion support functions - SaveTiffPage, ResampleImage, SavePDFPage, SaveImageAs, SavePagesAs
    /// <summary>
    /// Saves the specified page of the multipage tiff SourceFile to the multipage tiff DestFile
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="PageNumber"></param>
    /// <returns></returns>
    public override bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false) {
      if (!base.SaveTiffPage(SourceFile, DestFile, PageNumber, NewDPIX, NewDPIY, ConvertPages)) return false;
      try {
        using (FileStream fs = new FileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
          bool filexists = File.Exists(DestFile);
          string sPath = DestFile;
          // If the destination exists, the page is written to a unique numbered file first, then
          // appended and the temporary file deleted.
          if (filexists) sPath = DestFile.UniqueFile(this.FileNumberLength, this.FileSeparator, this.NumberFirstFile);
          using (FileStream ofs = new FileStream(sPath, FileMode.OpenOrCreate, FileAccess.Write)) {
            // PageNumber is one-based, so frame PageNumber - 1 is read.
            using (AtalaImage ai = new AtalaImage(fs, PageNumber - 1, null)) {
              AtalaImage ai2;
              // No conversion requested, or a page whose vertical resolution differs from
              // PDFYResolution, keeps its size; e.g. ConvertPages with a 200 dpi page while
              // PDFYResolution is 300 takes this branch. ResampleImage may still threshold 1-bit
              // pages and reduce 32-bit ones.
              if (!ConvertPages || ai.Resolution.Y != PDFYResolution) {
                ai2 = this.ResampleImage(ai, 0, 0, ConvertOption.NoConvert);
              } else {
                ai2 = this.ResampleImage(ai, NewDPIX, NewDPIY, ColorConvert);
              }
              // Saved with the shared TIFF encoder, so the per-page compression callback applies.
              this._encTIFF.Save(ofs, ai2, null);
              ai2.Dispose();
            }
          }
          if (filexists) {
            AppendFiles(sPath, DestFile);
            Files.Delete(sPath, true, false, 2000);
          }
        }
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    public AtalaImage ResampleImage(AtalaImage ai, int NewDPIX = 0, int NewDPIY = 0, ConvertOption ColorConvert = ConvertOption.NoConvert) {
      // Resizing happens only when both new resolutions are positive.
      if (NewDPIX > 0 && NewDPIY > 0) {
        float xscale = (float)(NewDPIX / ai.Resolution.X);
        float yscale = (float)(NewDPIY / ai.Resolution.Y);
        if (xscale != 1.0 || yscale != 1.0) {
          // Width and height scale by new over current resolution; e.g. 1000 x 1500 at 300 dpi to
          // 600 dpi gives 2000 x 3000.
          var resize = new ResampleCommand(new System.Drawing.Size((int)(ai.Width * xscale), (int)(ai.Height * yscale)));
          // The new Dpi keeps the image's resolution units.
          var resolution = new Atalasoft.Imaging.Dpi(NewDPIX, NewDPIY, ai.Resolution.Units);
          ai = resize.Apply(ai).Image;
          ai.Resolution = resolution;
        }
      }
      int depth = AtaFunctions.ActualColorDepth(ai, false);
      // Thresholding runs for Binarize, or for a 1-bit image with no conversion requested. The
      // image passed to it is disposed and the thresholded result returned.
      if (ColorConvert == ConvertOption.Binarize || (depth == 1 && ColorConvert == ConvertOption.NoConvert)) {
        var binarize = new Atalasoft.Imaging.ImageProcessing.Document.DynamicThresholdCommand();
        binarize.ApplyToAnyPixelFormat = true;
        var rslt = binarize.Apply(ai).Image;
        ai.Dispose();
        return rslt;
      }
      // 32-bit images are returned as 24-bit BGR.
      if (ai.ColorDepth == 32) {
        ai = ai.GetChangedPixelFormat(PixelFormat.Pixel24bppBgr);
      }
      return ai;
    }
    /// <summary>
    /// Saves a page in a multipage PDF to the specified file.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="PageNumber"></param>
    /// <returns></returns>
    public override bool SavePDFPage(string SourceFile, string DestFile, int PageNumber) {
      if (base.SavePDFPage(SourceFile, DestFile, PageNumber)) {
        try {
          PdfDocument doc = new PdfDocument(_PdfPassword, _PdfPassword, SourceFile, GetPDFRepairOptions());
          // PageNumber is one-based; the object initializer adds that single page to the new
          // document.
          PdfDocument newDoc = new PdfDocument {Pages = {doc.Pages[PageNumber - 1]}};
          newDoc.Save(DestFile);
          doc.Close();
          newDoc.Close();
          return true;
        } catch (Exception ex) {
          this.HandleErr(ex);
          return false;
        }
      }
      return false;
    }
    /// <summary>
    /// Saves a single page image, or the specified page of a multipage image, to DestFile.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="PageNumber"></param>
    /// <returns></returns>
    public override bool SaveImageAs(string SourceFile, string DestFile, int PageNumber) {
      bool retval = false;
      if (base.SaveImageAs(SourceFile, DestFile, PageNumber)) {
        using (AtalaFileStream afs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
          // A single-frame file is decoded without a frame index; otherwise the one-based
          // PageNumber selects the frame.
          if (GetPageCount(afs) == 1) {
            retval = SaveImageAs(afs, DestFile);
          } else {
            retval = SaveImageAs(afs, DestFile, PageNumber);
          }
        }
        return retval;
      }
      return false;
    }
    /// <summary>
    /// Saves a single page image (its first page) to DestFile.
    /// </summary>
    public bool SaveImageAs(string SourceFile, string DestFile) {
      return SaveImageAs(SourceFile, DestFile, 1);
    }
    private bool SaveImageAs(AtalaFileStream afs, string DestFile) {
      try {
        afs.Seek(0, SeekOrigin.Begin);
        using (AtalaImage ai = new AtalaImage(afs, null)) {
          // The encoder comes from DestFile's type.
          ai.Save(DestFile, this.GetImageEncoder(DestFile), null);
        }
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    private bool SaveImageAs(AtalaFileStream afs, string DestFile, int PageNumber) {
      try {
        afs.Seek(0, SeekOrigin.Begin);
        using (AtalaImage ai = new AtalaImage(afs, PageNumber - 1, null)) {
          ai.Save(DestFile, this.GetImageEncoder(DestFile), null);
        }
        return true;
      } catch (Exception ex) {
        this.HandleErr(ex);
        return false;
      }
    }
    /// <summary>
    /// Saves a group of pages from a multipage image to a multipage image of the same type.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="PageNumbers"></param>
    /// <returns></returns>
    public override bool SavePagesAs(string SourceFile, string DestFile, int[] PageNumbers) {
      bool retval = false;
      if (base.SavePagesAs(SourceFile, DestFile, PageNumbers)) {
        try {
          FileFunctions.FileTypes.DocFileTypes stype = FileFunctions.FileTypes.GetFileType(SourceFile);
          FileFunctions.FileTypes.DocFileTypes dtype = FileFunctions.FileTypes.GetFileType(DestFile);
          // Same multipage type: zero-based page indices are copied as document pages in array
          // order.
          if (stype == dtype && FileFunctions.FileTypes.IsMultiPage(stype)) {
            // Both are same type and multipage.
            if (stype == FileFunctions.FileTypes.DocFileTypes.TIFF) {
              using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
                TiffDocument doc = new TiffDocument(fs);
                TiffDocument newDoc = new TiffDocument();
                foreach (int i in PageNumbers) {
                  newDoc.Pages.Add(doc.Pages[i]);
                }
                using (AtalaFileStream ofs = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write)) {
                  newDoc.Save(ofs);
                }
              }
            } else {
              using (AtalaFileStream fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read)) {
                PdfDocument doc = new PdfDocument(_PdfPassword, _PdfPassword, fs, null, GetPDFRepairOptions());
                PdfDocument newDoc = new PdfDocument();
                foreach (int i in PageNumbers) {
                  newDoc.Pages.Add(doc.Pages[i]);
                }
                using (AtalaFileStream ofs = new AtalaFileStream(DestFile, FileMode.Create, FileAccess.Write)) {
                  newDoc.Save(ofs);
                }
              }
            }
          } else {
            // Other combinations export each page through SaveImageAs with the one-based index i +
            // 1, all to DestFile.
            foreach (int i in PageNumbers) {
              this.SaveImageAs(SourceFile, DestFile, i + 1);
            }
          }
          retval = true;
        } catch (Exception ex) {
          // The error is reported and retval stays false.
          this.HandleErr(ex);
        }
      }
      return retval;
    }
    /// <summary>
    /// Returns a string containing the text from the PDF file and also saves it if DestFile is specified.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    public string GetPDFText(string SourceFile, string DestFile = "", bool UseUnicode = false) {
      return GetPDFText(SourceFile, DestFile, UseUnicode, false);
    }
    /// <summary>
    /// Extracts the text of all pages and writes it to DestFile if a full path is given.
    /// </summary>
    /// <param name="SourceFile"></param>
    /// <param name="DestFile"></param>
    /// <param name="UseUnicode"></param>
    /// <param name="KeepPDFDoc"></param>
    /// <returns></returns>
    private string GetPDFText(string SourceFile, string DestFile = "", bool UseUnicode = false, bool KeepPDFDoc = false) {
      string fulltext = string.Empty;
      try {
        PdfTextPage page = null;
        using (PdfTextDocument pdfTextDoc = new PdfTextDocument(SourceFile, this.PdfPassword)) {
          // OutputLineEnd is switched off for the extracted page text.
          pdfTextDoc.OutputLineEnd = false;
          // Get full text of PDF file.
          for (int p = 0; p < pdfTextDoc.PageCount; p++) {
            page = pdfTextDoc.GetPage(p);
            // Each page is preceded by two NewLines, so pages "A" and "B" give NewLine, NewLine,
            // "A", NewLine, NewLine, "B".
            fulltext += Environment.NewLine + Environment.NewLine +
                        page.GetText(0, page.CharCount);
          }
          // A file is written only for a full path. Unicode writes UTF-16; ASCII turns non-ASCII
          // characters into '?'.
          if (Files.IsFullPath(DestFile)) {
            if (UseUnicode) {
              using (StreamWriter sw = new StreamWriter(DestFile, false, Encoding.Unicode)) {
                sw.Write(fulltext);
              }
            } else {
              using (StreamWriter sw = new StreamWriter(DestFile, false, Encoding.ASCII)) {
                sw.Write(fulltext);
              }
            }
          }
        }
      } catch (Exception ex) { this.HandleErr(ex); }
      // After an error, the text gathered so far is still returned.
      return fulltext;
    }
    private Dictionary<string, string> FieldValues;
    private string curPdfFormFile = string.Empty;
    /// <summary>
    /// Note: Running though all fields in each call is slow. 
    ///       Keeping previous FieldValues and reading from table only if 
    ///       new PDFForm field is desired.
    /// </summary>
    /// <param name="FileName"></param>
    /// <param name="FieldName"></param>
    /// <returns></returns>
    public string GetPDFFormField(string FileName, string FieldName) {
      try {
        // Values are read once per file name; later calls for the same name use the stored table,
        // including after SetPDFFormField changes the file.
        if (FileName != this.curPdfFormFile) {
          this.curPdfFormFile = FileName;
          this.FieldValues = new Dictionary<string, string>();
          // FileMode.Open without an access argument requests read and write, so a read-only file
          // throws and the catch returns an empty string.
          using (FileStream stream = new FileStream(FileName, FileMode.Open)) {
            using (PdfGeneratedDocument generatedDocument = new PdfGeneratedDocument(stream)) {
              if (generatedDocument.Form != null) {
                foreach (Atalasoft.PdfDoc.Generating.Forms.IFormElement fe in generatedDocument.Form.Fields) {
                  // Only text widget fields are stored.
                  if (fe is Atalasoft.PdfDoc.Generating.Annotations.TextWidgetAnnotation) {
                    Atalasoft.PdfDoc.Generating.Annotations.TextWidgetAnnotation txtFld = fe as Atalasoft.PdfDoc.Generating.Annotations.TextWidgetAnnotation;
                    // A repeated field name makes Add throw, and the call returns an empty string.
                    this.FieldValues.Add(txtFld.FieldName, txtFld.TextValue);
                  }
                }
              }
            }
          }
        }
        // An exact field name is checked first. Otherwise "ALL" in any case returns every field as
        // name|value lines, and any other name gives an empty string.
        if (this.FieldValues.ContainsKey(FieldName)) {
          return this.FieldValues[FieldName];
        } else if (FieldName.ToUpper() == "ALL") {
          StringBuilder sb = new StringBuilder();
          foreach (KeyValuePair<string, string> item in this.FieldValues) {
            sb.AppendLine(item.Key + "|" + item.Value);
          }
          return sb.ToString();
        } else return string.Empty;
      } catch {
        return string.Empty;
      }
    }
    private Atalasoft.PdfDoc.Generating.Forms.IFormElement GetPDFField(Atalasoft.PdfDoc.Generating.Forms.PdfForm frm, 
                                                            string FieldName) {
      // Linear search; returns the first field with that name, or null.
      for (int i = 0; i < frm.Fields.Count; i++) {
        if (frm.Fields[i].FieldName == FieldName) {
          return frm.Fields[i];
        }
      }
      return null;
    }
    /// <summary>
    /// Assign the NewFieldValues to the specified FieldNames in a PDF form.
    /// </summary>
    /// <param name="FileName"></param>
    /// <param name="FieldNames"></param>
    /// <param name="NewFieldValues"></param>
    /// <returns></returns>
    public string SetPDFFormField(string FileName, string[] FieldNames, string[] NewFieldValues) {
      try {
        if (!File.Exists(FileName)) {
          throw new Exception("PDF Form File not Found: " + FileName);
        }
        // An empty name array or a count mismatch is rejected before the file is opened.
        if (FieldNames.Length != NewFieldValues.Length || FieldNames.Length==0) {
          throw new Exception("Field names and values must have same number or elements.");
        }
        string destfile = "pdf".TempFileExt("RenraNix");
        using (FileStream stream = new FileStream(FileName, FileMode.Open)) {
          using (PdfGeneratedDocument generatedDocument = new PdfGeneratedDocument(stream)) {
            if (generatedDocument.Form != null) {
              // Each name sets every text widget carrying that name, so duplicate field names all
              // get the same value.
              for (int i = 0; i < FieldNames.Length; i++) {
                foreach (Atalasoft.PdfDoc.Generating.Forms.IFormElement fe in generatedDocument.Form.Fields) {
                  if (fe is Atalasoft.PdfDoc.Generating.Annotations.TextWidgetAnnotation && fe.FieldName == FieldNames[i]) {
                    (fe as Atalasoft.PdfDoc.Generating.Annotations.TextWidgetAnnotation).TextValue = NewFieldValues[i];
                  }
                }
              }
            }
            // The edited document is saved to a temporary file, which then replaces the original.
            using (FileStream fileStream = new FileStream(destfile, FileMode.OpenOrCreate, FileAccess.ReadWrite)) {
              generatedDocument.Save(fileStream);
            }
          }
        }
        Files.Move(destfile, FileName, true, true, false);
        return string.Empty;
      } catch (Exception ex) {
        // Any failure is returned as its message; an empty string means the fields were written.
        return ex.Message;
      }
    }
    #endregion conversion support functions
  }
}
