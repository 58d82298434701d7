/*
 * Loads images from the file system and prepares each one for OCR. If a command is set, it is
 * applied at 300 dpi. Otherwise 1-bit images go through ApplyCommand with no command at their own
 * resolution. Anything deeper than 24 bits ends up as 24bpp BGR.
 */
using Atalasoft.Imaging;
using Atalasoft.Imaging.ImageProcessing;

namespace Simple.ImageEdit
{
    public class OCRImageSource : FileSystemImageSource
    {
        public ImageCommand command;

        public OCRImageSource(string[] files, bool doAllFrames, ImageCommand cmd)
            : base(files, doAllFrames)
        {
            this.command = cmd;
        }

        protected override ImageSourceNode LowLevelAcquire(int index)
        {
            ImageSourceNode ret = base.LowLevelAcquire(index);

            if (ret != null && ret.Image != null)
            {
                int cDepth = AtaFunctions.ActualColorDepth(ret.Image, false);
                AtalaImage newImage;

                if (command != null) { newImage = AtaFunctions.ApplyCommand(command, ret.Image, true, 300, 300); }
                else if (cDepth == 1)
                {
                    newImage = AtaFunctions.ApplyCommand(null, ret.Image, true, (int)ret.Image.Resolution.X, (int)ret.Image.Resolution.Y);
                }
                else { newImage = ret.Image; }

                // The image from before the conversion is disposed once the 24bpp copy exists, so
                // ret.Image only ever holds the converted result.
                if (newImage.ColorDepth > 24)
                {
                    ret.Image = newImage.GetChangedPixelFormat(PixelFormat.Pixel24bppBgr);
                    newImage.Dispose();
                }
                else
                {
                    ret.Image = newImage;
                }
            }

            return ret;
        }

    }
}
