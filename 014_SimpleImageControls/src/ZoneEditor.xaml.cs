/*
 * A WPF user control that lets the user open or scan an image or PDF, page through it, and drag
 * out one rectangular zone whose position and size, in image pixels, are kept in the bindable
 * properties X, Y, W and H. Setting Image reads the file's page count and opens page 1 through
 * PageNumber, which calls ataAnno.Open. The mouse handlers convert viewer points to image pixels
 * by adding the scroll offset and dividing by the zoom. A mouse down fixes the zone origin, and a
 * left-button drag updates W and H and redraws through DrawBox. Save and Cancel set SaveZoneValues
 * and close the host window, so the flag and the zone values can be read after it closes.
 */
using Atalasoft.Annotate;
using Atalasoft.Annotate.Wpf;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;
using Atalasoft.Imaging.Wpf;
using Simple.FileFunctions;
using Simple.ScanControls.TWAIN;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using System.Windows.Input;
using System.Linq.Expressions;
using Simple.ControlLibrary;

namespace Simple.ImageControls
{

    /// <summary>
    /// Interaction logic for ZoneEditor.xaml
    /// </summary>
    public partial class ZoneEditor : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// The rectangle currently shown; null until the first DrawBox, replaced on each redraw and
        /// removed on mouse down.
        /// </summary>
        private WpfRectangleAnnotation zoneAnnotation;

        // dependency properties for binding
        public static readonly DependencyProperty ImageProperty = DependencyPropertyStatics.Register<string>("Image", typeof(ZoneEditor));
        public static readonly DependencyProperty XProperty = DependencyPropertyStatics.Register<int>("X", typeof(ZoneEditor));
        public static readonly DependencyProperty YProperty = DependencyPropertyStatics.Register<int>("Y", typeof(ZoneEditor));
        public static readonly DependencyProperty WProperty = DependencyPropertyStatics.Register<int>("W", typeof(ZoneEditor));
        public static readonly DependencyProperty HProperty = DependencyPropertyStatics.Register<int>("H", typeof(ZoneEditor));
        public static DependencyProperty PageNumberProperty = DependencyPropertyStatics.Register<int>("PageNumber", typeof(ZoneEditor));
        public static DependencyProperty ImageWidthProperty = DependencyPropertyStatics.Register<int>("ImageWidth", typeof(ZoneEditor));
        public static DependencyProperty ImageHeightProperty = DependencyPropertyStatics.Register<int>("ImageHeight", typeof(ZoneEditor));
        public static DependencyProperty MouseXProperty = DependencyPropertyStatics.Register<int>("MouseX", typeof(ZoneEditor));
        public static DependencyProperty MouseYProperty = DependencyPropertyStatics.Register<int>("MouseY", typeof(ZoneEditor));
        public static DependencyProperty MousePosProperty = DependencyPropertyStatics.Register<string>("MousePos", typeof(ZoneEditor));

        /// <summary>
        /// Default DPI, kept unless Resolution is given a positive value.
        /// </summary>
        private int _resolution = 300;
        private AnnotationBrush zoneFill = new AnnotationBrush(System.Drawing.Color.Transparent);
        private AnnotationPen zoneOutline = new AnnotationPen(System.Drawing.Color.Red);
        /// <summary>
        /// Path of the loaded file; used to detect a change in Image and passed to ataAnno.Open on
        /// each page change.
        /// </summary>
        private string _Image = "";
        private int _PageCount;
        /// <summary>
        /// Text of the last page that opened successfully; sPageNumber falls back to it when the
        /// entered text doesn't parse.
        /// </summary>
        private string _PageNumber = "0";
        /// <summary>
        /// True after Save and false after Cancel; stays false if the window is closed any other
        /// way.
        /// </summary>
        public bool SaveZoneValues;
        private string _ScanFile = string.Empty;
        /// <summary>
        /// Set by mouse down, so drag moves don't resize the zone until a press inside the viewer
        /// has set the origin.
        /// </summary>
        private bool _MouseClicked;

        public ZoneEditor()
        {
            Init();
        }

        /// <summary>
        /// Values of zero or less leave the 300 default in place.
        /// </summary>
        public ZoneEditor(int resolution)
        {
            Init(resolution);
        }

        public int Resolution
        {
            get => this._resolution;
            set
            {
                // Non-positive values are ignored, but the decoder update below still runs with
                // the current value, so Init's call with 0 still pushes 300 to the decoders.
                if (value > 0)
                {
                    this._resolution = value;
                }
                // Set the resolution for images viewed through the control
                try
                {
                    // Each decoder is set inside its own try so that a failure on one, such as a
                    // decoder that isn't registered, doesn't stop the other; exceptions are
                    // ignored.
                    Simple.ImageEdit.AdvancedPdfDecoder adpdec = (Simple.ImageEdit.AdvancedPdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(Simple.ImageEdit.AdvancedPdfDecoder));
                    adpdec.Resolution = this._resolution;
                }
                catch { }
                try
                {
                    // Init registers a PdfDecoder before it sets Resolution, so this lookup finds
                    // one at startup.
                    PdfDecoder pdec = (PdfDecoder)RegisteredDecoders.GetDecoderFromType(typeof(PdfDecoder));
                    pdec.Resolution = this._resolution;
                }
                catch
                { }

            }
        }

        private void Init(int resolution = 0)
        {
            // Must run before ataAnno or ZoneGrid is touched, since both come from the XAML.
            this.InitializeComponent();
            // Bindings in the grid read this control's own properties.
            this.ZoneGrid.DataContext = this;

            // turn off image display when editor starts
            ataAnno.Visibility = Visibility.Hidden;
            ataAnno.ImageViewer.CanContentScroll = true;
            // With auto zoom off, Zoom changes only through the zoom buttons here, and the
            // coordinate math divides by that value.
            ataAnno.ImageViewer.AutoZoom = AutoZoomMode.None;
            this.ataAnno.ImageViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible;
            this.ataAnno.ImageViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Visible;
            //  now register the PDF decoder with Atalasoft
            if (RegisteredDecoders.Decoders.OfType<PdfDecoder>().Count() == 0)
                RegisteredDecoders.Decoders.Add(new PdfDecoder());

            // Goes through the property setter so the decoders get their resolution even when the
            // argument is 0.
            this.Resolution = resolution;
        }

        /// <summary>
        ///     Name of file to show in the editor
        /// </summary>
        public string Image
        {
            get => (string)this.GetValue(ImageProperty);
            set
            {
                // Compared with _Image, not the dependency property; ScanDone clears _Image so a
                // scan saved to the same path still reloads.
                if (value != this._Image)
                {
                    try
                    {
                        //  check for file and set. Will control set the page number to 1
                        if (File.Exists(value))
                        {
                            // _Image and PageCount must be set before PageNumber, because the
                            // PageNumber setter opens _Image and checks the page against
                            // PageCount.
                            this._Image = value;
                            this.SetValue(ImageProperty, value);
                            this.PageCount = RegisteredDecoders.GetImageInfo(this._Image).FrameCount;
                            // Forcing 0 makes the PageNumber setter see a change even if the
                            // previous file was on page 1, so page 1 of the new file is opened.
                            this.SetValue(PageNumberProperty, 0);
                            this.PageNumber = 1;
                            // Read after page 1 is opened, so the sizes are those of the first
                            // page.
                            this.ImageHeight = ataAnno.ImageViewer.Image.Height;
                            this.ImageWidth = ataAnno.ImageViewer.Image.Width;
                            ataAnno.Visibility = Visibility.Visible;
                            this.DrawBox();
                            // A path that doesn't exist changes nothing; a load exception is
                            // swallowed and can leave the earlier updates in place.
                            PropertyChanged.Notify(() => this.Image);
                        }
                    }
                    catch { }
                }
            }
        }

        /// <summary>
        ///     X value of zone
        /// </summary>
        public int X
        {
            get => (int)this.GetValue(XProperty);
            set
            {
                // Only X also raises PropertyChanged; Y, W and H rely on dependency property
                // notification alone.
                this.SetValue(XProperty, value);
                PropertyChanged.Notify(() => X);
            }
        }

        /// <summary>
        ///     Y value of zone
        /// </summary>
        public int Y
        {
            get => (int)this.GetValue(YProperty);
            set => this.SetValue(YProperty, value);
        }

        /// <summary>
        ///     Width of zone
        /// </summary>
        public int W
        {
            get => (int)this.GetValue(WProperty);
            set => this.SetValue(WProperty, value);
        }

        /// <summary>
        ///     Height of zone
        /// </summary>
        public int H
        {
            get => (int)this.GetValue(HProperty);
            set => this.SetValue(HProperty, value);
        }

        /// <summary>
        ///     Counts the number of pages loaded from imagefile
        /// </summary>
        public int PageCount
        {
            get => this._PageCount;
            set
            {
                if (value != this._PageCount)
                {
                    // Holds the decoder's frame count, which is the upper bound that PageNumber
                    // checks against.
                    this._PageCount = value;
                    PropertyChanged.Notify(() => PageCount);
                }
            }
        }

        /// <summary>
        /// For binding as string
        /// </summary>
        public string sPageNumber
        {
            get => this._PageNumber;
            set
            {
                if (value != this._PageNumber)
                {
                    // Example: "3" sets PageNumber to 3 if the file has that many pages; "abc"
                    // re-applies the last good page, which raises the sPageNumber notification so
                    // a bound text box reverts.
                    Int32 t = 0;
                    if (Int32.TryParse(value, out t))
                    {
                        this.PageNumber = t;
                    }
                    else if (Int32.TryParse(this._PageNumber, out t))
                    {
                        this.PageNumber = t;
                    }
                }
            }
        }

        /// <summary>
        /// Page number of image being displayed
        /// </summary>
        public int PageNumber
        {
            get => (int)this.GetValue(PageNumberProperty);
            set
            {
                if (value != (int)this.GetValue(PageNumberProperty))
                {
                    // Out-of-range pages, such as 0 or PageCount + 1 from the page buttons, are
                    // ignored; Open takes a zero-based frame index, so page 1 opens frame 0.
                    if ((value > 0) && (value <= this.PageCount))
                    {
                        this.ataAnno.Open(this._Image, (value - 1), null);
                        this.SetValue(PageNumberProperty, value);
                        this._PageNumber = value.ToString();
                    }
                }
                // Raised even when nothing changed, so a bound text field is reset to the current
                // page.
                PropertyChanged.Notify(() => sPageNumber);
            }
        }

        /// <summary>
        /// Width of loaded image
        /// </summary>
        public int ImageWidth
        {
            get => (int)this.GetValue(ImageWidthProperty);
            set => this.SetValue(ImageWidthProperty, value);
        }

        /// <summary>
        /// Height of loaded image
        /// </summary>
        public int ImageHeight
        {
            get => (int)this.GetValue(ImageHeightProperty);
            set => this.SetValue(ImageHeightProperty, value);
        }

        /// <summary>
        /// X value of the mouse position in the image
        /// </summary>
        public int MouseX
        {
            get => (int)this.GetValue(MouseXProperty);
            set
            {
                this.SetValue(MouseXProperty, value);
                // Rebuilt on each coordinate set; SetPosition sets MouseX first, so for a moment
                // the string pairs the new X with the old Y.
                MousePos = string.Format("{0},{1}", MouseX, MouseY);
            }
        }

        /// <summary>
        /// Y value of the mouse position in the image
        /// </summary>
        public int MouseY
        {
            get => (int)this.GetValue(MouseYProperty);
            set
            {
                this.SetValue(MouseYProperty, value);
                MousePos = string.Format("{0},{1}", MouseX, MouseY);
            }
        }

        /// <summary>
        /// Formatted X,Y mouse position
        /// </summary>
        public string MousePos
        {
            get => (string)this.GetValue(MousePosProperty);
            set => this.SetValue(MousePosProperty, value);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Function to track the X,Y of mouse position in respection of image position
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ataImage_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Position relative to the annotation viewer, before the scroll and zoom correction.
            Point p = e.GetPosition(ataAnno);
            this.SetPosition(p, false);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                if (this._MouseClicked)
                {
                    // Same conversion as SetPosition: pointer at 200, scroll 100 and zoom 0.5 give
                    // image x 600; with X at 400, W becomes 200. Dragging left of or above the
                    // origin gives a negative size, which DrawBox skips.
                    this.W = (int)((p.X + ataAnno.ImageViewer.ScrollPosition.X) / ataAnno.ImageViewer.Zoom) - this.X;
                    this.H = (int)((p.Y + ataAnno.ImageViewer.ScrollPosition.Y) / ataAnno.ImageViewer.Zoom) - this.Y;
                    this.DrawBox();
                }
            }
        }

        /// <summary>
        /// matches up the height and with of the control
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void sPanel_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Keeps the viewer the same size as its panel so the scroll bars track the visible
            // area.
            ataAnno.Height = e.NewSize.Height;
            ataAnno.Width = e.NewSize.Width;
        }

        /// <summary>
        /// mouse down sets the X,Y values
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ataAnno_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Starts a new zone at the pointer and removes the old rectangle before any drag
            // redraws it.
            this.SetPosition(e.GetPosition(ataAnno), true);
            this._MouseClicked = true;
            if (this.zoneAnnotation != null)
            {
                // remove any previously drawn zone
                this.zoneAnnotation.Remove();
            }
        }

        /// <summary>
        /// Sets the internal position values for the image
        /// </summary>
        /// <param name="pos"></param>
        /// <param name="Draw"></param>
        private void SetPosition(Point pos, bool Draw)
        {
            // x,y is the current position in the image, taking into account scroll bars and zoom amount
            this.MouseX = (int)((pos.X + ataAnno.ImageViewer.ScrollPosition.X) / ataAnno.ImageViewer.Zoom);
            // Both coordinates are truncated to whole image pixels.
            this.MouseY = (int)((pos.Y + ataAnno.ImageViewer.ScrollPosition.Y) / ataAnno.ImageViewer.Zoom);
            // If drawing the box then reset x,y,w,h if not X,Y is the current mouse position
            if (Draw)
            {
                // A press collapses the zone to zero size at the pointer; nothing is drawn until a
                // drag makes W and H positive.
                this.X = this.MouseX;
                this.Y = this.MouseY;
                this.W = 0;
                this.H = 0;
            }
        }

        /// <summary>
        /// Draw the zone in the image control
        /// </summary>
        private void DrawBox()
        {
            // Zero or negative sizes draw nothing and leave any current rectangle as it is.
            if ((this.W > 0) && (this.H > 0))
            {
                Int32 drawX = this.X;
                Int32 drawY = this.Y;
                // Only the drawn rectangle moves off 0; the stored X and Y stay 0.
                if (drawX == 0)
                {
                    drawX = 1;
                }
                if (drawY == 0)
                {
                    drawY = 1;
                }

                zoneAnnotation = new WpfRectangleAnnotation(new Rect(drawX, drawY, this.W, this.H), this.zoneFill, this.zoneOutline);
                // The first draw creates the layer; later draws clear layer 0 so only one zone
                // shows.
                if (ataAnno.Annotations.Layers.Count == 0)
                {
                    ataAnno.Annotations.Layers.Add(new WpfLayerAnnotation());
                }
                else
                {
                    // clear the layer so only one box shows
                    ataAnno.Annotations.Layers[0].Items.Clear();
                }
                ataAnno.Annotations.Layers[0].Items.Add(zoneAnnotation);
                // Keeps the drawn zone from being selected in the viewer.
                zoneAnnotation.CanSelect = false;
            }
        }

        /// <summary>
        /// The flag is set before closing so it can be read once the window has closed.
        /// </summary>
        private void SaveButton_Click(object sender, RoutedEventArgs e)
        {
            this.SaveZoneValues = true;
            Window.GetWindow(this).Close();
        }

        /// <summary>
        /// Starts dialogs in the loaded file's folder, or in Documents when no file is loaded.
        /// </summary>
        private string GetImageFolder()
        {
            string folder = string.Empty;
            if (!string.IsNullOrEmpty(this._Image))
            {
                folder = Path.GetDirectoryName(_Image);
            }
            else
            {
                folder = Simple.FileFunctions.Folders.GetDefaultFolder(Folders.DefaultFolders.Documents);
            }
            return folder;
        }

        /// <summary>
        /// The dialog result goes through the Image setter, so only an existing file is loaded.
        /// </summary>
        private void OpenButton_Click(object sender, RoutedEventArgs e)
        {
            this.Image = Dialogs.OpenDialog(GetImageFolder());
        }

        private void ZoomInButton_Click(object sender, RoutedEventArgs e)
        {
            // Each click scales the zoom by 10%; in and out are not exact inverses, since 1.1 ×
            // 0.9 = 0.99.
            ataAnno.ImageViewer.Zoom = ataAnno.ImageViewer.Zoom * 1.1;
        }

        private void ZoomOutButton_Click(object sender, RoutedEventArgs e)
        {
            ataAnno.ImageViewer.Zoom = ataAnno.ImageViewer.Zoom * .9;
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.SaveZoneValues = false;
            Window.GetWindow(this).Close();
        }

        Simple.ScanControls.TWAIN.TWAINScan twainScan = null;
        /// <summary>
        /// The scanner is created once and reused, with ScanDone as its completion callback; the
        /// chosen path is kept in _ScanFile for ScanDone.
        /// </summary>
        private void ScanButton_Click(object sender, RoutedEventArgs e)
        {
            // set file name for scan
            this._ScanFile = Dialogs.SaveDialog(GetImageFolder(), "PDF files|*.pdf|TIFF files|*.tif", "tif");
            if (twainScan == null)
            {
                //  setup control
                twainScan = new TWAINScan(this);
                twainScan.Initialize(this.ScanDone);
            }
            twainScan.ScanFile(this._ScanFile);
        }

        /// <summary>
        /// Called when a scan finishes; loads the scanned file if it was written.
        /// </summary>
        private void ScanDone(object sender, EventArgs e)
        {
            // check if the file exists
            if (File.Exists(this._ScanFile))
            {
                // Clearing _Image makes the Image setter treat the path as new even if it matches
                // the loaded file.
                this._Image = string.Empty;
                this.Image = this._ScanFile;
            }
            else
            {
                // get rid of helper thread
                this.twainScan.ScanCloseThread();
                // With no output file, the helper thread is closed and the scanner dropped, so the
                // next scan creates a new one.
                this.twainScan = null;
            }
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            // Closes the scanner's helper thread, if one was created, when the control leaves the
            // visual tree.
            if (this.twainScan != null)
            {
                this.twainScan.ScanCloseThread();
            }
        }

        private void PageUp_Click(object sender, RoutedEventArgs e)
        {
            // Moving past the last page is ignored by the PageNumber setter.
            this.PageNumber++;
        }

        private void PageDown_Click(object sender, RoutedEventArgs e)
        {
            // Moving below page 1 is ignored by the PageNumber setter.
            this.PageNumber--;
        }

    }
}
