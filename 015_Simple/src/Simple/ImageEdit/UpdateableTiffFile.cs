namespace Simple.ImageEdit
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.IO;

    using Atalasoft.Imaging;
    using Atalasoft.Imaging.Codec;
    using Atalasoft.Imaging.Codec.Tiff;
    using Atalasoft.Imaging.Metadata;

    /// <summary>
    /// Holds pages in a temporary TIFF file with a new GUID name under the temp path. Dispose
    /// deletes that file. PageCount only counts pages added through this object.
    /// </summary>
    public class UpdateableTiffFile : IDisposable
    {
        private string _fileCache;
        private int _numPages;
        private TiffFile _tiffFile; 
        #region Constructors
        
        public UpdateableTiffFile()
        {
            _tiffFile = new TiffFile();
            _fileCache = GetTempFilename();
        }

        public UpdateableTiffFile(string filename)
        {
            _tiffFile = new TiffFile();
            _fileCache = GetTempFilename();
            AddFromFile(filename);
        }

        #endregion

        #region Private Methods

        private string GetTempFilename()
        {
            return System.IO.Path.GetTempPath() + "\\" + System.Guid.NewGuid().ToString();
        }

        #endregion
        #region Public Properties

        public int PageCount { get { return _numPages; } }

        public string CacheFilename { get { return _fileCache; } }

        #endregion

        #region Public Methods

        /// <summary>
        /// Add a new file.
        /// </summary>
        /// <param name="filename">File to add</param>
        /// <remarks>
        /// Note that it doesn't bother to validate the file format.
        /// It'll use if where it exists.
        /// </remarks>
        public void AddFromFile(string filename)
        {
            using (Stream stm = File.OpenRead(filename))
            {
                ImageDecoder decoder = RegisteredDecoders.GetDecoder(stm);
                stm.Seek(0, SeekOrigin.Begin);
                int numFrames = 1; // decoder doesn't have explicit frame count
                MultiFramedImageDecoder mfDecoder = decoder as MultiFramedImageDecoder;
                if (mfDecoder != null)
                {
                    // Single-frame decoders keep numFrames at 1. The stream is rewound after every
                    // probe so the next read starts at the beginning.
                    numFrames = mfDecoder.GetFrameCount(stm);
                    stm.Seek(0, SeekOrigin.Begin);
                }
                if (decoder is TiffDecoder)
                {
                    // add to existing tiff file by reading the file first and
                    // append the existing tiff images.  This maintains any
                    // customized tags, etc.
                    if (_numPages == 0)
                        File.Copy(filename, _fileCache);
                    else
                    {
                        // read the incoming file
                        TiffFile incoming = new TiffFile();
                        incoming.Read(stm);

                        // read existing cached version
                        TiffFile existing = new TiffFile();
                        string tmpName;
                        using (Stream stm2 = File.OpenRead(_fileCache))
                        {
                            existing.Read(stm2);
                            
                            // add all of the new images
                            foreach (TiffDirectory dir in incoming.Images)
                                existing.Images.Add(dir);

                            // save to a temp name and then copy back to the cache filename.
                            // saving directly to the cache filename fails because the earlier
                            // read hasn't let go of the stream yet.
                            tmpName = GetTempFilename();
                            existing.Save(tmpName);
                        }
                        // The merged file was saved under a temp name and is copied over the cache
                        // only after the read stream is closed.
                        File.Copy(tmpName, _fileCache, true);
                        File.Delete(tmpName);
                    }
                }
                else
                {
                    TiffEncoder encoder = new TiffEncoder();
                    for (int i = 0; i < numFrames; i++)
                    {
                        // init encoder's append flag
                        if (i == 0 && _numPages == 0)
                            encoder.Append = false;
                        else
                            encoder.Append = true;

                        using (AtalaImage image = new AtalaImage(stm, i, null))
                        {
                            image.Save(_fileCache, encoder, null);
                            // Each frame is decoded again from the same stream, so it is rewound
                            // after every save.
                            stm.Seek(0, SeekOrigin.Begin);
                        }
                    }
                }
                _numPages += numFrames;
            }
        }
        public void AddFromImage(AtalaImage image)
        {
            TiffEncoder encoder = new TiffEncoder();
            // Append stays false until at least one page has been added.
            if(_numPages > 0)
                encoder.Append = true;
            using (Stream stm = new FileStream(_fileCache, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))
            {
                encoder.Save(stm, image, null);
                _numPages++;
            }
        }

        /// <summary>
        /// Save the file to a named file.
        /// </summary>
        /// <param name="filename"></param>
        public void Save(string filename)
        {
            File.Copy(_fileCache, filename, true);
        }

        /// <summary>
        /// Replace a specific frame in the existing file
        /// </summary>
        /// <param name="frameIndex">The zero-based frame to replace</param>
        /// <param name="image">The image to replace the page with</param>
        public void ReplaceFrame(int frameIndex, AtalaImage image)
        {
            string tmpFile = GetTempFilename();
            _tiffFile = new TiffFile();
            using(Stream stm = File.OpenRead(_fileCache))
            {
                _tiffFile.Read(stm);
                // frameIndex is zero-based and must exist. The page count is unchanged, since one
                // directory is removed and one is inserted at the same position.
                _tiffFile.Images.RemoveAt(frameIndex);
                TiffDirectory tiffDir = new TiffDirectory(image);
                _tiffFile.Images.Insert(frameIndex, tiffDir);
                // The result goes to a temp file because the cache is still open for reading. It
                // is copied back after the stream closes.
                _tiffFile.Save(tmpFile);
            }

            File.Copy(tmpFile, _fileCache, true);
            File.Delete(tmpFile);
        }
        public void ReplaceTiffTag(int frameIndex, TiffTag tag)
        {
            string tmpFile = GetTempFilename();
            _tiffFile = new TiffFile();
            using (Stream stm = File.OpenRead(_fileCache))
            {
                _tiffFile.Read(stm);
                TiffTagCollection tags = _tiffFile.Images[frameIndex].Tags;
                // Removing any existing copy first leaves the frame with a single instance of the
                // tag.
                if (tags.Contains(tag))
                    tags.Remove(tag);
                tags.Add(tag);
                _tiffFile.Save(tmpFile);
            }

            File.Copy(tmpFile, _fileCache, true);
            File.Delete(tmpFile);
        }
        #endregion
        #region IDisposable Members

        public void Dispose()
        {
            // The cache file is deleted, so Save must be called before disposing to keep the
            // pages.
            File.Delete(_fileCache);
        }

        #endregion
    } // End of Class
}  // End of Namespace Simple.ImageEdit

#region IReadFileStrategy Interface

public interface IReadFileStrategy
{
    bool CanRead(System.IO.Stream s);

    Atalasoft.Imaging.AtalaImage GetFrameFromFile(System.IO.Stream s, int i, ref System.Drawing.Drawing2D.Matrix transformForAnnotations);
}

#endregion
