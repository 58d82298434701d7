/*
 * A COM-visible WinForms control that shows one page of a multi-page image or PDF file in an
 * annotation viewer, beside an optional strip of page thumbnails. Setting Image reads the frame
 * count, opens page one and fills the thumbnails. PageNumber, thumbnail clicks and RefreshPage all
 * reopen the file at the current zero-based index. PageZoom and Ctrl plus the mouse wheel drive
 * the viewer zoom through a logarithmic scale above 1. Printing decodes pages on demand from the
 * same file, reusing the displayed image for the current page.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Runtime.InteropServices;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.WinControls;
using Atalasoft.Licensing;
using Simple.ImageEdit;

namespace Simple.FileEditor.Client
{
    [Guid("52FC1FFE-31E4-4B02-90F1-5E98D0A6F0F6")]
    [ProgId("FileEditorClient.SimpleViewer")]
    [ComDefaultInterface(typeof(iSimpleViewer))]
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    [ComVisible(true)]
    public partial class SimpleViewer : UserControl, iSimpleViewer
    {
        /// <summary>
        /// Called by the public constructor. The library license is registered first, so the viewer
        /// controls created by InitializeComponent and the decoder created below come after it.
        /// </summary>
        public void New()
        {
            AtalaLicense.SetAssemblyLicense(string.Concat("",
                "<?xml version='1.0' encoding='utf-8'?><License>  <Assembly>Atalasoft.dotImage.Barcoding.Reading</Assembly>",
                "  <Assembly>Atalasoft.PdfDoc</Assembly>  <Assembly>Atalasoft.dotImage</Assembly>  <Assembly>Atalasoft.DotTwain</Assembly>",
                "  <Assembly>Atalasoft.dotImage.PdfReader</Assembly>  <Version>10.4</Version>  <Name>Dravibex ATL v10.4 Oct-18-2013</Name>",
                "  <ServerCPUs>4</ServerCPUs>  <TiedAssembly>Simple.FileEditor.Client</TiedAssembly>",
                "  <Flag name='AdvancedDocClean' />  <Flag name='AdvancedPhotoEffects' />  <Flag name='v2Signature' />",
                "  <Flag name='All1Dand2D' />  <Flag name='TextExtract'>on</Flag>  <Flag name='Document' />",
                "  <Signature>YOUR_LICENSE_SIGNATURE</Signature></License>"));

            InitializeComponent();
            ataAnno.AutoDispose = false;
            ataAnno.MouseWheelScrolling = true;
            ataAnno.AntialiasDisplay = AntialiasDisplayMode.Full;
            ataAnno.AutoZoom = AutoZoomMode.BestFit;

            // Reuses the PDF decoder already registered for the process if one can be fetched; if
            // fetching throws, a new one is created and added to the registry, so later opens of
            // PDF files go through it.
            try
            {
                _pdfd = (AdvancedPdfDecoder)Atalasoft.Imaging.Codec.RegisteredDecoders.GetDecoderFromType(typeof(AdvancedPdfDecoder));
            }
            catch
            {
                _pdfd = new AdvancedPdfDecoder();
                Atalasoft.Imaging.Codec.RegisteredDecoders.Decoders.Add(_pdfd);
            }
            // PDF pages are rasterized at 300 DPI. _PageZoom starts from the zoom that BestFit
            // produced, so the PageZoom getter has a meaningful value before any zoom is set.
            _pdfd.Resolution = 300;
            _PageZoom = ataAnno.Zoom;

            ataThumbPage.SelectionMode = ThumbnailSelectionMode.Single;

            ShowThumbs = true;
        }

        #region "Variables"

        /// <summary>
        /// Path of the open file; empty means nothing is loaded.
        /// </summary>
        private string _Image = string.Empty;
        private int _PageCount = 1;
        private AdvancedPdfDecoder _pdfd;
        /// <summary>
        /// Zero-based index of the shown page; the public PageNumber adds 1.
        /// </summary>
        private int _PageNumber = 0;
        private double _PageZoom = 1.0;
        private string _PDFPW = string.Empty;
        private bool _ShowThumbs = true;
        /// <summary>
        /// True while Control is held, as tracked by the key handlers; the mouse wheel zooms only
        /// when this is set.
        /// </summary>
        private bool _ctrl = false;

        #endregion

        public SimpleViewer()
        {
            New();
        }

        #region "Public Functions"

        public string Image
        {
            get { return _Image; }
            // The value must not be null, because Length is read. Any assignment, even of the same
            // path, resets to the first page and reloads.
            set
            {
                _Image = value;
                _PageNumber = 0;
                if (_Image.Length > 0)
                {
                    AtalaFileStream afs = new AtalaFileStream(_Image, FileMode.Open, FileAccess.Read);
                    // Reading the image info moves the stream, so it is seeked back to the start
                    // before the viewer opens frame 0. The password goes to the decoder before
                    // opening, so an encrypted PDF can be decoded.
                    _PageCount = RegisteredDecoders.GetImageInfo(afs).FrameCount;
                    afs.Seek(0, SeekOrigin.Begin);
                    if (_PDFPW.Length > 0) { _pdfd.Password = _PDFPW; }
                    ataAnno.Open(afs, 0);
                    if (_ShowThumbs) { LoadThumbs(); }
                    // The stream is closed only after the viewer and the thumbnails have read from
                    // it.
                    afs.Close();
                }
                else
                {
                    ataThumbPage.Items.Clear();
                    ataAnno.Image = null;
                }
            }
        }

        public int PageNumber
        {
            get { return _PageNumber + 1; }
            // A value equal to the current page, below 1 or above PageCount is ignored. Example:
            // with 5 pages, setting 3 stores index 2, while setting 6 does nothing.
            set
            {
                if ((value != _PageNumber + 1) && (value > 0) && (value <= _PageCount))
                {
                    _PageNumber = value - 1;
                    if (ataThumbPage.Items.Count > _PageNumber)
                    {
                        // The selection changes only if it differs. A thumbnail click has already
                        // selected the item before it sets this property, so that path skips it.
                        if (!ataThumbPage.Items[_PageNumber].Selected)
                        {
                            ataThumbPage.SelectedItems.Clear();
                            ataThumbPage.Items[_PageNumber].Selected = true;
                            if (!ataThumbPage.IsVisible(ataThumbPage.Items[_PageNumber]))
                            {
                                ataThumbPage.ScrollTo(ataThumbPage.Items[_PageNumber]);
                            }
                        }
                    }
                    ataAnno.Open(_Image, _PageNumber);
                }
            }
        }

        public int PageCount
        {
            get
            {
                return _PageCount;
            }
        }

        public double PageZoom
        {
            get { return _PageZoom; }
            // Auto zoom is turned off even when the value is rejected. Values at or below 0.001,
            // at 100 or above, or equal to the current value change nothing.
            set
            {
                ataAnno.AutoZoom = AutoZoomMode.None;
                if ((_PageZoom != value) && (value > .001) && (value < 100))
                {
                    _PageZoom = value;
                    // Above 1 the scale is exponential: 2 gives zoom 10 and 1.5 gives about 3.16.
                    // At or below 1 the value is used as the zoom itself.
                    if (value > 1) { ataAnno.Zoom = Math.Pow(10, value - 1); }
                    else { ataAnno.Zoom = value; }
                }
            }
        }

        public string PDFPassword
        {
            get { return _PDFPW; }
            set
            {
                if (value != _PDFPW)
                {
                    _PDFPW = value;
                    _pdfd.Password = _PDFPW;
                }
            }
        }

        public bool ShowThumbs
        {
            get { return _ShowThumbs; }
            // Showing the thumbnails places the viewer to the right of the strip and shrinks it by
            // the strip's width. Hiding them gives the viewer the full width and drops the items.
            // The page is then reopened at the new size.
            set
            {
                if (value != _ShowThumbs)
                {
                    _ShowThumbs = value;
                    if (_ShowThumbs) 
                    { 
                        ataAnno.Left = ataThumbPage.Width;
                        ataAnno.Width = this.Width - ataThumbPage.Width;
                        if (ataThumbPage.Items.Count == 0) { LoadThumbs(); }
                    }
                    else 
                    { 
                        ataAnno.Left = 0;
                        ataAnno.Width = this.Width;
                        ataThumbPage.Items.Clear();
                    }
                    RefreshPage();
                    ataThumbPage.Visible = _ShowThumbs;
                }
            }
        }

        /// <summary>
        /// Adds one item per frame, labelled from "Page 1", then selects the current page. The
        /// index throws if _PageNumber is not below _PageCount.
        /// </summary>
        private void LoadThumbs()
        {
            ataThumbPage.Items.Clear();
            for (int p = 0; p < _PageCount; p++)
            {
                ataThumbPage.Items.Add(_Image, p, "Page " + (p + 1).ToString());
            }
            ataThumbPage.Items[_PageNumber].Selected = true;
        }

        public void ZoomFit()
        {
            // Records the zoom that the automatic mode produced, so PageZoom reports it.
            ataAnno.AutoZoom = AutoZoomMode.BestFit;
            _PageZoom = ataAnno.Zoom;
        }

        public void ZoomWidth()
        {
            ataAnno.AutoZoom = AutoZoomMode.FitToWidth;
            _PageZoom = ataAnno.Zoom;
        }

        /// <summary>
        /// Reopens the current page from the file. Does nothing while no file is set.
        /// </summary>
        public void RefreshPage()
        {
            if (_Image.Length > 0)
            {
                ataAnno.Open(_Image, _PageNumber);
            }
        }

        /// <summary>
        /// Sets up a print job covering pages 1 to PageCount, scaled to fit. Without a dialog it
        /// prints straight away. With one, pages are supplied through PrintDocument_GetImage, and
        /// printing runs only if the user confirms. Any exception is caught and discarded, so the
        /// caller gets no signal of failure.
        /// </summary>
        public void PrintFile(bool showDialog = false)
        {
            try
            {
                ImagePrintDocument ataPDoc = new ImagePrintDocument(ataAnno.Image);
                PrintDialog PDialog = new PrintDialog();
                PDialog.AllowSomePages = true;
                PDialog.AllowSelection = false;
                PDialog.AllowCurrentPage = true;
                PDialog.Document = ataPDoc;
                PDialog.PrinterSettings.MinimumPage = 1;
                PDialog.PrinterSettings.MaximumPage = PageCount;
                PDialog.PrinterSettings.FromPage = 1;
                PDialog.PrinterSettings.ToPage = PageCount;

                ImageCollection ic = new ImageCollection(Image, null);
                ataPDoc.SetImagesFromImageCollection(ic);
                ataPDoc.ScaleMode = PrintScaleMode.BestFit;

                if (!showDialog)
                {
                    ataPDoc.Print();
                }
                else
                {
                    ataPDoc.GetImage += new PrintImageEventHandler(PrintDocument_GetImage);
                    if (PDialog.ShowDialog(this) == DialogResult.OK) { ataPDoc.Print(); }
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Supplies each page as the printer asks for it. The page on screen reuses the viewer's
        /// image; any other page is decoded from the file at e.ImageIndex.
        /// </summary>
        private void PrintDocument_GetImage(object sender, PrintImageEventArgs e)
        {
            AtalaFileStream afs = null;
            try
            {
                if ((PageNumber - 1) != e.ImageIndex)
                {
                    afs = new AtalaFileStream(Image, FileMode.Open, FileAccess.Read);
                    AtalaImage ai = new AtalaImage(afs, e.ImageIndex, null);
                    afs.Close();
                    e.Image = ai;
                }
                else
                {
                    e.Image = ataAnno.Image;
                }
            }
            finally
            {
                if (afs != null) { afs.Close(); }
            }

            // Ends the job after the last zero-based index: with 3 pages, index 2 sets
            // HasMorePages to false.
            if (e.ImageIndex == (PageCount - 1)) { e.HasMorePages = false; } else { e.HasMorePages = true; }
        }
        
        #endregion

        #region "Local Events"

        /// <summary>
        /// Has no effect unless Control is held.
        /// </summary>
        private void ataAnno_MouseWheel(object sender, MouseEventArgs e)
        {
            if (_ctrl)
            {
                ataAnno.AutoZoom = AutoZoomMode.None;
                // The zoom shown is turned back into PageZoom's scale (exponential above 1).
                PageZoom = ataAnno.Zoom > 1 ? Math.Log10(ataAnno.Zoom) + 1 : ataAnno.Zoom;
                // Each wheel step changes PageZoom by 0.02.
                if (e.Delta < 0 && PageZoom > .02)
                {
                    PageZoom = PageZoom - .02;
                }
                else { PageZoom = PageZoom + .02; }
            }
        }

        private void SimpleViewer_KeyDown(object sender, KeyEventArgs e)
        {
            // Set from both the control and the viewer, since either may have keyboard focus. This
            // handler accepts Control with other modifiers, while the viewer's handler needs
            // Control alone.
            if (e.Control) { _ctrl = true; }
        }

        private void SimpleViewer_KeyUp(object sender, KeyEventArgs e)
        {
            // Any key release clears the flag, not only Control.
            _ctrl = false;
        }

        private void SimpleViewer_MouseLeave(object sender, EventArgs e)
        {
        }

        private void ataAnno_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Modifiers == Keys.Control) { _ctrl = true; }
        }

        private void ataAnno_KeyUp(object sender, KeyEventArgs e)
        {
            _ctrl = false;
        }
        #endregion

        /// <summary>
        /// FocusedItem.FrameIndex is zero-based, so 1 is added before it goes through the
        /// PageNumber setter, which reopens that page and syncs the selection.
        /// </summary>
        private void ataThumbPage_Click(object sender, EventArgs e)
        {
            if (ataThumbPage.FocusedItem != null)
            {
                if (ataThumbPage.FocusedItem.FrameIndex != _PageNumber) { PageNumber = ataThumbPage.FocusedItem.FrameIndex + 1; }
            }
        }

        /// <summary>
        /// The iSimpleViewer position, size and visibility members pass straight through to the
        /// control's own properties, so COM clients can lay out the control.
        /// </summary>
        int iSimpleViewer.Left
        {
            get
            {
                return this.Left;
            }
            set
            {
                this.Left = value;
            }
        }
        int iSimpleViewer.Top
        {
            get
            {
                return this.Top;
            }
            set
            {
                this.Top = value;
            }
        }
        int iSimpleViewer.Width
        {
            get
            {
                return this.Width;
            }
            set
            {
                this.Width = value;
            }
        }
        int iSimpleViewer.Height
        {
            get
            {
                return this.Height;
            }
            set
            {
                this.Height = value;
            }
        }
        bool iSimpleViewer.Visible
        {
            get
            {
                return this.Visible;
            }
            set
            {
                this.Visible = value;
            }
        }
    }
}
