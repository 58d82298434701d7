// Stand-in for Atalasoft DotImage's Windows Forms thumbnail views and image clipboard copy (not
// served; image printing is in ImagePrintDocument.cs). A thumbnail view is a control that keeps a
// list of file/frame thumbnails, their selection in the order it was made, a grid layout for hit
// tests, dragging of the selection (moved inside the view with AutoDragDrop), and the painting
// of each cell: its page image (the item's Image, else the file's frame read through the
// registered decoders, so PDF pages too) scaled into the frame, with its text. The folder view
// lists the files of a folder that match its extension filter.
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace Atalasoft.Imaging.WinControls
{
    public enum ThumbLoadMethod { OnDemand, LoadImmediate, CacheVisibleItems, CacheAll, Virtual }

    public class Thumbnail
    {
        internal ThumbnailView View;
        private bool _selected;

        public Thumbnail(string filePath, int frameIndex, string text) : this(filePath, frameIndex, text, filePath) { }

        public Thumbnail(string filePath, int frameIndex, string text, string toolTip)
        {
            FilePath = filePath;
            FrameIndex = frameIndex;
            Text = text;
            ToolTipText = toolTip;
        }

        public string FilePath { get; set; }
        public int FrameIndex { get; set; }
        public string Text { get; set; }
        public string ToolTipText { get; set; }
        public object Tag { get; set; }
        public AtalaImage Image { get; set; }
        internal Bitmap Picture;

        public bool Selected
        {
            get { return _selected; }
            set
            {
                if (_selected == value) return;
                _selected = value;
                if (View == null) return;
                if (value) View.SelectedItems.AddSelected(this);
                else View.SelectedItems.RemoveSelected(this);
                View.OnSelectionChanged(this, value);
            }
        }
    }

    /// <summary>The view's thumbnails; removing one drops it from the selection.</summary>
    public class ThumbnailCollection : Collection<Thumbnail>
    {
        private readonly ThumbnailView _view;
        internal ThumbnailCollection(ThumbnailView view) { _view = view; }

        public void Add(string filePath, int frameIndex, string text)
        {
            Add(new Thumbnail(filePath, frameIndex, text, filePath));
        }

        public Thumbnail[] ToArray()
        {
            return Items.ToArray();
        }

        /// <summary>Shows a new image for the thumbnail.</summary>
        public void Update(Thumbnail item, AtalaImage image)
        {
            item.Image = image;
            item.Picture = null;
            _view.Invalidate();
        }

        /// <summary>Drops the loaded images so that they load again.</summary>
        public void Reload()
        {
            foreach (Thumbnail t in this)
            {
                t.Image = null;
                t.Picture = null;
            }
            _view.Invalidate();
        }

        protected override void InsertItem(int index, Thumbnail item)
        {
            item.View = _view;
            base.InsertItem(index, item);
            if (item.Selected) _view.SelectedItems.AddSelected(item);
            _view.Invalidate();
        }

        protected override void SetItem(int index, Thumbnail item)
        {
            RemoveItem(index);
            InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            this[index].Selected = false;
            this[index].View = null;
            base.RemoveItem(index);
            _view.Invalidate();
        }

        protected override void ClearItems()
        {
            foreach (Thumbnail t in ToArray())
            {
                t.Selected = false;
                t.View = null;
            }
            base.ClearItems();
            _view.Invalidate();
        }
    }

    /// <summary>The selected thumbnails in the order they were selected.</summary>
    public class SelectedThumbnailCollection : ReadOnlyCollection<Thumbnail>
    {
        internal SelectedThumbnailCollection() : base(new System.Collections.Generic.List<Thumbnail>()) { }
        internal void AddSelected(Thumbnail t) { Items.Add(t); }
        internal void RemoveSelected(Thumbnail t) { Items.Remove(t); }

        public void Clear()
        {
            foreach (Thumbnail t in Items.ToArray())
                t.Selected = false;
        }
    }

    public class ThumbnailEventArgs : EventArgs
    {
        public ThumbnailEventArgs(Thumbnail thumbnail) { Thumbnail = thumbnail; }
        public Thumbnail Thumbnail { get; private set; }
    }

    public class ThumbnailLoadEventArgs : EventArgs
    {
        public ThumbnailLoadEventArgs(string fileName) { FileName = fileName; }
        public string FileName { get; private set; }
        public bool Cancel { get; set; }
        public AtalaImage Image { get; set; }
    }

    public class ThumbnailDropEventArgs : EventArgs
    {
        public int InsertIndex { get; set; }
    }

    /// <summary>The data of thumbnails dragged out of a view.</summary>
    public class ThumbnailDragDropOperation
    {
        public ThumbnailDragDropOperation(ThumbnailView source, Thumbnail[] items)
        {
            Source = source;
            Items = items;
        }
        public ThumbnailView Source { get; private set; }
        public Thumbnail[] Items { get; private set; }
    }

    public partial class ThumbnailView : Control
    {
        private const int Gap = 8;
        private Thumbnail _focused;

        public ThumbnailView()
        {
            Items = new ThumbnailCollection(this);
            SelectedItems = new SelectedThumbnailCollection();
            ThumbnailSize = new Size(96, 96);
            DoubleBuffered = true;
        }

        public ThumbnailCollection Items { get; private set; }
        public SelectedThumbnailCollection SelectedItems { get; private set; }
        public Size ThumbnailSize { get; set; }
        public ThumbLoadMethod LoadMethod { get; set; }
        public bool Asynchronous { get; set; }
        public bool AutoDragDrop { get; set; }

        /// <summary>Indices of the selected thumbnails, in the order they were selected.</summary>
        public int[] SelectedIndices
        {
            get { return SelectedItems.Select(t => Items.IndexOf(t)).ToArray(); }
        }

        public Thumbnail FocusedItem
        {
            get { return _focused != null && _focused.View == this ? _focused : null; }
        }

        public event EventHandler SelectedIndexChanged;
        public event EventHandler<ThumbnailEventArgs> ThumbnailDoubleClicked;
        public event EventHandler<ThumbnailLoadEventArgs> BeforeThumbnailLoad;

        internal void OnSelectionChanged(Thumbnail item, bool selected)
        {
            if (selected) _focused = item;
            SelectedIndexChanged?.Invoke(this, EventArgs.Empty);
            Invalidate();
        }

        public void SelectAll()
        {
            foreach (Thumbnail t in Items) t.Selected = true;
        }

        public void ClearSelection()
        {
            SelectedItems.Clear();
        }

        public void ScrollTo(Thumbnail item)
        {
            _focused = item;
            Invalidate();
        }

        private int Columns
        {
            get { return Math.Max(1, Width / (ThumbnailSize.Width + Gap)); }
        }

        private Rectangle CellBounds(int index)
        {
            return new Rectangle((index % Columns) * (ThumbnailSize.Width + Gap) + Gap / 2,
                (index / Columns) * (ThumbnailSize.Height + Gap) + Gap / 2, ThumbnailSize.Width, ThumbnailSize.Height);
        }

        /// <summary>The thumbnail at a point of the control, or null.</summary>
        public Thumbnail GetItemAt(int x, int y)
        {
            for (int i = 0; i < Items.Count; i++)
                if (CellBounds(i).Contains(x, y)) return Items[i];
            return null;
        }

        /// <summary>Asks the handlers of BeforeThumbnailLoad for the image of a thumbnail.</summary>
        protected AtalaImage LoadThumbnail(string fileName)
        {
            var e = new ThumbnailLoadEventArgs(fileName);
            BeforeThumbnailLoad?.Invoke(this, e);
            return e.Cancel ? null : e.Image;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            Focus();
            Thumbnail hit = GetItemAt(e.X, e.Y);
            if (hit != null && e.Button == MouseButtons.Left)
            {
                if ((ModifierKeys & Keys.Control) == 0) ClearSelection();
                hit.Selected = (ModifierKeys & Keys.Control) == 0 || !hit.Selected;
            }
            base.OnMouseDown(e);
        }

        /// <summary>With AutoDragDrop, dragging the selection drops it elsewhere in the view (or in another view).</summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (AutoDragDrop && e.Button == MouseButtons.Left && SelectedItems.Count > 0 && GetItemAt(e.X, e.Y) != null)
                DoDragDrop(new ThumbnailDragDropOperation(this, SelectedItems.ToArray()), DragDropEffects.Move | DragDropEffects.Copy);
            base.OnMouseMove(e);
        }

        protected override void OnDragOver(DragEventArgs e)
        {
            if (AutoDragDrop && e.Data.GetDataPresent(typeof(ThumbnailDragDropOperation)))
                e.Effect = DragDropEffects.Move;
            base.OnDragOver(e);
        }

        /// <summary>Thumbnails dragged inside the view move before the one they are dropped on.</summary>
        protected override void OnDragDrop(DragEventArgs e)
        {
            var op = AutoDragDrop ? e.Data.GetData(typeof(ThumbnailDragDropOperation)) as ThumbnailDragDropOperation : null;
            if (op != null && op.Source == this)
            {
                Point p = PointToClient(new Point(e.X, e.Y));
                Thumbnail target = GetItemAt(p.X, p.Y);
                foreach (Thumbnail t in op.Items) Items.Remove(t);
                int at = target != null && Items.Contains(target) ? Items.IndexOf(target) : Items.Count;
                foreach (Thumbnail t in op.Items) { Items.Insert(at++, t); t.Selected = true; }
            }
            base.OnDragDrop(e);
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            Thumbnail hit = GetItemAt(e.X, e.Y);
            if (hit != null)
                ThumbnailDoubleClicked?.Invoke(this, new ThumbnailEventArgs(hit));
            base.OnMouseDoubleClick(e);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(BackColor);
            for (int i = 0; i < Items.Count; i++)
            {
                Rectangle r = CellBounds(i);
                if (Items[i].Selected) e.Graphics.FillRectangle(SystemBrushes.Highlight, r);
                var box = new Size(r.Width - 4, r.Height - Font.Height - 4);
                Bitmap b = Picture(Items[i], box);
                if (b != null) e.Graphics.DrawImage(b, r.X + 2 + (box.Width - b.Width) / 2, r.Y + 2 + (box.Height - b.Height) / 2, b.Width, b.Height);
                e.Graphics.DrawRectangle(Pens.Gray, r);
                TextRenderer.DrawText(e.Graphics, Items[i].Text, Font, r, ForeColor,
                    TextFormatFlags.Bottom | TextFormatFlags.HorizontalCenter);
            }
            base.OnPaint(e);
        }

        /// <summary>The item's page image scaled into the box, made once; null when the page can't be read.</summary>
        private static Bitmap Picture(Thumbnail t, Size box)
        {
            if (t.Picture != null || box.Width < 1 || box.Height < 1) return t.Picture;
            AtalaImage img = null;
            try
            {
                img = t.Image ?? new AtalaImage(t.FilePath, t.FrameIndex);
                double k = Math.Min((double)box.Width / img.Width, (double)box.Height / img.Height);
                t.Picture = new Bitmap(Math.Max(1, (int)(img.Width * k)), Math.Max(1, (int)(img.Height * k)));
                using (Bitmap full = img.ToBitmap())
                using (Graphics g = Graphics.FromImage(t.Picture)) g.DrawImage(full, 0, 0, t.Picture.Width, t.Picture.Height);
            }
            catch (Exception) { }
            finally { if (img != null && img != t.Image) img.Dispose(); }
            return t.Picture;
        }
    }

    /// <summary>Lists the files of ImageFolder that match ExtensionFilter ("*.png;*.tif").</summary>
    public class FolderThumbnailView : ThumbnailView
    {
        private string _folder = string.Empty;

        public string ExtensionFilter { get; set; } = "*.*";

        public string ImageFolder
        {
            get { return _folder; }
            set
            {
                Items.Clear();
                _folder = value ?? string.Empty;
                if (!Directory.Exists(_folder)) return;
                foreach (string file in ExtensionFilter.Split(';')
                    .SelectMany(p => Directory.GetFiles(_folder, p.Trim()))
                    .Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
                {
                    var t = new Thumbnail(file, 0, Path.GetFileName(file), file);
                    t.Image = LoadThumbnail(file);
                    Items.Add(t);
                }
            }
        }
    }
}

namespace Atalasoft.Imaging
{
    public static class AtalaImageClipboard
    {
        /// <summary>Puts a copy of the image on the clipboard.</summary>
        public static void CopyToClipboard(this AtalaImage image, IntPtr owner)
        {
            using (Bitmap b = image.ToBitmap())
                Clipboard.SetImage(b);
        }
    }
}
