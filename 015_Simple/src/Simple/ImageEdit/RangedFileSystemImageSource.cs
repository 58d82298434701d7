/*
 * Limits a file-system image source to frames start through finish, inclusive. Each acquire is
 * offset by start and counted, and the count stops iteration. For example, start 2 and finish 4
 * give frames 2, 3 and 4, after which count is 3, which exceeds 4 − 2.
 */
using System;
using Atalasoft.Imaging;

namespace Simple.ImageEdit
{
    public class RangedFileSystemImageSource : FileSystemImageSource
    {
        private Int32 start;
        private Int32 finish;
        private Int32 count;

        public Int32 Start
        {
            get
            {
                return start;
            }
            set
            {
                start = value;
                // Changing a bound resets the source, so the count and the position start over.
                this.Reset();
            }
        }

        public Int32 Finish
        {
            get
            {
                return finish;
            }
            set
            {
                finish = value;
                this.Reset();
            }
        }

        public RangedFileSystemImageSource(string[] FileNames, bool doAllFrames, Int32 Start, Int32 Finish)
            : base(FileNames, doAllFrames)
        {
            count = 0;
            this.start = Start;
            this.finish = Finish;
            base.ImmediateUnload = true;
        }

        protected override void LowLevelReset()
        {
            // Clears the count and flushes cached images before the base resets its position.
            count = 0;
            base.Flush();
            base.LowLevelReset();
        }

        protected override ImageSourceNode LowLevelAcquire(int index)
        {
            count++;
            return base.LowLevelAcquire(index + start);
        }

        protected override bool LowLevelHasMoreImages()
        {
            if(count > (finish-start))
                return false;
            return base.LowLevelHasMoreImages();
        }

    }
}
