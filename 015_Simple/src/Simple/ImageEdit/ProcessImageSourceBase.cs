/*
 * Holds the state shared by the processing image sources: an optional file stream, the command and
 * target resolution, a sorted list of selected pages, and a progress callback that can cancel.
 * Acquisition here only fires the callback and returns null; subclasses do the decoding after
 * calling it. Sequential access walks currentindex, and the frame count is read from the stream
 * once and then cached.
 */
using System;
using System.IO;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.ImageProcessing;

namespace Simple.ImageEdit
{
    public class ProcessImageSourceBase : RandomAccessImageSource
    {
        /// <summary>
        /// The callback sets cancel on every acquire, and that value is stored in CancelCurrentOp.
        /// </summary>
        public delegate void ProgressCallback(out bool cancel);

        public ProgressCallback PageEvent;
        public int currentindex;
        public int[] PagesToProcess;
        public bool CancelCurrentOp;
        public ImageCommand command;
        public int _nextPageToProcess;
        public bool ConvertToBW;
        public string FileToProcess = string.Empty;
        public int SourcePages;
        public int _xres = 300;
        public int _yres = 300;

        /// <summary>
        /// Disposed in LowLevelDispose, including a stream passed in through the second
        /// constructor.
        /// </summary>
        public AtalaFileStream fs;

        public ProcessImageSourceBase(string SourceFile, ImageCommand cmd = null, int[] SelectedPages = null, int xres = 300, int yres = 300, ProgressCallback ProgressFunction = null)
        {
            // A null or empty name leaves fs null, which subclasses treat as having no file to
            // read.
            if (!string.IsNullOrEmpty(SourceFile))
            {
                fs = new AtalaFileStream(SourceFile, FileMode.Open, FileAccess.Read);
            }
            FileToProcess = SourceFile;
            InitSource(cmd, SelectedPages, xres, yres, ProgressFunction);
        }

        public ProcessImageSourceBase(AtalaFileStream SourceFS, ImageCommand cmd = null, int[] SelectedPages = null, int xres = 300, int yres = 300, ProgressCallback ProgressFunction = null)
        {
            fs = SourceFS;
            InitSource(cmd, SelectedPages, xres, yres, ProgressFunction);
        }

        private void InitSource(ImageCommand cmd = null, int[] SelectedPages = null, int xres = 300, int yres = 300, ProgressCallback ProgressFunction = null)
        {
            PagesToProcess = SelectedPages;
            if (PagesToProcess != null)
            {
                // Sorts the caller's array in place; subclasses rely on this ascending order to
                // match pages one by one.
                Array.Sort(PagesToProcess);
            }
            PageEvent = ProgressFunction;
            currentindex = 0;
            this.command = cmd;
            this._xres = xres;
            this._yres = yres;
        }

        protected override ImageSourceNode LowLevelAcquire(int index)
        {
            if (PageEvent != null)
            {
                // Overwrites CancelCurrentOp each time, so a callback that reports false clears an
                // earlier cancel.
                PageEvent(out CancelCurrentOp);
            }
            return null;
        }

        protected override ImageSourceNode LowLevelAcquireNextImage()
        {
            return LowLevelAcquire(currentindex++);
        }

        protected override void LowLevelDispose()
        {
            this.command = null;
            if (fs != null) { fs.Dispose(); }
        }

        protected override bool LowLevelFlushOnReset()
        {
            return true;
        }

        protected override bool LowLevelHasMoreImages()
        {
            return (currentindex < LowLevelTotalImages());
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
        /// Caches the count in SourcePages and rewinds fs after reading the image info. Any
        /// exception sets the count to 1. With no stream and no preset count it returns 0, so
        /// HasMoreImages is false.
        /// </summary>
        protected override int LowLevelTotalImages()
        {
            try
            {
                if (SourcePages > 0)
                {
                    return SourcePages;
                }
                else if (fs != null)
                {
                    SourcePages = RegisteredDecoders.GetImageInfo(fs).FrameCount;
                    fs.Seek(0, SeekOrigin.Begin);
                }
            }
            catch
            {
                SourcePages = 1;
            }

            return SourcePages;
        }
    }
}
