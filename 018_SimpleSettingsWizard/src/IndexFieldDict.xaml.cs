/*
 * User control for the dictionary-matching wizard step. After loading its XAML, it fills the
 * Instructions text block with a fixed explanation of dictionary matching.
 */
using System.CodeDom.Compiler;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for IndexFieldDict.xaml
    /// </summary>
    public partial class IndexFieldDict : UserControl
    {
        public IndexFieldDict()
        {
            this.InitializeComponent();
            SetInstructions();
        }
        private void SetInstructions()
        {
            Instructions.Text = $"Use Dictionary Matching to search text for a list of possible matching values. List can be a text file or database field.";
        }
    }
}
