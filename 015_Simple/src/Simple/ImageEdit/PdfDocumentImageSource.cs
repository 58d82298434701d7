/*
 * Feeds the pages of an already opened PdfDocument through the ProcessImageSource pipeline,
 * decoding each page from its own stream. The base gets an empty file name, so no file stream is
 * opened and page counts come from the document. Without a selection every page gets the command.
 * With a selection, only selected pages are returned, and the rest are disposed and skipped.
 */
using System.IO;
using System.Linq;
using Atalasoft.Imaging;
using Atalasoft.PdfDoc;

namespace Simple.ImageEdit
{
    public class PdfDocumentImageSource : ProcessImageSource
    {
        PdfDocument doc;

        public PdfDocumentImageSource(PdfDocument pdf,
            Atalasoft.Imaging.ImageProcessing.ImageCommand cmd = null,
            int[] SelectedPages = null,
            int xres = 300,
            int yres = 300,
            ProcessImageSourceBase.ProgressCallback ProgressFunction = null) :
            base(string.Empty, cmd, SelectedPages, xres, yres, ProgressFunction)
        {
            this.doc = pdf;
        }

        protected override ImageSourceNode LowLevelAcquire(int index)
        {
            // The base call only runs the progress callback, which may set CancelCurrentOp.
            base.LowLevelAcquire(index);
            if (this.CancelCurrentOp) { return null; }

            if (index < doc.Pages.Count)
            {
                doc.Pages[index].Stream.Position = 0;
                ImageSourceNode ret = new ImageSourceNode(new AtalaImage(doc.Pages[index].Stream, index, null));

                if (PagesToProcess == null)
                {
                    ret.Image = AtaFunctions.ApplyCommand(command, ret.Image, ConvertToBW, _xres, _yres);
                }
                else
                {
                    // The selection was sorted at construction, so _nextPageToProcess walks it in
                    // step with rising indices. For {4, 1}, sorted to {1, 4}: index 0 gives null,
                    // 1 is processed, 2 and 3 give null, 4 is processed, and later pages give
                    // null.
                    if (_nextPageToProcess < PagesToProcess.Length)
                    {
                        if (index == PagesToProcess[_nextPageToProcess])
                        {
                            ret.Image = AtaFunctions.ApplyCommand(command, ret.Image, ConvertToBW, _xres, _yres);
                            _nextPageToProcess++;
                        }
                        else { ret.Image.Dispose(); return null; }
                    }
                    else { ret.Image.Dispose(); return null; }
                }

                return ret;
            }
            return null;
        }

        protected override ImageSourceNode LowLevelAcquireNextImage()
        {
            if (PagesToProcess == null)
            {
                return LowLevelAcquire(currentindex++);
            }
            else
            {
                ImageSourceNode ret = null;

                // Skips unselected pages and returns the first selected one, or null once the
                // document runs out of pages.
                while (ret == null && currentindex < doc.Pages.Count)
                {
                    ret = LowLevelAcquire(currentindex++);
                }

                return ret;
            }
        }

        protected override void LowLevelDispose()
        {
            doc.Pages[0].Stream.Dispose();
            doc.Close();
        }

        protected override bool LowLevelFlushOnReset()
        {
            return true;
        }

        protected override bool LowLevelHasMoreImages()
        {
            if (PagesToProcess == null)
            {
                return (currentindex < LowLevelTotalImages());
            }
            else
            {
                // With a selection, iteration stops after the highest selected page, which is the
                // last entry of the sorted array.
                return (currentindex <= PagesToProcess[PagesToProcess.GetUpperBound(0)]);
            }
        }

        protected override void LowLevelReset()
        {
            currentindex = 0;
            _nextPageToProcess = 0;
        }

        protected override void LowLevelSkipNextImage()
        {
            currentindex++;
        }

        protected override int LowLevelTotalImages()
        {
            return doc.Pages.Count;
        }
    }
}
