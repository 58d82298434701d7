/*
 * Code-behind for a user control that loads its XAML layout in the constructor and exposes a
 * settable _OptionSelected flag to other code.
 */
using Simple.ControlLibrary.Wizard.Models;
using System.Windows;
using System.Windows.Controls;

namespace Simple.ControlLibrary.Wizard.Views
{
    public partial class RouteOptionGroupView2 : UserControl
    {
        public RouteOptionGroupView2()
        {
            InitializeComponent();
        }

        public bool _OptionSelected { get; set; }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }
    }
}
