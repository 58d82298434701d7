/*
 * Keeps the field-type combo box, wiz, in step with the IsSelected flags of its
 * RouteOptionViewModel<FieldType> items. The selection indexes are static, so every instance of
 * the page shares them. A pick flags the new item and clears the previously chosen one. On load,
 * the combo moves to the item that is already flagged.
 */
using System.CodeDom.Compiler;
using System.Text;
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for IndexFieldPage1.xaml
    /// </summary>
    public partial class IndexFieldPage1 : UserControl
    {
        public IndexFieldPage1()
        {
            InitializeComponent();
            // Each new page resets the shared indexes to -1, meaning nothing chosen yet.
            _SelectedIndex = -1;
            _DeSelectedIndex = -1;

            Simple.FileFunctions.Reg32.GetOEMName("JalnoNix");

            StringBuilder sb = new StringBuilder();
            sb.AppendLine("Select the input type for this field. Type determines recognition method and accepted user input.");
            Instructions.Text = sb.ToString();
            if (IsFieldLoaded) wiz.SelectedIndex = SelectedIndex;
            else wiz.SelectedIndex = -1;
            IsFieldLoaded = true;
        }



        /// <summary>
        /// The old value moves into DeSelectedIndex only when the index really changes, so
        /// re-setting the same index keeps the earlier history.
        /// </summary>
        public static int SelectedIndex { get { return _SelectedIndex; } set { if (value != _SelectedIndex) { DeSelectedIndex = _SelectedIndex; _SelectedIndex = value; } } }
        static int _SelectedIndex = -1;
        static int _DeSelectedIndex = -1;

        static int DeSelectedIndex { get { return _DeSelectedIndex; } set { _DeSelectedIndex = value; } }

        static bool IsFieldLoaded { get; set; }

        private void ComboBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            var combo = sender as ComboBox;
            // A null SelectedItem, for example after the selection is cleared, is ignored and both
            // indexes keep their values.
            if (combo.SelectedItem == null) return;
            SelectedIndex = combo.SelectedIndex;
            (combo.SelectedItem as ControlLibrary.Wizard.Models.RouteOptionViewModel<FieldType>).IsSelected = true;
            // Re-picking the same item, or a first pick while DeSelectedIndex is still -1, leaves
            // nothing to clear.
            if (SelectedIndex == DeSelectedIndex) return;
            if(DeSelectedIndex < 0) return;
            if (combo.Items.Count > 1)
            {
                // Bounds check on the old index: with 13 items, DeSelectedIndex 12 is cleared and
                // 13 is skipped.
                if (combo.Items.Count - 1 >= DeSelectedIndex)
                {
                    ((combo.Items[DeSelectedIndex])
                        as ControlLibrary.Wizard.Models.RouteOptionViewModel<FieldType>).IsSelected = false;
                }
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            int x = 0;
            foreach (var item in wiz.Items)
            {
                // The loop does not stop at the first match, so when several items are flagged the
                // combo ends on the last one.
                if((item as ControlLibrary.Wizard.Models.RouteOptionViewModel<FieldType>).IsSelected)
                    wiz.SelectedIndex = x;
                x++;
            }
        }
    }
}
