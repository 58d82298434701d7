// Stand-in for Atalasoft DotImage's image sources (not served): a source hands out images one
// at a time; FileSystemImageSource reads the frames of image files with System.Drawing.
using System;
using System.Collections.Generic;

namespace Atalasoft.Imaging
{
    public class ImageSourceNode
    {
        public ImageSourceNode(AtalaImage image)
        {
            Image = image;
        }

        public AtalaImage Image { get; set; }
    }

    public abstract class ImageSource : IDisposable
    {
        public bool HasMoreImages() { return LowLevelHasMoreImages(); }

        public AtalaImage AcquireNext()
        {
            ImageSourceNode node = LowLevelAcquireNextImage();
            return node == null ? null : node.Image;
        }

        /// <summary>
        /// Release disposes the image at once, and ReAcquire does nothing, so an image released
        /// once is gone for every holder, whereas DotImage counts references and frees an image
        /// only after its last release.
        /// </summary>
        public void Release(AtalaImage image)
        {
            if (image != null)
                image.Dispose();
        }

        public void Reset() { LowLevelReset(); }

        /// <summary>Keeps an acquired image for another user; images here are not pooled.</summary>
        public void ReAcquire(AtalaImage image) { }

        /// <summary>Drops cached images; images here are not cached.</summary>
        public void Flush() { }

        public bool ImmediateUnload { get; set; }

        public int TotalImages { get { return LowLevelTotalImages(); } }

        public void Dispose() { LowLevelDispose(); }

        protected abstract ImageSourceNode LowLevelAcquireNextImage();
        protected abstract bool LowLevelHasMoreImages();
        protected abstract void LowLevelReset();
        protected abstract int LowLevelTotalImages();
        protected virtual void LowLevelDispose() { }
        protected virtual bool LowLevelFlushOnReset() { return false; }
        protected virtual void LowLevelSkipNextImage() { }
        protected virtual bool LowLevelTotalImagesKnown() { return true; }
    }

    public abstract class RandomAccessImageSource : ImageSource
    {
        private int _next;

        protected abstract ImageSourceNode LowLevelAcquire(int index);

        protected override ImageSourceNode LowLevelAcquireNextImage() { return LowLevelAcquire(_next++); }
        protected override bool LowLevelHasMoreImages() { return _next < LowLevelTotalImages(); }
        protected override void LowLevelReset() { _next = 0; }
    }

    /// <summary>The frames of one or more image files, the first frame only unless allFrames.</summary>
    public class FileSystemImageSource : RandomAccessImageSource
    {
        private readonly List<KeyValuePair<string, int>> _frames = new List<KeyValuePair<string, int>>();

        public FileSystemImageSource(string fileName, bool allFrames) : this(new[] { fileName }, allFrames) { }

        public FileSystemImageSource(string[] fileNames, bool allFrames)
        {
            foreach (string f in fileNames)
            {
                int n = allFrames ? AtalaImage.GetFrameCount(f) : 1;
                for (int i = 0; i < n; i++)
                    _frames.Add(new KeyValuePair<string, int>(f, i));
            }
        }

        protected override ImageSourceNode LowLevelAcquire(int index)
        {
            return new ImageSourceNode(new AtalaImage(_frames[index].Key, _frames[index].Value));
        }

        protected override int LowLevelTotalImages() { return _frames.Count; }
    }
}
