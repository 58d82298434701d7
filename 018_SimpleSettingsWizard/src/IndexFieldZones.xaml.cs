/*
 * User control for the zones step. After loading its XAML, it fills the Instructions text block
 * with fixed guidance on when zones apply to a field.
 */
using System.Windows;
using System.Windows.Controls;
using System.CodeDom.Compiler;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for IndexFieldZones.xaml
    /// </summary>
    public partial class IndexFieldZones : UserControl
    {
        public IndexFieldZones()
        {
            this.InitializeComponent();
            this.Instructions.Text = $"Use zones to define the search area for OCR, Barcode and OMR fields, or to enable automatic zooming for manual entry fields.";
        }
    }
}
