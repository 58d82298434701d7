/*
 * Declares the COM surface of the file client, the viewer control and the image viewer control,
 * plus the events the image viewer raises back to its host. The first three interfaces are dual,
 * so a client may call them through the vtable or late-bound through IDispatch, while the events
 * interface is dispatch-only. Declaration order fixes both vtable slots and dispatch ids.
 * Reordering or inserting members therefore breaks clients built against the old layout.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Simple.FileEditor.Client
{
    /// <summary>
    /// The COM interface of FileClient: what COM clients see of it.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface iFileClient
    {
        void New();
        Atalasoft.Imaging.Codec.ImageDecoder GetImageDecoder(string FilePath);
        Atalasoft.Imaging.Codec.ImageEncoder GetImageEncoder(string FilePath);
        string PdfPassword { get; set; }
        string OCRLanguage { get; set; }
        bool IsNativePDFPage(string fileName, int PageNum);
        /// <summary>
        /// Defaults such as showDialog = false are exported as COM optional parameters with those
        /// default values, so a late-bound caller may leave them out.
        /// </summary>
        void PrintPDF(string fileName, bool showDialog = false);
        /// <summary>
        /// A string array is marshalled as a SAFEARRAY of BSTR; ref passes it by reference, the
        /// form scripting callers can supply, and lets the method hand a changed array back.
        /// </summary>
        void EmailFiles(ref string[] SourceFiles, string EmailAddress = "", string Subject = "", string Body = "");
        string FixPDF(string fileName, string fixedFileName);
        bool AppendFiles(string SourceFile, string DestFile);
        bool ExportSelectedFiles(ref string[] SourceFiles, string DestFile, bool Overwrite, bool RemoveOriginals);
        bool ExportFile(string SourceFile, string DestFile, bool Overwrite, bool RemoveOriginals);
        bool ConvertTiffFile(string SourceFile, string DestFile);
        bool ConvertFiles(ref string[] SourceFiles, string FileType);
        /// <summary>
        /// The string[] result reaches COM callers as a SAFEARRAY of BSTR.
        /// </summary>
        string[] SplitFile(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4, int FileSize = 1);
        bool SplitFileInTwo(string SourceFile, string DestFile, int PageNumber);
        bool MergeFile(ref string[] SourceFiles, string DestFile, bool RemoveSource = true);
        bool InsertPages(string SourceFile, string DestFile, int InsertBeforePage);
        bool ReplacePage(string SourceFile, string DestFile, int InsertBeforePage, bool ReplacePage);
        bool DeletePage(string SourceFile, int page);
        bool DeletePages(string SourceFile, int[] pages);
        bool ReplacePDFPage(string SourceFile, string DestFile, int InPageNumber, int OutPageNumber);
        int GetPageCount(string SourceFile);
        /// <summary>
        /// COM has no overloading, so the type library exporter gives this second GetPageCount a
        /// decorated name such as GetPageCount_2 for COM callers.
        /// </summary>
        int GetPageCount(FileStream fs, string fileName);
        bool SaveTiffPage(string SourceFile, string DestFile, int PageNumber, int NewDPIX = 0, int NewDPIY = 0, bool ConvertPages = false);
        bool SplitPDFToTiff(string SourceFile, string DestFile, string Separator = "_", int PageNumberLength = 4);
        bool SavePDFPage(string SourceFile, string DestFile, int PageNumber);
        bool SaveImageAs(string SourceFile, string DestFile, int PageNumber);
        bool SavePagesAs(string SourceFile, string DestFile, int[] PageNumbers);
        void SetJpegQuality(int NewValue, int BWCompType, int ColorCompType);
        void SetPDFResolution(int xres, int yres);
        void SetColorConvertOption(int ColorConvertSetting);
        string MatchRegEx(string Expression, string TextToSearch, bool Reverse = false);
        string ReplaceRegEx(string FindExpression, string ReplaceExpresion, string TextToSearch, bool IgnoreCase = true);
        string ConfigFile { get; set; }
        void ShowWizard(string fileName, bool DialogMode);
        string LoadSettings(string filename);
        int GetAutofillMatch(string AutofillResults);
        string GetAutofillCascade(string AutofillData, string KeyValue1, string KeyValue2);
        string GetPDFText(string SourceFile, string DestFile = "", bool UseUnicode = false);
        string GetPDFFormField(string FileName, string FieldName);
        string SetPDFFormField(string FileName, ref string[] FieldNames, ref string[] FieldValues);
        void OCRImage(string InFile, string OutFile);
        void ProcessFile(string filename, bool despeckle, bool deskew, int rotate, bool blackborder, bool holepunch, bool autorotate, bool invert);
        void RotateEvenOdd(string SourceFile, bool EvenPages, bool OddPages, int Angle);
        int FileNumberLength { get; set; }
        bool NumberFirstFile { get; set; }
        string FileSeparator { get; set; }
        string ReadBarcodes(string SourceFile, string BarcodeTypes, bool EnhancedAnalysis = false, int PageNumber = 1);
        int GetMatchingField(string value);
    }

    /// <summary>
    /// The COM interface of SimpleViewer; the control's position, size and visibility are in it
    /// so a COM host can place the control.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface iSimpleViewer
    {
        /// <summary>
        /// Image, PageNumber and PageCount appear here and again in IInteropUserControl; each
        /// interface has its own vtable, so changing one does not shift the other.
        /// </summary>
        string Image { get; set; }
        int PageNumber { get; set; }
        int PageCount { get; }
        double PageZoom { get; set; }
        string PDFPassword { get; set; }
        bool ShowThumbs { get; set; }
        void ZoomFit();
        void ZoomWidth();
        void RefreshPage();
        void PrintFile(bool showDialog = false);
        int Left { get; set; }
        int Top { get; set; }
        int Width { get; set; }
        int Height { get; set; }
        bool Visible { get; set; }
    }

    /// <summary>
    /// The COM interface of ImageViewer (InterfaceId).
    /// </summary>
    [Guid(ImageViewer.InterfaceId), ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IInteropUserControl
    {
        /// <summary>
        /// The IID comes from ImageViewer.InterfaceId and stays fixed across builds. Changing
        /// members here without changing that id leaves registered clients calling the wrong slots.
        /// </summary>
        bool Visible { get; set; }
        bool Enabled { get; set; }
        int ForegroundColor { get; set; }
        int BackgroundColor { get; set; }
        System.Drawing.Image BackgroundImage { get; set; }
        void Refresh();
        void StartProcessing();
        string Image { get; set; }
        int PageCount { get; }
        int PageNumber { get; set; }
        int ColorDepth { get; }
        bool Processing { get; }
        void CancelProcessing();
        void ZoomTo(int x, int y, int w, int h);
        string[] FileList { get; set; }
        double Zoom { get; set; }
        int ZoomMode { get; set; }
        string PdfPassword { get; set; }
        void Exit();
        void LoadLayout(string fileName = "");
        void SaveLayout(string fileName = "");
        /// <summary>
        /// These lowercase names are this interface's own position and size members. IDispatch name
        /// lookup is normally case-insensitive, so script hosts may call them as Left or left.
        /// </summary>
        int left { get; set; }
        int top { get; set; }
        int width { get; set; }
        int height { get; set; }
        void BurnAnnotations();
        void SetFileTypes(string newTypes);
        void SetMouseAction(int ActionType);
        void RefreshFile();
        void RefreshPage();
        void ClearDisplay(bool ClearFolder);
        void DrawZones(string[] coordinates);
        void DrawZone(string coordinates);
        int SaveResolution { get; set; }
    }

    /// <summary>
    /// The events ImageViewer raises to its COM host (EventsId).
    /// </summary>
    [Guid(ImageViewer.EventsId), ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IInteropUserControlEvents
    {
        /// <summary>
        /// Dispatch-only, so the host's sink is called through IDispatch.Invoke with ids that
        /// follow declaration order; the IID the host connects to comes from ImageViewer.EventsId.
        /// </summary>
        void Click();
        void DblClick();
        void StartEvent(string EventText);
        void FinishEvent(string EventText);
        void FileListUpdated();
        /// <summary>
        /// Same x, y, width, height order as ZoomTo.
        /// </summary>
        void SelectionRectDrawn(int x, int y, int w, int h);
        void OCRClick(string Result);
        void FileChanged(string NewFile);
        void PageChanged(int NewPage);
    }
}
