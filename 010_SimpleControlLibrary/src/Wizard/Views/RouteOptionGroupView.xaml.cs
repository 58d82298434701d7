using System.Windows.Controls;

namespace Simple.ControlLibrary.Wizard.Views
{
    /// <summary>
    /// Shows a RouteOptionGroupViewModel: its name and one radio button for each option.
    /// </summary>
    public partial class RouteOptionGroupView : UserControl
    {
        public RouteOptionGroupView()
        {
            InitializeComponent();
        }
    }
}
