/*
 * Shows status values bound to the shared data object, which SetDataObject installs as the
 * DataContext.
 */
using System.Windows;
using System.Windows.Controls;
using Simple.ImageControls.FileModel;

namespace Simple.ImageControls
{
    /// <summary>
    /// Interaction logic for StatusPanel.xaml
    /// </summary>
    public partial class StatusPanel : UserControl
    {
        BrowserData bd;
    
        public StatusPanel()
        {
            InitializeComponent();
        }

        public void SetDataObject(BrowserData fm)
        {
            bd = fm;
            this.DataContext = bd;
            // Assigns the current zoom back through its own setter, so whatever that setter does
            // on assignment runs now that the panel is bound.
            bd.PageZoom = bd.PageZoom;
        }
    }
}
