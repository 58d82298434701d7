// Stand-in for Atalasoft DotImage's Windows Forms image and annotation viewer (not served): a
// scrolling control that paints the frame it opens (from a stream here, from a file with its
// annotation layer in WinControls.cs) at a zoom (fixed, best fit or fit to width). Annotations
// are not drawn; the magnifier and colour profiles hold no behaviour.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Windows.Forms;
using Atalasoft.Imaging;
using Atalasoft.Imaging.WinControls;

namespace Atalasoft.Imaging.WinControls
{
    public enum AutoZoomMode { None, BestFit, BestFitShrinkOnly, FitToWidth, FitToHeight }
    public enum AntialiasDisplayMode { None, ScaleToGray, ReductionOnly, Full }

    public class Magnifier
    {
        public Color BackColor { get; set; }
        public Color BorderColor { get; set; }
        public Size Size { get; set; }
    }
}

namespace Atalasoft.Annotate.UI
{
    public class UndoManager
    {
        public int Levels { get; set; }
    }

    public partial class AnnotateViewer : ScrollableControl
    {
        private AtalaImage _image;
        private Bitmap _bitmap;
        private double _zoom = 1.0;
        private AutoZoomMode _autoZoom = AutoZoomMode.None;

        public AnnotateViewer()
        {
            DoubleBuffered = true;
            ResizeRedraw = true;
            AutoScroll = true;
        }

        public Magnifier Magnifier { get; } = new Magnifier();
        public UndoManager UndoManager { get; } = new UndoManager();
        public AntialiasDisplayMode AntialiasDisplay { get; set; }
        public bool AutoDispose { get; set; } = true;
        public bool MouseWheelScrolling { get; set; }
        public SmoothingMode SmoothingMode { get; set; }
        public object DefaultSecurity { get; set; }
        public object DisplayProfile { get; set; }
        public object OutputProfile { get; set; }
        public object Selection { get; set; }
        public object ToolTip { get; set; }
        public int RotationSnapInterval { get; set; }
        public int RotationSnapThreshold { get; set; }

        /// <summary>Shows a frame of an image stream, read by the registered decoders.</summary>
        public void Open(Stream stream, int frame)
        {
            Image = new AtalaImage(stream, frame, null);
        }

        /// <summary>The image shown; a new one replaces the old, disposed when AutoDispose.</summary>
        public AtalaImage Image
        {
            get { return _image; }
            set
            {
                if (_image != null && _image != value && AutoDispose) _image.Dispose();
                if (_bitmap != null) _bitmap.Dispose();
                _image = value;
                _bitmap = value == null ? null : value.ToBitmap();
                UpdateZoom();
            }
        }

        public double Zoom
        {
            get { return _zoom; }
            set
            {
                if (value <= 0) return;
                _zoom = value;
                UpdateScroll();
            }
        }

        public AutoZoomMode AutoZoom
        {
            get { return _autoZoom; }
            set
            {
                _autoZoom = value;
                UpdateZoom();
            }
        }

        /// <summary>Sets the zoom the auto-zoom mode asks for at the control's size.</summary>
        private void UpdateZoom()
        {
            if (_bitmap != null && _autoZoom != AutoZoomMode.None && ClientSize.Width > 0 && ClientSize.Height > 0)
            {
                double w = (double)ClientSize.Width / _bitmap.Width, h = (double)ClientSize.Height / _bitmap.Height;
                switch (_autoZoom)
                {
                    case AutoZoomMode.FitToWidth: _zoom = w; break;
                    case AutoZoomMode.FitToHeight: _zoom = h; break;
                    case AutoZoomMode.BestFitShrinkOnly: _zoom = Math.Min(1.0, Math.Min(w, h)); break;
                    default: _zoom = Math.Min(w, h); break;
                }
            }
            UpdateScroll();
        }

        private void UpdateScroll()
        {
            AutoScrollMinSize = _bitmap == null ? Size.Empty
                : new Size((int)(_bitmap.Width * _zoom), (int)(_bitmap.Height * _zoom));
            Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            if (_autoZoom != AutoZoomMode.None) UpdateZoom();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(BackColor);
            if (_bitmap != null)
            {
                e.Graphics.InterpolationMode = AntialiasDisplay == AntialiasDisplayMode.None
                    ? InterpolationMode.NearestNeighbor : InterpolationMode.HighQualityBicubic;
                e.Graphics.DrawImage(_bitmap, AutoScrollPosition.X, AutoScrollPosition.Y,
                    (float)(_bitmap.Width * _zoom), (float)(_bitmap.Height * _zoom));
            }
            base.OnPaint(e);
        }
    }
}
