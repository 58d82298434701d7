/*
 * Decodes frames from the base's file stream and runs the command over them. Without a selection
 * every frame is processed. With a selection, selected frames get the command, while other frames
 * are still returned as decoded, without it.
 */
using System.IO;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.ImageProcessing;

namespace Simple.ImageEdit
{
    public class ProcessImageSource : ProcessImageSourceBase
    {
        public ProcessImageSource(string SourceFile, ImageCommand cmd = null, int[] SelectedPages = null, int xres = 300, int yres = 300, ProgressCallback ProgressFunction = null)
            : base(SourceFile, cmd, SelectedPages, xres, yres, ProgressFunction)
        {
        }

        protected override ImageSourceNode LowLevelAcquire(int index)
        {
            base.LowLevelAcquire(index);

            // No stream (an empty file name) or a cancel from the progress callback yields null.
            if (fs == null || CancelCurrentOp) { return null; }

            // The total reads and caches the frame count from the stream on first use, and falls
            // back to 1 if that fails.
            if (index < this.LowLevelTotalImages())
            {
                // Frame index is decoded from the start of the stream.
                fs.Seek(0, SeekOrigin.Begin);

                ImageSourceNode ret = new ImageSourceNode(new AtalaImage(fs, index, null));
                if (PagesToProcess == null)
                {
                    ret.Image = AtaFunctions.ApplyCommand(command, ret.Image, ConvertToBW, _xres, _yres);
                }
                else
                {
                    if (_nextPageToProcess < PagesToProcess.Length)
                    {
                        if (index == PagesToProcess[_nextPageToProcess])
                        {
                            ret.Image = AtaFunctions.ApplyCommand(command, ret.Image, ConvertToBW, _xres, _yres);
                            _nextPageToProcess++;
                        }
                    }
                }

                return ret;
            }
            return null;
        }
    }
}
