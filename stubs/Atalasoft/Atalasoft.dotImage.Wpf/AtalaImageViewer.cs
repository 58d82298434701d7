// Stand-in for Atalasoft DotImage's WPF image viewer (not served): a ScrollViewer that shows one
// AtalaImage page at a zoom (fixed, best fit or fit to width) and hands the mouse to a plain
// selection, zoom or panning tool. The selection it keeps is in image pixels.
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Atalasoft.Imaging.Codec;

namespace Atalasoft.Imaging.Wpf
{
    public enum AutoZoomMode { None, BestFit, BestFitShrinkOnly, FitToWidth, FitToHeight }
    public enum ZoomToolMode { None, ZoomIn, ZoomOut }

    public class SelectionMouseToolChangedEventArgs : EventArgs
    {
        public SelectionMouseToolChangedEventArgs(Rect bounds) { Bounds = bounds; }
        public Rect Bounds { get; private set; }
    }

    /// <summary>A viewer's mouse tool; Bounds is the rectangle it marks, in image pixels.</summary>
    public abstract class MouseTool
    {
        protected Point Start;
        public Rect Bounds { get; protected set; } = Rect.Empty;
        public bool IsEmpty { get { return Bounds.IsEmpty || Bounds.Width * Bounds.Height == 0; } }
        internal virtual void Down(AtalaImageViewer v, Point image) { Start = image; }
        internal virtual void Move(AtalaImageViewer v, Point image) { }
        internal virtual void Up(AtalaImageViewer v, Point image) { }
    }

    public class SelectionMouseTool : MouseTool
    {
        public event EventHandler<SelectionMouseToolChangedEventArgs> SelectionChanged;

        internal override void Move(AtalaImageViewer v, Point image)
        {
            Bounds = new Rect(Start, image);
            SelectionChanged?.Invoke(this, new SelectionMouseToolChangedEventArgs(Bounds));
        }
    }

    public class ZoomMouseTool : MouseTool
    {
        public ZoomToolMode LeftButtonTool { get; set; } = ZoomToolMode.ZoomIn;
        public bool AutoZoomSelection { get; set; }

        internal override void Up(AtalaImageViewer v, Point image)
        {
            Bounds = new Rect(Start, image);
            if (AutoZoomSelection && Bounds.Width > 4 && Bounds.Height > 4)
                v.Zoom = Math.Min(v.ViewportWidth / Bounds.Width, v.ViewportHeight / Bounds.Height);
            else if (LeftButtonTool != ZoomToolMode.None)
                v.Zoom *= LeftButtonTool == ZoomToolMode.ZoomIn ? 1.25 : 0.8;
            v.CenterInViewer(new Rect(image, image), false);
        }
    }

    public class PanningMouseTool : MouseTool
    {
        internal override void Move(AtalaImageViewer v, Point image)
        {
            if (Mouse.LeftButton != MouseButtonState.Pressed) return;
            v.ScrollPosition = new Point(v.ScrollPosition.X - (image.X - Start.X) * v.Zoom,
                v.ScrollPosition.Y - (image.Y - Start.Y) * v.Zoom);
        }
    }

    public class AtalaImageViewer : ScrollViewer
    {
        private readonly System.Windows.Controls.Image _display = new System.Windows.Controls.Image { Stretch = Stretch.Fill };
        private AtalaImage _image;
        private double _zoom = 1;
        private AutoZoomMode _autoZoom;

        public AtalaImageViewer()
        {
            Content = _display;
            HorizontalScrollBarVisibility = ScrollBarVisibility.Auto;
            SizeChanged += (s, e) => ApplyZoom();
        }

        public AtalaImage Image
        {
            get { return _image; }
            set
            {
                _image = value;
                _display.Source = value == null ? null : ToSource(value);
                ApplyZoom();
            }
        }

        public double Zoom
        {
            get { return _zoom; }
            set
            {
                _autoZoom = AutoZoomMode.None;
                _zoom = value;
                ApplyZoom();
            }
        }

        public AutoZoomMode AutoZoom
        {
            get { return _autoZoom; }
            set
            {
                _autoZoom = value;
                ApplyZoom();
            }
        }

        public Point ScrollPosition
        {
            get { return new Point(HorizontalOffset, VerticalOffset); }
            set
            {
                ScrollToHorizontalOffset(value.X);
                ScrollToVerticalOffset(value.Y);
            }
        }

        public MouseTool MouseTool { get; set; }

        /// <summary>Opens a page (0-based) of an image file.</summary>
        public void Open(string fileName, int frame = 0)
        {
            Image = new AtalaImage(fileName, frame);
        }

        public void Open(Stream stream, int frame)
        {
            stream.Position = 0;
            Image = new AtalaImage(stream, frame);
        }

        public void Save(string fileName, ImageEncoder encoder)
        {
            Image.Save(fileName, encoder, null);
        }

        /// <summary>Scrolls so that a rectangle of the image (in pixels) is in the middle.</summary>
        public void CenterInViewer(Rect area, bool zoomToFit)
        {
            if (zoomToFit && area.Width > 0 && area.Height > 0)
                Zoom = Math.Min(ViewportWidth / area.Width, ViewportHeight / area.Height);
            ScrollPosition = new Point((area.X + area.Width / 2) * _zoom - ViewportWidth / 2,
                (area.Y + area.Height / 2) * _zoom - ViewportHeight / 2);
        }

        private void ApplyZoom()
        {
            if (_image == null) return;
            double w = ActualWidth > 0 ? ActualWidth : _image.Width, h = ActualHeight > 0 ? ActualHeight : _image.Height;
            if (_autoZoom == AutoZoomMode.FitToWidth)
                _zoom = w / _image.Width;
            else if (_autoZoom == AutoZoomMode.FitToHeight)
                _zoom = h / _image.Height;
            else if (_autoZoom != AutoZoomMode.None)
                _zoom = Math.Min(w / _image.Width, h / _image.Height);
            if (_autoZoom == AutoZoomMode.BestFitShrinkOnly)
                _zoom = Math.Min(1, _zoom);
            _display.Width = _image.Width * _zoom;
            _display.Height = _image.Height * _zoom;
        }

        /// <summary>The element that shows the page.</summary>
        internal FrameworkElement Page { get { return _display; } }

        internal Point ImagePoint(MouseEventArgs e)
        {
            Point p = e.GetPosition(_display);
            return new Point(p.X / _zoom, p.Y / _zoom);
        }

        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            MouseTool?.Down(this, ImagePoint(e));
            base.OnPreviewMouseLeftButtonDown(e);
        }

        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed) MouseTool?.Move(this, ImagePoint(e));
            base.OnPreviewMouseMove(e);
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            MouseTool?.Up(this, ImagePoint(e));
            base.OnPreviewMouseLeftButtonUp(e);
        }

        private static BitmapSource ToSource(AtalaImage image)
        {
            using (var bmp = image.ToBitmap())
            {
                var ms = new MemoryStream();
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                ms.Position = 0;
                return BitmapFrame.Create(ms, BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
            }
        }
    }
}
