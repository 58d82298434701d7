// Stand-in for the Xceed AvalonDock docking library (not served): the layout elements the XAML
// names, shown without docking (the anchorable panes stacked in a column on the left, the
// documents filling the rest), and a layout file that records which panes are hidden or
// auto-hidden, by ContentId.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Xml.Linq;
using Xceed.Wpf.AvalonDock.Layout;

namespace Xceed.Wpf.AvalonDock
{
    public class DocumentClosingEventArgs : CancelEventArgs
    {
        public DocumentClosingEventArgs(LayoutDocument document) { Document = document; }
        public LayoutDocument Document { get; private set; }
    }

    [ContentProperty("Layout")]
    public class DockingManager : ContentControl
    {
        private LayoutRoot _layout;

        public event EventHandler<DocumentClosingEventArgs> DocumentClosing;

        public LayoutRoot Layout
        {
            get { return _layout; }
            set
            {
                _layout = value;
                _layout.Manager = this;
                Arrange();
            }
        }

        /// <summary>Closes a document unless a DocumentClosing handler cancels.</summary>
        public bool CloseDocument(LayoutDocument document)
        {
            var e = new DocumentClosingEventArgs(document);
            DocumentClosing?.Invoke(this, e);
            if (e.Cancel) return false;
            // A closed document is only marked hidden and stays in the layout, so setting IsHidden
            // back to false shows it again; in AvalonDock, closing removes the document from its
            // pane.
            document.IsHidden = true;
            return true;
        }

        /// <summary>Rebuilds the plain layout from the visible contents.</summary>
        internal void Arrange()
        {
            var all = _layout.Descendants().OfType<LayoutContent>().ToList();
            foreach (var c in all)
                if (c.Content is FrameworkElement fe && fe.Parent is Panel p)
                    p.Children.Remove(fe);
            var side = new System.Windows.Controls.Primitives.UniformGrid { Columns = 1 };
            var docs = new Grid();
            foreach (var c in all.Where(c => c.Content is UIElement && !c.IsHidden && !c.IsAutoHidden))
                (c is LayoutDocument ? (Panel)docs : side).Children.Add((UIElement)c.Content);
            var grid = new Grid();
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(3, GridUnitType.Star) });
            Grid.SetColumn(docs, 1);
            grid.Children.Add(side);
            grid.Children.Add(docs);
            Content = grid;
        }
    }
}

namespace Xceed.Wpf.AvalonDock.Layout
{
    public abstract class LayoutElement
    {
        internal virtual IEnumerable<LayoutElement> Parts() { yield break; }

        internal IEnumerable<LayoutElement> Descendants()
        {
            foreach (var c in Parts())
            {
                yield return c;
                foreach (var d in c.Descendants()) yield return d;
            }
        }
    }

    [ContentProperty("Children")]
    public abstract class LayoutGroup : LayoutElement
    {
        public List<LayoutElement> Children { get; } = new List<LayoutElement>();
        public Orientation Orientation { get; set; }
        internal override IEnumerable<LayoutElement> Parts() { return Children; }
    }

    public class LayoutPanel : LayoutGroup { }
    public class LayoutAnchorablePaneGroup : LayoutGroup { }
    public class LayoutAnchorablePane : LayoutGroup { }
    public class LayoutDocumentPane : LayoutGroup { }

    [ContentProperty("Content")]
    public abstract class LayoutContent : LayoutElement
    {
        private bool _hidden, _autoHidden;
        internal LayoutRoot Root;

        public object Content { get; set; }
        public string ContentId { get; set; }
        public string Title { get; set; }

        public bool IsHidden
        {
            get { return _hidden; }
            set { _hidden = value; Root?.Manager?.Arrange(); }
        }

        public bool IsAutoHidden
        {
            get { return _autoHidden; }
            set { _autoHidden = value; Root?.Manager?.Arrange(); }
        }

        public bool IsVisible { get { return !_hidden; } }
    }

    public class LayoutAnchorable : LayoutContent { }
    public class LayoutDocument : LayoutContent { }

    [ContentProperty("RootPanel")]
    public class LayoutRoot : LayoutElement, INotifyPropertyChanged
    {
        private DockingManager _manager;
        private LayoutContent _active;

        public LayoutPanel RootPanel { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        internal DockingManager Manager
        {
            get { return _manager; }
            set
            {
                _manager = value;
                // Contents added to the layout after it is given to a manager get no Root here, so
                // changing their flags does not rebuild the view, unlike AvalonDock, which follows
                // later changes to the layout.
                foreach (var c in Descendants().OfType<LayoutContent>()) c.Root = this;
            }
        }

        public LayoutContent ActiveContent
        {
            get { return _active; }
            set
            {
                _active = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ActiveContent"));
            }
        }

        internal override IEnumerable<LayoutElement> Parts()
        {
            if (RootPanel != null) yield return RootPanel;
        }
    }
}

namespace Xceed.Wpf.AvalonDock.Layout.Serialization
{
    /// <summary>Writes and reads the hidden and auto-hidden state of each content by ContentId.</summary>
    public class XmlLayoutSerializer
    {
        private readonly DockingManager _manager;

        public XmlLayoutSerializer(DockingManager manager) { _manager = manager; }

        private IEnumerable<LayoutContent> Contents()
        {
            return _manager.Layout.Descendants().OfType<LayoutContent>().Where(c => !string.IsNullOrEmpty(c.ContentId));
        }

        public void Serialize(TextWriter writer)
        {
            new XElement("LayoutRoot", Contents().Select(c => new XElement(c.GetType().Name,
                new XAttribute("ContentId", c.ContentId), new XAttribute("IsHidden", c.IsHidden),
                new XAttribute("IsAutoHidden", c.IsAutoHidden)))).Save(writer);
        }

        public void Deserialize(TextReader reader)
        {
            // Only the two flags of contents already in the layout are changed here, and contents
            // missing from the file keep their state, whereas AvalonDock builds a new layout from
            // the file and gives it to the manager.
            var saved = XElement.Load(reader).Elements().ToDictionary(e => (string)e.Attribute("ContentId"));
            foreach (var c in Contents())
                if (saved.TryGetValue(c.ContentId, out XElement e))
                {
                    c.IsHidden = (bool)e.Attribute("IsHidden");
                    c.IsAutoHidden = (bool)e.Attribute("IsAutoHidden");
                }
        }
    }
}
