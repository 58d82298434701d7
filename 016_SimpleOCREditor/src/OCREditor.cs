using System;
using System.IO;
using Atalasoft.Imaging;
using Atalasoft.Ocr;
using Atalasoft.Ocr.Tesseract;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using Simple.FileEditor;
using Simple.FileFunctions;

namespace Simple.OCREdit
{
    /// <summary>
    /// The OCR editor of the viewers: runs OCRMatch.OCRImage over files with FileBase progress and
    /// cancel, and reads the word under a point of an image.
    /// </summary>
    public class OCREditor : FileBase, IDisposable
    {
        private readonly OCRMatch _ocr = new OCRMatch();
        private TesseractEngine _wordEngine;
        public string Language = "English";

        public void SetLanguage(string language)
        {
            Language = language;
        }

        public void OCRImage(string InFile, string OutFile, string DefaultLanguage)
        {
            if (string.IsNullOrEmpty(Language))
                Language = DefaultLanguage;
            _ocr.OCRImage(InFile, OutFile);
        }

        /// <summary>
        /// Each file is read into a file of FileType beside it; RemoveOriginals deletes the source
        /// once its output is written.
        /// </summary>
        public void OCRBatch(string[] Files, string FileType, bool RemoveOriginals)
        {
            if (!StartProgress(Files.Length, Files, "OCR"))
                return;
            for (int i = 0; i < Files.Length && !CancelCurrentOp; i++)
            {
                UpdateFileProgress(i);
                try
                {
                    string outFile = Path.ChangeExtension(Files[i], FileType);
                    _ocr.OCRImage(Files[i], outFile);
                    if (RemoveOriginals && outFile != Files[i])
                        File.Delete(Files[i]);
                }
                catch (Exception ex)
                { HandleErr(ex); }
            }
            EndProgress();
        }

        /// <summary>
        /// All pages of the files into one searchable PDF or text file, in the order given.
        /// </summary>
        public void OCRImages(string[] Files, string DestFile)
        {
            if (!StartProgress(Files.Length, Files, "OCR"))
                return;
            try
            {
                var pdf = new PdfDocument();
                File.Delete(DestFile);
                for (int i = 0; i < Files.Length && !CancelCurrentOp; i++)
                {
                    UpdateFileProgress(i);
                    string part = FileFunctions.Files.TempFileExt(FileTypes.GetFileExtension(DestFile));
                    _ocr.OCRImage(Files[i], part);
                    if (FileTypes.IsInType(DestFile, new string[] { "pdf" }))
                        foreach (PdfPage page in PdfReader.Open(part, PdfDocumentOpenMode.Import).Pages)
                            pdf.AddPage(page);
                    else
                        File.AppendAllText(DestFile, File.ReadAllText(part));
                    File.Delete(part);
                }
                if (pdf.PageCount > 0)
                    pdf.Save(DestFile);
            }
            catch (Exception ex)
            { HandleErr(ex); }
            EndProgress();
        }

        /// <summary>
        /// The recognised word whose box holds the point (image pixels), or "".
        /// </summary>
        public string GetWordAtPoint(int x, int y, AtalaImage image)
        {
            if (_wordEngine == null)
            {
                _wordEngine = new TesseractEngine();
                _wordEngine.Initialize();
            }
            foreach (OcrWord word in _wordEngine.Recognize(image).Words)
                if (word.Bounds.Contains(x, y))
                    return word.Text;
            return string.Empty;
        }

        public void Dispose()
        {
            if (_wordEngine != null)
                _wordEngine.ShutDown();
            _wordEngine = null;
        }
    }
}
