/*
 * Exposes document-file operations to COM clients through one object. Almost every call forwards
 * to a single Simple.ImageEdit.FileClient, which is created on first use and then reused, so
 * settings such as the PDF password, file-number length and JPEG quality carry over to later calls
 * on the same instance. OCR goes through a separate OCREditor, also created on first use.
 * ShowWizard or LoadSettings fills JobSettings, and ReadBarcodes passes those settings to each new
 * barcode reader when they are present. GetMatchingField answers only from the reader kept by the
 * most recent ReadBarcodes call.
 */
#region 'Usings'
using System;
using System.IO;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Microsoft.Win32;
#endregion

namespace Simple.FileEditor.Client
{
    /// <summary>
    /// ClassInterfaceType.None generates no class interface, so COM clients reach members only
    /// through iFileClient, the default interface. The ProgId lets late-bound callers create the
    /// object by name.
    /// </summary>
    [Guid("5EF0BC10-1876-4EE9-97F9-7FAFCB701A08"), ProgId("FileEditorClient")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComDefaultInterface(typeof(iFileClient))]
    [ComVisible(true)]
    public class FileClient : iFileClient
    {
        #region 'Constructors'

        /// <summary>
        /// The Atalasoft assembly license is registered here, before any imaging object exists. The
        /// fc and imgOCR helpers are built only on their first use, so the license is already in
        /// place when they run.
        /// </summary>
        public FileClient()
        {
            Atalasoft.Licensing.AtalaLicense.SetAssemblyLicense(string.Concat("<?xml version='1.0' encoding='utf-8'?>\r\n            <License>\r\n              <Assembly>Atalasoft.dotImage.Barcoding.Reading</Assembly>\r\n              <Assembly>Atalasoft.PdfDoc</Assembly>\r\n              <Assembly>Atalasoft.dotImage</Assembly>\r\n              <Assembly>Atalasoft.DotTwain</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Dicom</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Dwg</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Isis</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Jbig2</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Jpeg2000</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Pdfium</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Ocr</Assembly>\r\n              <Assembly>Atalasoft.dotImage.FormsProcessing</Assembly>\r\n              <Assembly>Atalasoft.dotImage.Office</Assembly>\r\n              <Version>", "11.2", "</Version>\r\n              <Name>ATALASOFT_ATL_Dravibex_Simple.FileEditor.Client_11.2_2020-12-14</Name>\r\n              <ServerCPUs>8</ServerCPUs>\r\n              <TiedAssembly>Simple.FileEditor.Client</TiedAssembly>\r\n              <Flag name='AdvancedDocClean' />\r\n              <Flag name='AdvancedPhotoEffects' />\r\n              <Flag name='PdfTranslator' />\r\n              <Flag name='Abbyy' />\r\n              <Flag name='All1Dand2D' />\r\n              <Flag name='Document' />\r\n              <Flag name='v2Signature' />\r\n              <Signature>YOUR_ATALASOFT_LICENSE_SIGNATURE</Signature>\r\n            </License>"));
        }
        #endregion

        #region 'Storage Variables'
        /// <summary>
        /// Stays null until the fc property is first read. After that the same instance serves
        /// every later call.
        /// </summary>
        private Simple.ImageEdit.FileClient _fc;
        /// <summary>
        /// Creates the wrapped client once and returns that same instance each time. DisableExtract
        /// is set to true on every read, not only when the instance is created.
        /// </summary>
        private Simple.ImageEdit.FileClient fc
        {
            get
            {
                if (_fc == null) {
                    _fc = new Simple.ImageEdit.FileClient();
                }

                // disable the preview in extraction 
                _fc.DisableExtract = true;
                return _fc;

            }
        }

        /// <summary>
        /// Holds the OCR engine, created on the first OCRImage call and reused by later calls.
        /// </summary>
        private Simple.OCREdit.OCREditor _imgOCR;
        private Simple.OCREdit.OCREditor imgOCR
        {
            get
            {
                if (_imgOCR == null)
                    _imgOCR = new Simple.OCREdit.OCREditor();
                return _imgOCR;
            }
        }

        /// <summary>
        /// Holds the language that OCRImage passes to SetLanguage. It is "English" until a caller
        /// sets OCRLanguage.
        /// </summary>
        private string _OCRLanguage = "English";
        /// <summary>
        /// Stays null until LoadSettings runs. While it is null, ReadBarcodes builds its reader
        /// with null settings.
        /// </summary>
        public Simple.Settings.UserSettings JobSettings;
        private string _ConfigFile = string.Empty;

        #endregion

        #region "File Management"

        public void New()
        {
        }

        public Atalasoft.Imaging.Codec.ImageDecoder GetImageDecoder(string FilePath)
        {
            return fc.GetImageDecoder(FilePath);
        }

        public Atalasoft.Imaging.Codec.ImageEncoder GetImageEncoder(string FilePath)
        {
            return fc.GetImageEncoder(FilePath);
        }

        /// <summary>
        /// The value is stored on the shared fc instance, so it applies to every later PDF
        /// operation made through this object.
        /// </summary>
        public string PdfPassword
        {
			get => fc.PdfPassword;
			set => fc.PdfPassword = value;
		}

        public string OCRLanguage
        {
			get => _OCRLanguage;
			set => _OCRLanguage = value;
		}

        public bool IsNativePDFPage(string fileName, int PageNum)
        {
            return fc.IsNativePDFPage(fileName, PageNum);
        }

        public void PrintPDF(string fileName, bool showDialog = false)
        {
            fc.PrintPDF(fileName, showDialog);
        }

        /// <summary>
        /// SourceFiles is never reassigned here, so the ref array comes back to the caller
        /// unchanged. Address, subject and body default to empty strings.
        /// </summary>
        public void EmailFiles(ref string[] SourceFiles, string EmailAddress = "", string Subject = "", string Body = "")
        {
            Simple.FileFunctions.MAPIMail.EmailFies(SourceFiles, EmailAddress, Subject, Body);
        }

        public string FixPDF(string fileName, string fixedFileName)
        {
            return fc.FixPDF(fileName, fixedFileName);
        }

        public bool AppendFiles(string SourceFile, string DestFile)
        {
            return fc.AppendFiles(SourceFile, DestFile);
        }

        public bool ExportSelectedFiles(ref string[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals)
        {
            return fc.ExportSelectedFiles(SourceFiles, DestFile, Overwrite, RemoveOriginals);
        }

        /// <summary>
        /// Wraps the single path in an array with Strings.StringArray and reuses the multi-file
        /// export. For example, "a.tif" becomes a one-element array holding "a.tif".
        /// </summary>
        public bool ExportFile(string SourceFile, string DestFile, bool Overwrite, bool RemoveOriginals)
        {
            string[] x = Simple.FileFunctions.Strings.StringArray(SourceFile);
            return ExportSelectedFiles(ref x, DestFile, Overwrite, RemoveOriginals);
        }

        private bool ExportSelectedFrames(Simple.FileEditor.FileFramePair[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals)
        {
            return fc.ExportSelectedFrames(SourceFiles, DestFile, Overwrite, RemoveOriginals);
        }

        public bool ConvertTiffFile(string SourceFile, string DestFile)
        {
            return fc.ConvertTiffFile(SourceFile, DestFile);
        }

        public bool ConvertFiles(ref string[] SourceFiles, string FileType)
        {
            return fc.ConvertFiles(SourceFiles, FileType);
        }

        public string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4, int FileSize = 1)
        {
            return fc.SplitFile(SourceFile, DestFile, Separator, PageNumberLength, FileSize, null);
        }

        public bool SplitFileInTwo(string SourceFile, string DestFile, int PageNumber)
        {
            return fc.SplitFileInTwo(SourceFile, DestFile, PageNumber);
        }

        public bool MergeFile(ref string[] SourceFiles, string DestFile, bool RemoveSource = true)
        {
            return fc.MergeFile(SourceFiles, DestFile, RemoveSource);
        }

        public bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage)
        {
            return fc.InsertPages(SourceFile, DestFile, InsertBeforePage);
        }

        /// <summary>
        /// Uses the InsertPages overload that takes the extra ReplacePage flag, while the plain
        /// InsertPages method uses the overload without it.
        /// </summary>
        public bool ReplacePage(string SourceFile, string DestFile, int InsertBeforePage, bool ReplacePage)
        {
            return fc.InsertPages(SourceFile, DestFile, InsertBeforePage, ReplacePage);
        }

        /// <summary>
        /// Wraps the single page number in a one-element array, so it takes the same path as
        /// DeletePages.
        /// </summary>
        public bool DeletePage(string SourceFile, int page)
        {
            return fc.DeletePages(SourceFile, new int[] {
				page
			});
        }

        public bool DeletePages(string SourceFile, int[] pages)
        {
            return fc.DeletePages(SourceFile, pages);
        }

        public bool ReplacePDFPage(string SourceFile, string DestFile, int InPageNumber, int OutPageNumber)
        {
            return fc.ReplacePDFPage(SourceFile, DestFile, InPageNumber, OutPageNumber);
        }

        public int GetPageCount(string SourceFile)
        {
            return fc.GetPageCount(SourceFile);
        }

        public int GetPageCount(FileStream fs, string fileName)
        {
            return GetPageCount(fs);
        }

        private int GetPageCount(FileStream fs)
        {
            return fc.GetPageCount(fs);
        }

        public bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false)
        {
            return fc.SaveTiffPage(SourceFile, DestFile, PageNumber, NewDPIX, NewDPIY, ConvertPages);
        }

        /// <summary>
        /// First splits SourceFile into one-page files, passing a file size of 1 and a destination
        /// that has gone through FileTypes.SetType with "pdf". It then converts the split paths to
        /// "tif". For example, a 3-page PDF yields three split files, which are then converted.
        /// Only the conversion result is returned, not the split file paths.
        /// </summary>
        public bool SplitPDFToTiff(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4)
        {
            // first split the file
            string[] x = fc.SplitFile(SourceFile, Simple.FileFunctions.FileTypes.SetType(DestFile, "pdf"), Separator, PageNumberLength, 1, null);

            // convert to tiff
            return fc.ConvertFiles(x, "tif");
        }

        public bool SavePDFPage(string SourceFile, string DestFile, int PageNumber)
        {
            return fc.SavePDFPage(SourceFile, DestFile, PageNumber);
        }

        public bool SaveImageAs(string SourceFile, string DestFile, int PageNumber)
        {
            return fc.SaveImageAs(SourceFile, DestFile, PageNumber);
        }

        public bool SavePagesAs(string SourceFile, string DestFile, int[] PageNumbers)
        {
            return fc.SavePagesAs(SourceFile, DestFile, PageNumbers);
        }

        #endregion

        #region "File Settings"

        public void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType)
        {
            fc.SetJpegQuality(NewValue, BWCompType, ColorCompType);
        }

        public void SetPDFResolution(int xres, int yres)
        {
            fc.SetPDFResolution(xres, yres);
        }

        public void SetColorConvertOption(int ColorConvertSetting)
        {
            fc.SetColorConvertOption(ColorConvertSetting);
        }


        #endregion

        #region ' File Naming '

        /// <summary>
        /// Forwards to Strings.MatchRegEx with an empty string as its final argument. Reverse
        /// defaults to false.
        /// </summary>
        public string MatchRegEx(string Expression, string TextToSearch, bool Reverse = false)
        {
            return Simple.FileFunctions.Strings.MatchRegEx(Expression, TextToSearch, Reverse, "");
        }

        public string ReplaceRegEx(string FindExpression, string ReplaceExpresion, string TextToSearch, bool IgnoreCase = true)
        {
            return Simple.FileFunctions.Strings.Replace(FindExpression, ReplaceExpresion, TextToSearch, IgnoreCase);
        }

        #endregion

        #region "Config File"

        public string ConfigFile
        {
			get => _ConfigFile;
			set => _ConfigFile = value;
		}

        /// <summary>
        /// Records fileName as ConfigFile straight away, even before the wizard runs. A non-empty
        /// name opens the wizard on that file, and an empty or null name starts it blank.
        /// </summary>
        public void ShowWizard(string fileName, bool DialogMode)
        {
            // set the config file where passed in
            ConfigFile = fileName;

            // create a new instance
            Simple.Settings.Wizard.SettingsWizard Wizard;
            if (string.IsNullOrEmpty(fileName) == false) {
                Wizard = new Simple.Settings.Wizard.SettingsWizard(fileName);
            }
            else {
                Wizard = new Simple.Settings.Wizard.SettingsWizard();
            }
            // show the dialog based on the mode
            if (DialogMode) {
                // Blocks until the user closes the wizard. The method then continues only if the
                // wizard's saved config file exists on disk, and otherwise returns without loading
                // anything.
                Wizard.ShowDialog();
                if (File.Exists(Wizard.SavedConfigFile)) {
                    ConfigFile = Wizard.SavedConfigFile;
                }
                else {
                    return;
                }
            }
            else {
                // Shows the wizard modelessly and returns at once, so the load below uses the
                // fileName passed in, not anything the user later saves.
                Wizard.Show();
            }

            // if there is a config file selected, then load it
            if (File.Exists(ConfigFile)) {
                // Loads settings only when the chosen path exists, so a missing or empty path
                // leaves JobSettings as it was.
                LoadSettings(ConfigFile);
            }
        }

        /// <summary>
        /// Returns an empty string on success, or the exception message on failure. ConfigFile and
        /// JobSettings are replaced before the file is opened, so after a failure JobSettings still
        /// points to the new instance rather than to the earlier settings.
        /// </summary>
        public string LoadSettings(string filename)
        {
            try {
                ConfigFile = filename;
                JobSettings = new Simple.Settings.UserSettings();
                JobSettings.OpenConfigFile(filename);
                return string.Empty;
            }
            catch (Exception ex) {
                return ex.Message;
            }
        }

        /// <summary>
        /// Shows the autofill dialog modally with the result string. It reads SelectedItem after
        /// the dialog returns, then closes the form and returns the index.
        /// </summary>
        public int GetAutofillMatch(string AutofillResults)
        {
            Simple.ImageControls.AutofillDialog frm = new Simple.ImageControls.AutofillDialog() {
				ResultString = AutofillResults
			};
            frm.ShowDialog();
            int retVal = frm.SelectedItem;
            frm.Close();
            return retVal;
        }

        /// <summary>
        /// Opens the same dialog in cascade mode with both key values. It returns GetSelection()
        /// once the modal dialog is dismissed.
        /// </summary>
        public string GetAutofillCascade(string AutofillData, string KeyValue1, string KeyValue2)
        {
            Simple.ImageControls.AutofillDialog frm = new Simple.ImageControls.AutofillDialog() {
				CascadeMode = true,
				ResultString = AutofillData,
				Value1 = KeyValue1,
				Value2 = KeyValue2
			};
            frm.ShowDialog();
            string retVal = frm.GetSelection();
            frm.Close();
            return retVal;
        }
        #endregion

        #region 'Read PDF Field'
        public string GetPDFText(string SourceFile, string DestFile = "", bool UseUnicode = false)
        {
            return fc.GetPDFText(SourceFile, DestFile, UseUnicode);
        }

        public string GetPDFFormField(string FileName, string FieldName)
        {
            return fc.GetPDFFormField(FileName, FieldName);
        }

        public string SetPDFFormField(string FileName, ref string[] FieldNames, ref string[] FieldValues)
        {
            return fc.SetPDFFormField(FileName, FieldNames, FieldValues);
        }
        #endregion

        #region "OCR Management"

        /// <summary>
        /// Applies the current OCRLanguage to the shared engine before each run, so changing the
        /// property between calls takes effect on the next call.
        /// </summary>
        public void OCRImage(string InFile, string OutFile)
        {
            imgOCR.SetLanguage(_OCRLanguage);
            imgOCR.OCRImage(InFile, OutFile, "English");
        }
        #endregion

        #region "Image Processing"
        public void ProcessFile(string filename, bool despeckle, bool deskew, int rotate, bool blackborder, bool holepunch, bool autorotate, bool invert)
        {
            fc.ProcessFile(filename, despeckle, deskew, rotate, blackborder, holepunch, autorotate, invert);
        }

        public void RotateEvenOdd(string SourceFile, bool EvenPages, bool OddPages, int Angle)
        {
            fc.RotateEvenOdd(SourceFile, EvenPages, OddPages, Angle);
        }

        public int FileNumberLength
        {
			get => fc.FileNumberLength;
			set => fc.FileNumberLength = value;
		}

        public bool NumberFirstFile
        {
			get => fc.NumberFirstFile;
			set => fc.NumberFirstFile = value;
		}

        public string FileSeparator
        {
			get => fc.FileSeparator;
			set => fc.FileSeparator = value;
		}


        #endregion

        #region "New Barcode Reader"

        Simple.BarcodeEdit.BarcodeEditor bcEdit;
        /// <summary>
        /// Builds a new BarcodeEditor on every call, passing JobSettings when loaded and null
        /// otherwise. It keeps the reader in bcEdit so GetMatchingField can query the latest
        /// results, then recognizes the barcodes and returns them as one string.
        /// </summary>
        public string ReadBarcodes(string SourceFile, string BarcodeTypes, bool EnhancedAnalysis = false, int PageNumber = 1)
        {
            bcEdit = (JobSettings != null) ? new Simple.BarcodeEdit.BarcodeEditor(SourceFile, JobSettings) : new Simple.BarcodeEdit.BarcodeEditor(SourceFile, null);
            bcEdit.BarcodeTypes = BarcodeTypes;
            bcEdit.EnhancedAnalysis = EnhancedAnalysis;

            bcEdit.RecognizeBarcodes();
            return bcEdit.GetResultString();
        }

        /// <summary>
        /// Returns -1 until ReadBarcodes has run at least once. After that it looks up the value in
        /// the most recent read's results.
        /// </summary>
        public int GetMatchingField(string value)
        {
            if (bcEdit != null) {
                return bcEdit.GetMatchingField(value);
            }
            return -1;

        }

        #endregion
    }
}
