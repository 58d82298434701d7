/*
 * Wraps a ribbon control, exposing dependency properties for its quick access row, minimized and
 * collapsed state, and menu and layout visibility, plus events for the layout and activation menu
 * items. Handlers for those events must be attached before SetDataObject runs: it copies each
 * event's current handlers onto the matching menu item's Click and registers this control as the
 * data object's menu. On load, the ribbon's quick access row is hidden when requested, and
 * favorites are loaded if a data object is already set.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Controls.Ribbon;
using Simple.ImageControls.FileModel;

namespace Simple.ImageControls
{
    /// <summary>
    /// Interaction logic for RibbonMenu.xaml
    /// </summary>
    public partial class RibbonMenu : UserControl
    {
        BrowserData bd;

        public static DependencyProperty HideQuickAccessProperty = DependencyPropertyStatics.Register<bool>(
            "HideQuickAccess", typeof(RibbonMenu));

        public static DependencyProperty MinimizeRibbonProperty = DependencyPropertyStatics.Register<bool>(
            "MinimizeRibbon", typeof(RibbonMenu));

        public static DependencyProperty CollapseRibbonProperty = DependencyPropertyStatics.Register<bool>(
            "CollapseRibbon", typeof(RibbonMenu));

        public static DependencyProperty MenuVisibilityProperty = DependencyPropertyStatics.Register<System.Windows.Visibility>(
            "MenuVisibility", typeof(RibbonMenu));

        public static DependencyProperty LayoutVisibilityProperty = DependencyPropertyStatics.Register<System.Windows.Visibility>(
            "LayoutVisibility", typeof(RibbonMenu));

        /// <summary>
        /// Public handle to the named Ribbon element, assigned once InitializeComponent has created
        /// it.
        /// </summary>
        public Ribbon MenuRibbon;

        bool _EnableAllFeatures = true;

        public event System.EventHandler<RoutedEventArgs> OpenLayout;
        public event System.EventHandler<RoutedEventArgs> SaveLayout;
        public event System.EventHandler<RoutedEventArgs> ShowActivation;
        public event System.EventHandler<RoutedEventArgs> DefaultLayout;

       

        public RibbonMenu()
        {
            InitializeComponent();
            MenuRibbon = Ribbon;
            

        }

        public void SetDataObject(BrowserData fm)
        {
            bd = fm;
            bd.Menu = this;

            if (OpenLayout != null)
                menuOpen.Click += OpenLayout.Invoke; ;

            if (SaveLayout != null)
                menuSave.Click += SaveLayout.Invoke;

            if (DefaultLayout != null)
               menuDefault.Click +=DefaultLayout.Invoke;

            if (ShowActivation != null)
              menuActivate.Click += ShowActivation.Invoke;
           
        }
        public bool HideQuickAccess
        {
            get { return (bool)GetValue(HideQuickAccessProperty); }
            set { SetValue(HideQuickAccessProperty, value); }
        }

        public bool MinimizeRibbon
        {
            get { return (bool)GetValue(MinimizeRibbonProperty); }
            set
            {
                SetValue(MinimizeRibbonProperty, value);
            }
        }

        public bool CollapseRibbon
        {
            get { return (bool)GetValue(CollapseRibbonProperty); }
            set
            {
                SetValue(CollapseRibbonProperty, value);
            }
        }

        public System.Windows.Visibility MenuVisibility
        {
            get { return (System.Windows.Visibility)GetValue(MenuVisibilityProperty); }
            set
            {
                SetValue(MenuVisibilityProperty, value);
            }
        }

        public System.Windows.Visibility LayoutVisibility
        {
            get { return (System.Windows.Visibility)GetValue(LayoutVisibilityProperty); }
            set
            {
                SetValue(LayoutVisibilityProperty, value);
            }
        }

        /// <summary>
        /// The getter returns the stored flag. The setter also enables or disables the colour, save
        /// and annotation groups, which keep whatever state the XAML gives them until this is first
        /// assigned.
        /// </summary>
        public bool EnableAllFeatures
        {
            get { return _EnableAllFeatures; }
            set {
                _EnableAllFeatures = value;
                this.rgAnnoColor.IsEnabled = _EnableAllFeatures;
                this.rgAnnoSave.IsEnabled = _EnableAllFeatures;
                this.rgAnnotation.IsEnabled = _EnableAllFeatures;
            }
        }


        private void EmptyEvent(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Runs after the ribbon's template is applied, so its first visual child is the template
        /// root; when that root is not a Grid, nothing is hidden.
        /// </summary>
        private void Ribbon_Loaded(object sender, RoutedEventArgs e)
        {
            if (HideQuickAccess)
            {
                var templateRoot = VisualTreeHelper.GetChild((DependencyObject)sender, 0) as Grid;
                if (templateRoot != null)
                {
                    //Find the the Row which contains the quick access toolbar and set its height to 0
                    templateRoot.RowDefinitions[0].Height = new GridLength(0);
                }
            }
        }

        /// <summary>
        /// Favorites load only if SetDataObject ran before the control loaded; a later call to
        /// SetDataObject does not load them.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (bd != null)
            {
                bd.LoadFavorites();
            }
        }
    }
}
