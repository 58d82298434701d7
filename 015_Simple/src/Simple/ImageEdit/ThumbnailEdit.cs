namespace Simple.ImageEdit
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Windows.Forms;

    using Atalasoft.Imaging;
    using Atalasoft.Imaging.Codec;
    using Atalasoft.Imaging.Codec.Pdf;
    using Atalasoft.Imaging.Codec.Tiff;
    using Atalasoft.Imaging.Codec.Office;
    using Atalasoft.Imaging.WinControls;
    using Atalasoft.PdfDoc;

    using Simple.FileEditor;
    using Simple.FileFunctions;

    /// <summary>
    /// Static class containing all of the shared methods to be used when dealing with
    /// image thumbnails.
    /// </summary>
    public static class ThumbnailEdit
    {
        /// <summary>Checks to make sure a file is valid as an image.</summary>
        /// <returns>
        /// True if the file stream is a valid image. False otherwise.
        /// </returns>
        /// <param name="afs">The input file stream</param>

        private static bool IsValidFile(FileStream afs, FileTypes.DocFileTypes fType)
        {
            // Any decoder exception marks the file as invalid.
            try
            {
                switch (fType)
                {
                    case FileTypes.DocFileTypes.Tiff:

                        TiffDecoder tDecode = new TiffDecoder();
                        return tDecode.IsValidFormat(afs);

                    case FileTypes.DocFileTypes.PDF:

                        PdfDecoder pdfDecode = new PdfDecoder();
                        return pdfDecode.IsValidFormat(afs);

                    case FileTypes.DocFileTypes.JPG:

                        JpegDecoder jpegDecode = new JpegDecoder();
                        return jpegDecode.IsValidFormat(afs);

                    case FileTypes.DocFileTypes.GIF:

                        GifDecoder decoderGif = new GifDecoder();
                        return decoderGif.IsValidFormat(afs);

                    case FileTypes.DocFileTypes.BMP:

                        BmpDecoder decoderBmp = new BmpDecoder();
                        return decoderBmp.IsValidFormat(afs);

                    case FileTypes.DocFileTypes.PNG:

                        PngDecoder decoderPng = new PngDecoder();
                        return decoderPng.IsValidFormat(afs);

                    case FileTypes.DocFileTypes.OfficeMix:

                        OfficeDecoder decoderOff = new OfficeDecoder();
                        return decoderOff.IsValidFormat(afs);

                    // Types without a listed decoder fall through and are treated as valid.
                    default:
                        break;
                }
            }
            catch
            {
                return false;
            }

            // default return valid
            return true;
        }

        /// <summary>
        /// Returns 1 for types with no frame information here, such as JPG, GIF, BMP and PNG. The
        /// stream position is restored so the caller can keep reading.
        /// </summary>
        public static int GetPageCount(FileStream fs, FileTypes.DocFileTypes doctype)
        {
            int pgCount = 1;
            long fsOldPos = fs.Position;

            ImageInfo imgInfo = null;

            if (doctype.Equals(FileTypes.DocFileTypes.Tiff))
            {
                imgInfo = (new TiffDecoder()).GetImageInfo(fs);
            }
            else if (doctype.Equals(FileTypes.DocFileTypes.PDF))
            {
                imgInfo = (new PdfDecoder()).GetImageInfo(fs);
            }
            else if (doctype.Equals(FileTypes.DocFileTypes.OfficeMix))
            {
                imgInfo = (new OfficeDecoder()).GetImageInfo(fs);
            }

            // Get the image Info
            if (imgInfo != null)
            {
                pgCount = imgInfo.FrameCount;
            }

            fs.Position = fsOldPos;
            return pgCount;
        }

        /// <summary>Method to populate the page thumbnails in the ThumbnailView object.</summary>
        /// <param name="thumbView">The ThumbnailView control.</param>
        /// <param name="FilePath">The file path</param>
        public static void PopulatePageThumbnails(ThumbnailView thumbView, string FilePath, int PageCount = 0)
        {
            // Open a stream from the file path
            using (FileStream fs = new FileStream(FilePath, FileMode.Open, FileAccess.Read))
            {
                // If we have a valid FileStream
                if (fs == null) { return; }

                // Get the file type
                FileTypes.DocFileTypes fType = FileTypes.GetFileType(FilePath);

                // If the file is not valid, we return
                if (!IsValidFile(fs, fType))
                {
                    // An invalid file returns before any thumbnail is added.
                    return;
                }

                // Get the page count
                if (PageCount <= 0) { PageCount = GetPageCount(fs, fType); }

                // If the page count is over 100 we want to use ON_DEMAND thumbnail load methodology
                if (PageCount > 100)
                {
                    // Views with more than 100 pages load thumbnails on demand rather than all at
                    // once.
                    thumbView.LoadMethod = ThumbLoadMethod.OnDemand;
                }

            } // End of using (FileStream fs = new FileStream(FilePath, FileMode.Open, FileAccess.Read))

            // We need to create a Thumbnail for each of the pages in our imageCollection
            for (int i = 0; i < PageCount; i++)
            {

                // Add the thumbnail to the control with the associated FileFramePair.  
                // Note: This is done to preserve the page reference when things are moved around
                thumbView.Items.Add(FilePath, i, "Page " + (i + 1));

                // Intialize the Thumbnails tag with the a FileFramePair
                thumbView.Items[i].Tag = new FileFramePair(FilePath, i);

            } // End of for loop through each page in the file


        } // End of PopulatePageThumbnails

        /// <summary>
        /// Saves the current image collection to the arrangement
        /// selected by the user.  If there is just a single thumbnail,
        /// the it will save the image (i.e. it will still save even the page
        /// hasn't changed - this is for contrast and brightness)
        /// </summary>
        /// <returns>The exception that occurred, or null on success</returns>
        public static Exception SaveImageOrder(string fileName, ThumbnailView ataThumbPage)
        {
            // Failures are returned rather than thrown. A null result means the file was written
            // and moved.
            try
            {
                // Get the original file type
                FileTypes.DocFileTypes fType = FileTypes.GetFileType(fileName);

                // Get a temporary file name so we don't destroy our original if aborted or error
                string tmpFileName = Files.TempFileExt(FileTypes.GetFileExtension(fileName), "Northwind Imaging");

                // If the file is a Tiff (or a tiff transacted from a PDF)
                if (fType == FileTypes.DocFileTypes.Tiff)
                {
                    // Open the Document
                    TiffDocument tiffDoc = new TiffDocument(fileName);

                    // The new document is built from the source pages in thumbnail order. Each
                    // thumbnail's tag frame picks the source page, so the view needs at least one
                    // item.
                    TiffDocument tDoc = new TiffDocument();

                    var tiffPages = tiffDoc.Pages;

                    try
                    {

                        foreach (Thumbnail tn in ataThumbPage.Items)
                        {
                            // Add each page from the thumbnail view to the tiff document
                            // Note: The reason to do this is so that the pages we save in the
                            // new tiff images are the OLD tiff pages with the frame information
                            // at that time.  This is important when doing modification of the 
                            // thumbnails.
                            tDoc.Pages.Add(tiffPages[(tn.Tag as FileFramePair).Frame]);
                        }

                        // Save the document to the new temp file name
                        using (FileStream fs = new FileStream(tmpFileName, FileMode.Create))
                        {
                            // Writing to a temporary file leaves the original untouched until
                            // Files.Move replaces it.
                            tDoc.Save(fs);
                        }
                    }
                    finally
                    {
                        // Closing the source page stream releases the original file before it is
                        // overwritten by the move.
                        tiffPages[0].Stream.Close();

                    }

                } // End of if (fType == DocFileTypes.Tiff)
                else if (fType == FileTypes.DocFileTypes.PDF || fType == FileTypes.DocFileTypes.PDFSecure)
                {
                    // Open the Document
                    PdfDocument pdfDoc = new PdfDocument(fileName);

                    PdfDocument pDoc = new PdfDocument();

                    var pdfPages = pdfDoc.Pages;

                    try
                    {

                        foreach (Thumbnail tn in ataThumbPage.Items)
                        {
                            // Add each page from the thumbnail view to the PDF document
                            // Note: The reason to do this is so that the pages we save in the
                            // new PDF are the OLD PDF pages with the frame information
                            // at that time.  This is important when doing modification of the 
                            // thumbnails.
                            pDoc.Pages.Add(pdfPages[(tn.Tag as FileFramePair).Frame]);
                        }

                        // Save the document to the new temp file name
                        pDoc.Save(tmpFileName);
                    }
                    finally
                    {
                        pdfPages[0].Stream.Close();

                    } // End of try/finally

                } // End of else if (fType == DocFileTypes.PDF)

                // Move the file
                Files.Move(tmpFileName, fileName, true, false, false);

                return null;
            }
            catch (Exception ex)
            {
                return ex;
            }

        } // End of SaveImageOrder

        /// <summary>Method to select a bunch of thumbnails in the list at some interval...</summary>
        /// <param name="selected">Whether or not the items will be selected or unselected</param>
        /// <param name="start">The start index (inclusive) to change the selected property</param>
        /// <param name="increment">The item on which to set the selected property</param>
        /// <param name="ataThumbs">The AtalaThumbnailView control</param>
        public static void SelectThumbnails(bool selected, int start, int increment, ThumbnailView ataThumbs)
        {

            // increment must be positive, since 0 never ends the loop. For example, start 1 and
            // increment 2 set items 1, 3, 5 and so on.
            for (int i = start; i < ataThumbs.Items.Count; i += increment)
            {
                ataThumbs.Items[i].Selected = selected;
            }
        } // End of SelectThumbnails

        #region Selection Methods
        public static void SelectInvert(ThumbnailView ataThumbs)
        {
            if (ataThumbs != null)
            {
                if (ataThumbs.Items.Count > 0)
                {
                    for (int i = 0; i < ataThumbs.Items.Count; i++)
                    {
                        ataThumbs.Items[i].Selected = !ataThumbs.Items[i].Selected;
                    }
                }
            }
        }
        public static void SelectThumbnails(int[] indices, ThumbnailView ataThumbs)
        {
            if (indices != null)
            {
                // The selection is cleared and replaced only when the view has more items than
                // there are indices. Otherwise it is left as it is.
                if (ataThumbs.Items.Count > indices.Length)
                {
                    ataThumbs.ClearSelection();
                    foreach (int i in indices)
                    {
                        ataThumbs.Items[i].Selected = true;
                    }
                }
            }
        }
        /// <summary>Selects just the pages of the selection (thumbnail index = frame).</summary>
        public static void SelectPages(ThumbnailView ataThumbs, PageSelection SelPages)
        {
            ataThumbs.ClearSelection();
            if (SelPages.Pages != null)
            {
                foreach (int i in SelPages.Pages)
                {
                    ataThumbs.Items[i].Selected = true;
                }
            }
        }
        #endregion
        /// <summary>
        /// Method to renumber the thumbnails after thumbnail modification.
        /// </summary>
        /// <param name="ataThumbPage">The thumbnail view control</param>
        /// <param name="FilePath">The path to the changed file.</param>
        public static void RenumberThumbnails(ThumbnailView ataThumbPage, string FilePath)
        {
            for (int i = 0; i < ataThumbPage.Items.Count; i++)
            {
                // After a save the file's frames follow the view order, so the text and tag are
                // reset to each item's position. After this, Tag.Frame equals the item index.
                ataThumbPage.Items[i].Text = string.Format("Page {0}", i + 1);
                ataThumbPage.Items[i].Tag = new FileFramePair(FilePath, i);
            } // End of for loop through each page in the thumbnail

        } // End of Renumber

        /// <summary>Method to remove thumbnails from thumbnail view.</summary>
        /// <param name="ataThumbs">The thumbnail view</param>
        /// <param name="SelPages">The selected Pages</param>
        public static void RemoveThumbnails(ThumbnailView ataThumbs, PageSelection SelPages)
        {
            // SelPages.Items must be in ascending frame order. Each earlier removal shifts later
            // items down by one. For example, frames 2 and 5 remove index 2 and then index 4.
            int numRemoved = 0; // Running account of how many pages we've removed. Needed because 
            // the indexes actually shift by one
            int idxToRemove = 0;

            foreach (FileFramePair fp in SelPages.Items)
            {
                idxToRemove = fp.Frame - numRemoved;
                // Out-of-range frames are skipped but still counted in numRemoved.
                if (ataThumbs.Items.Count > idxToRemove)
                {
                    ataThumbs.Items.RemoveAt(fp.Frame - numRemoved);
                }
                numRemoved++;
            }

        } // End of RemoveThumbnails

        /// <summary>
        /// Method to removethe duplicate thumbnail pages given a thumbanail view control
        /// </summary>
        /// <param name="ataThumbs">The thumbnail view control.</param>
        public static void RemoveDuplicateThumbnails(ThumbnailView ataThumbs)
        {
            try
            {
                // Storage for checking the text

                string pageDescription = string.Empty;

                // Loop through all of the thumbnails and find duplicates (they're in order); a copy
                // is walked so removing from the view does not end the loop.
                foreach (Thumbnail tn in ataThumbs.Items.ToArray())
                {
                    if (tn.Text == pageDescription)
                    {
                        ataThumbs.Items.Remove(tn);

                    }
                    else
                    {
                        pageDescription = tn.Text;
                    }
                }
            }
            catch
            {

            }
        } // End of RemoveDuplicateThumbnails

        #region Getter Methods for filenames and frames

        public static string[] GetSelectedFiles(ThumbnailView ataThumbFolder)
        {
            // The array length is the selection count. Entries not read before an exception stay
            // null.
            String[] fNames = new String[ataThumbFolder.SelectedItems.Count];

            try
            {
                //gets the selected file paths and dumps them into a string array
                for (int i = 0; i < fNames.Length; i++)
                {
                    fNames[i] = ataThumbFolder.SelectedItems[i].FilePath;
                }
            }
            catch { }

            return fNames;

        } // End of GetSelectedFiles

        public static FileFramePair[] GetSelectedPages(ThumbnailView ataThumbPage)
        {
            // Returns null when nothing is selected. Entries whose tag is null stay null in the
            // array.
            if (ataThumbPage.SelectedItems.Count > 0)
            {
                FileFramePair[] fframes = new FileFramePair[ataThumbPage.SelectedItems.Count];

                for (int i = 0; i < ataThumbPage.SelectedItems.Count; i++)
                {

                    try
                    {
                        if (ataThumbPage.SelectedItems[i].Tag != null)
                        {
                            fframes[i] = (FileFramePair)ataThumbPage.SelectedItems[i].Tag;
                        }
                    }
                    catch
                    {

                    }
                } // End of for loop

                return fframes;

            }

            return null;

        } // End of GetSelectedPages

        #endregion

        #region Other Static Functions

        /// <summary>
        /// Helper method to ensure the resolution isn't set to something erroneously
        /// </summary>
        /// <param name="res"></param>
        /// <returns></returns>
        public static int ConvertRes(int res)
        {

            // Resolutions ending in 99 are rounded up by one. For example, 299 becomes 300 and 99
            // becomes 100.
            if (res.ToString().EndsWith("99"))
            {
                return res + 1;
            }

            return res;

        } // End of convertRes

        /// <summary>
        /// Converts the selected pages to an image collection to be 
        /// saved to some other file.
        /// </summary>
        /// <param name="ataThumbs">
        /// The thumbnail view with all of the thumbnails 
        /// </param>
        /// <param name="ProcessFiles">
        /// Whether or not we are processing files instead of pages 
        /// </param>
        /// <returns>
        /// The Image collection created
        /// </returns>
        public static ImageCollection SelectedPagesToCollection(ThumbnailView ataThumbs, bool ProcessFiles = false)
        {

            ImageCollection imgCollect = null;

            // Steps are different depending on whether or not we're processing a collection of files
            if (ProcessFiles)
            {
                // Initialize the image collection
                imgCollect = new ImageCollection();

                // Loop through each of the files
                foreach (string s in ThumbnailEdit.GetSelectedFiles(ataThumbs))
                {

                    // Create a new Image collection from the file
                    foreach (AtalaImage img in (new ImageCollection(s, null)))
                    {
                        imgCollect.Add(img);
                    }

                } // End of foreach (string s in ThumbnailEdit.GetSelectedFiles(ataThumbs))

            }
            else
            {
                // Make the new collection from the selected pages
                imgCollect = new ImageCollection();

                // Each page is loaded from its tag's file and frame. This is the source frame, not
                // the current position in the view. No selection gives an empty collection.
                foreach (FileFramePair fp in ThumbnailEdit.GetSelectedPages(ataThumbs) ?? new FileFramePair[0])
                {
                    imgCollect.Add(new AtalaImage(fp.FileName, fp.Frame, null));
                }

            }

            return imgCollect;

        } // End of SelectedPagesToCollection

        /// <summary>
        /// Get the indices of the selected thumbnails in the sorted order they were selected.
        /// This code gets them in the order in which they were selected.
        /// </summary>
        /// <param name="ataThumbs">The atala thumbnail view control</param>
        /// <returns></returns>
        public static int[] GetSelectedIndices(ThumbnailView ataThumbs)
        {
            int[] indices = null;

            try
            {
                // Returns null when zero or one item is selected, and also when reading the
                // selection throws.
                if (ataThumbs.SelectedItems.Count > 1)
                {
                    indices = new int[ataThumbs.SelectedIndices.Length];

                    // Get the indices in the proper order
                    ataThumbs.SelectedIndices.CopyTo(indices, 0);

                }
                else
                {
                    indices = null;
                }
            }
            catch
            {
            }

            return indices;

        } // End of GetSelectedIndices

        #endregion

    } // End of public class ThumbnailEdit

}  // End of Namespace Simple.ImageEdit
