/*
 * Runs the same page-by-page pipeline as the PDF source, but over an opened TiffDocument. Each
 * page's stream is rewound and decoded, then passed through the command at _xres by _yres. The
 * base opens no file, since it receives an empty name. A selection restricts output to the listed
 * pages; other pages are decoded, disposed and reported as null.
 */
using System.IO;
using System.Linq;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec.Tiff;

namespace Simple.ImageEdit
{
    public class TiffDocumentImageSource : ProcessImageSource
    {
        TiffDocument doc;

        public TiffDocumentImageSource(TiffDocument tiff,
            Atalasoft.Imaging.ImageProcessing.ImageCommand cmd = null,
            int[] SelectedPages = null,
            int xres = 300,
            int yres = 300,
            ProcessImageSourceBase.ProgressCallback ProgressFunction = null) :
            base(string.Empty, cmd, SelectedPages, xres, yres, ProgressFunction)
        {
            this.doc = tiff;
        }

        protected override ImageSourceNode LowLevelAcquire(int index)
        {
            base.LowLevelAcquire(index);
            // The progress callback run by the base call can request cancellation, which ends
            // acquisition with null.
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
                    // Because the selection is sorted, a page matches only the entry that
                    // _nextPageToProcess points at. For example, with {0, 2}: page 0 matches and
                    // advances it, page 1 misses, page 2 matches, and page 3 finds the selection
                    // used up.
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

                // Keeps acquiring until a selected page turns up or every page has been tried, so
                // null is returned only when no selected page remains.
                while (ret == null && currentindex < doc.Pages.Count)
                {
                    ret = LowLevelAcquire(currentindex++);
                }

                return ret;
            }
        }

        protected override void LowLevelDispose()
        {
            doc.Pages[0].Stream.Close();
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
                // With a selection, moving past the highest selected page ends the sequence.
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

        /// <summary>
        /// The count comes from the document rather than from the base's file-based frame lookup.
        /// </summary>
        protected override int LowLevelTotalImages()
        {
            return doc.Pages.Count;
        }
    }
}
