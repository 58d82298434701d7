/*
 * Hosts a zone-drawing window that is its own binding source. It passes an image path and a
 * resolution to the zoner control and exposes the zone rectangle and page number as notifying
 * properties. The constructor keeps the starting rectangle in _x, _y, _w, _h and copies it into
 * the Zone properties. On closing, the Zone properties are reset to that starting rectangle unless
 * zoner reports SaveZoneValues, so a caller reading them afterwards sees either the kept edit or
 * the original values.
 */
using System.ComponentModel;
using System.Windows;
using System.Linq.Expressions;
using System.CodeDom.Compiler;
using Simple.Settings.Import;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for DrawFieldZone.xaml
    /// </summary>
    public partial class DrawFieldZone : Window, INotifyPropertyChanged
    {
        private string _ImageFile = string.Empty;
        /// <summary>
        /// Starting rectangle, left unchanged after construction so Window_Closing can restore it.
        /// </summary>
        private int _x, _y, _w, _h;
        private int _ZoneX, _ZoneY, _ZoneW, _ZoneH;
        private int _PageNumber;

        public event PropertyChangedEventHandler PropertyChanged;

        public DrawFieldZone(int initX = 0, int initY = 0, int initW = 0, int initH = 0, int resolution = 300)
        {
            this.InitializeComponent();
            // The window is its own DataContext, so XAML bindings resolve against ZoneX, ImageFile
            // and the other properties declared here.
            this.DataContext = this;
            _x = initX;
            _y = initY;
            _w = initW;
            _h = initH;
            // Assigning through the properties rather than the fields also sends change
            // notifications through Notify.
            this.ZoneX = _x;
            this.ZoneY = _y;
            this.ZoneW = _w;
            this.ZoneH = _h;
            // This comes after InitializeComponent, because that call creates the named zoner
            // element.
            zoner.Resolution = resolution;
        }
        public string ImageFile
        {
            get { return _ImageFile; }
            set
            {
                this._ImageFile = value;
                this.PropertyChanged.Notify(() => this.ImageFile);
                // The path is handed to zoner directly on every set, after the notification.
                zoner.Image = this._ImageFile;
            }
        }
        public int ZoneX
        {
            get { return this._ZoneX; }
            set { this._ZoneX = value; this.PropertyChanged.Notify(() => this.ZoneX); }
        }
        public int ZoneY
        {
            get { return this._ZoneY; }
            set { this._ZoneY = value; this.PropertyChanged.Notify(() => this.ZoneY); }
        }
        public int ZoneW
        {
            get { return this._ZoneW; }
            set { this._ZoneW = value; this.PropertyChanged.Notify(() => this.ZoneW); }
        }
        public int ZoneH
        {
            get { return this._ZoneH; }
            set { this._ZoneH = value; this.PropertyChanged.Notify(() => this.ZoneH); }
        }
        public int PageNumber
        {
            get { return this._PageNumber; }
            set { this._PageNumber = value; this.PropertyChanged.Notify(() => this.PageNumber); }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!this.zoner.SaveZoneValues)
                { this.ZoneX = this._x; this.ZoneY = this._y; this.ZoneW = _w; this.ZoneH = _h;  }
        }
    }
    
}
