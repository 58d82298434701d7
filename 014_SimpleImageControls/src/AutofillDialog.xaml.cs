/*
 * Shows pipe-delimited records in a grid and lets the user either pick one row or, in cascade
 * mode, build one record by choosing a value per column from drop-down lists that narrow as
 * earlier columns are chosen. Setting ResultString parses the text into _ResultsTable; in cascade
 * mode a single-row _ValuesTable, whose cells carry each column's choice list, becomes the grid's
 * data. ComboBox_SelectionChanged and the Value1/Value2 setters feed FilterCombo, which rebuilds
 * one column's list from _ResultsTable. CascadeMode must be set before ResultString, and
 * SelectionMade gates both the OK button and closing the window, which also saves the window
 * placement.
 */
using Simple.ControlLibrary;
using Simple.ImageControls.Properties;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;

namespace Simple.ImageControls
{
    public partial class AutofillDialog : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Chooses between picking a whole row (false) and building a row column by column (true);
        /// read when ResultString is set and by the column, filter and validation code.
        /// </summary>
        public bool CascadeMode = false;
        private string _Value1 = string.Empty;
        private string _Value2 = string.Empty;
        private string _ResultString = string.Empty;
        private DataTable _ResultsTable = null;
        private DataTable _ValuesTable = null;
        /// <summary>
        /// True when the last FilterCombo pass found no non-empty value for its column, meaning the
        /// chain has ended there, so SelectionMade then accepts blank cells.
        /// </summary>
        private bool _LastFieldBlank = false;
        /// <summary>
        /// Set while the Value1/Value2 setters replace cells, so selection events raised by the
        /// rebound combos neither clear later columns nor refilter.
        /// </summary>
        private bool _disableFilter = false;

        public AutofillDialog()
        {
            InitializeComponent();
            // Upgrade copies settings saved by an earlier version of the app into the current one;
            // the flag is cleared and saved so this happens once.
            if (Properties.Settings.Default.UpgradeRequired)
            {
                Properties.Settings.Default.Upgrade();
                Properties.Settings.Default.UpgradeRequired = false;
                Properties.Settings.Default.Save();
            }

            // Restores the placement saved by Window_Closing.
            this.Left = Properties.Settings.Default.AutofillLeft;
            this.Top = Properties.Settings.Default.AutofillTop;
            this.Width = Properties.Settings.Default.AutofillWidth;
            this.Height = Properties.Settings.Default.AutofillHeight;
        }

        public string Value1
        {
            get
            {
                return _Value1;
            }

            set
            {
                _Value1 = value;
                // The table exists only in cascade mode; the first cell is replaced by a new
                // BindableString holding the value but keeping its choice list, and column 1's
                // list is then rebuilt to match.
                if (_ValuesTable != null)
                {
                    _disableFilter = true;
                    BindableString val = new BindableString(_Value1);
                    val.ValueList = (_ValuesTable.Rows[0][0] as BindableString).ValueList;
                    // Assigning a new object rather than editing the old one makes the DataRow
                    // report a change, so the bound combo refreshes.
                    _ValuesTable.Rows[0][0] = val;
                    FilterCombo(1);
                }
                PropertyChanged.Notify(() => Value1);
                // Cleared only after the notification, so selection events raised by the refresh
                // are still ignored.
                _disableFilter = false;
            }
        }

        public string Value2
        {
            get
            {
                return _Value2;
            }

            set
            {
                _Value2 = value;
                if (_ValuesTable != null)
                {
                    _disableFilter = true;
                    BindableString val = new BindableString(_Value2);
                    val.ValueList = (_ValuesTable.Rows[0][1] as BindableString).ValueList;
                    _ValuesTable.Rows[0][1] = val;

                    // An empty second value leaves column 2's list as it is.
                    if (!string.IsNullOrEmpty(_Value2))
                        FilterCombo(2);
                }
                PropertyChanged.Notify(() => Value2);
                _disableFilter = false;
            }
        }

        public string ResultString
        {
            get
            {
                return _ResultString;
            }

            set
            {
                _ResultString = value;
                if (!string.IsNullOrEmpty(_ResultString))
                {
                    // The second argument fills the first row's column-0 cell with the distinct
                    // first-column values, the only choice list the parser builds.
                    _ResultsTable = BindableString.ConvertToBindingDataTable(_ResultString, true);

                    // Outside cascade mode all rows are shown read-only and the user picks one by
                    // row index.
                    if (!CascadeMode)
                    {
                        ResultsGrid.DataContext = _ResultsTable;
                        this.DataContext = _ResultsTable;
                        ResultsGrid.IsReadOnly = true;
                        return;
                    }
                    ResultsGrid.IsReadOnly = false;
                    ResultsGrid.CanUserAddRows = false;
                    // Clone copies only the schema; ImportRow then adds a copy of the first data
                    // row to serve as the single editable row.
                    _ValuesTable = _ResultsTable.Clone();
                    _ValuesTable.ImportRow(_ResultsTable.Rows[0]);

                    // Each cell is blanked but keeps its list, so only column 0 starts with
                    // choices; later lists come from FilterCombo.
                    for (int rCol = 0; rCol < _ValuesTable.Columns.Count; rCol++)
                    {
                        BindableString val = new BindableString("");
                        val.ValueList = (_ValuesTable.Rows[0][rCol] as BindableString).ValueList;
                        _ValuesTable.Rows[0][rCol] = val;
                    }

                    ResultsGrid.DataContext = _ValuesTable;
                    this.DataContext = _ValuesTable;
                }
            }
        }

        /// <summary>
        /// Index of the highlighted grid row, -1 when none; used only outside cascade mode.
        /// </summary>
        public int SelectedItem
        {
            get
            {
                return ResultsGrid.SelectedIndex;
            }
        }

        /// <summary>
        /// Joins the cascade row's cells with "|"; outside cascade mode the table is null and the
        /// result is empty. A separator is added only after text has built up: cells A, "", C give
        /// "A||C", but "", B gives "B".
        /// </summary>
        public string GetSelection()
        {
            string outputrecord = string.Empty;
            if (_ValuesTable != null)
            {
                DataRow selectedrow = _ValuesTable.Rows[0];
                for (int rCol = 0; rCol < _ValuesTable.Columns.Count; rCol++)
                {
                    if (!string.IsNullOrEmpty(outputrecord))
                        outputrecord += "|";

                    outputrecord += selectedrow[rCol];
                }
            }
            return outputrecord;
        }
        public event PropertyChangedEventHandler PropertyChanged;

        public bool SelectionMade()
        {
            if (CascadeMode)
            {
                //Check there's no blank cell in the final row, which indicates that we didn't reach 
                //the bottom of the list

                for (int rCol = 0; rCol < _ValuesTable.Columns.Count; rCol++)
                    if (string.IsNullOrEmpty(_ValuesTable.Rows[0][rCol] as BindableString) && !_LastFieldBlank)
                    {
                        Dialogs.MsgBox("Please select a value from every column.", "");
                        return false;
                    }
            }
            else
            {
                // Outside cascade mode any highlighted row counts as a selection.
                if (this.SelectedItem < 0)
                {
                    Dialogs.MsgBox("Please select an item from the list.", "");
                    return false;
                }
            }

            return true;
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Hide rather than Close keeps the window and its tables alive, so the chosen values
            // can still be read afterwards.
            if (SelectionMade())
                this.Hide();
        }

        /// <summary>
        /// Closing is refused until SelectionMade passes, and the placement is saved only on an
        /// accepted close.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            //Is something selected?
            if (!SelectionMade())
            {
                e.Cancel = true;
                return;
            }
            else
            {
                Properties.Settings.Default.AutofillLeft = this.Left;
                Properties.Settings.Default.AutofillTop = this.Top;
                Properties.Settings.Default.AutofillWidth = this.Width;
                Properties.Settings.Default.AutofillHeight = this.Height;
                Properties.Settings.Default.Save();
            }

        }

        private void ResultsGrid_Loaded(object sender, RoutedEventArgs e)
        {
            foreach (DataGridColumn c in ResultsGrid.Columns)
            {
                // Each column gets 25 pixels beyond its auto-sized width as a floor, and the last
                // displayed column takes all remaining width.
                c.MinWidth = c.ActualWidth + 25;
                if (c.DisplayIndex == ResultsGrid.Columns.Count - 1)
                    c.Width = new DataGridLength(1, DataGridLengthUnitType.Star);
            }
            // Builds column 1's list from whatever column 0 holds once the grid exists; it returns
            // at once outside cascade mode.
            FilterCombo(1);
        }

        private void ResultsGrid_AutoGeneratingColumn(object sender, DataGridAutoGeneratingColumnEventArgs e)
        {
            MyDataGridTemplateColumn nCol = new MyDataGridTemplateColumn(e.PropertyName);
            if (CascadeMode)
                nCol.CellTemplate = (DataTemplate)this.Resources["ComboTemplate"];
            else
                nCol.CellTemplate = (DataTemplate)this.Resources["TextTemplate"];

            e.Column = nCol;
            e.Column.Header = e.PropertyName;

        }

        /// <summary>
        /// Display index of the column whose combo last changed.
        /// </summary>
        private int _lastCol = -1;

        /// <summary>
        /// Rebuilds the choice list of column col from _ResultsTable, matching rows against val,
        /// which defaults to the current value of column col-1; for col 0 it lists every distinct
        /// first-column value.
        /// </summary>
        private void FilterCombo(int col = -1, string val = "")
        {
            if (!CascadeMode)
                return;

            // Out-of-range columns, including the one after the last column, are ignored.
            if (col < 0 || col >= _ValuesTable.Columns.Count)
                return;

            // The constructor receives the old cell through its string conversion, so the current
            // value is kept while the list starts empty.
            BindableString destField = new BindableString(_ValuesTable.Rows[0][col] as BindableString);
            destField.ValueList = new ObservableCollection<string>();

            if (col > 0)
            {
                if (string.IsNullOrEmpty(val))
                    val = _ValuesTable.Rows[0][col - 1].ToString();

                // The chain is taken to end here until a qualifying non-empty value turns up.
                _LastFieldBlank = true;

                // A row qualifies when its previous column equals val, its first column equals
                // _Value1 and, if _Value2 is set, its second column equals _Value2. Example: rows
                // A|x|1, A|x|2, B|y|3 with _Value1 A and val x give column 2 the list 1, 2.
                foreach (DataRow fRow in _ResultsTable.Rows)
                    if (fRow[col - 1].ToString() == val)
                    {
                        if (fRow[0].ToString() == _Value1 && !destField.ValueList.Contains(fRow[col].ToString()))
                        {
                            if ((!string.IsNullOrEmpty(_Value2) && fRow[1].ToString() == _Value2) || string.IsNullOrEmpty(_Value2))
                            {
                                destField.ValueList.Add(fRow[col].ToString());
                                if (!string.IsNullOrEmpty(fRow[col].ToString()))
                                    _LastFieldBlank = false;
                            }
                        }
                    }
            }
            else
            {
                foreach (DataRow fRow in _ResultsTable.Rows)
                    if (!destField.ValueList.Contains(fRow[0].ToString()))
                        destField.ValueList.Add(fRow[0].ToString());
            }

            // Keeps the value used to filter column 2 as the second-column choice.
            if (col == 2)
                _Value2 = val;

            _ValuesTable.Rows[0][col] = destField;
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Events with no current column or no added item, or raised while a setter is
            // rebinding, are ignored.
            if (ResultsGrid.CurrentColumn == null || e.AddedItems.Count == 0 || _disableFilter)
                return;

            _lastCol = ResultsGrid.CurrentColumn.DisplayIndex;
            if (_lastCol >= 0)
            {
                // Every column after the edited one is reset to an empty cell with no list, so
                // earlier choices can't survive a change further up.
                for (int rCol = _lastCol + 1; rCol < _ValuesTable.Columns.Count; rCol++)
                    _ValuesTable.Rows[0][rCol] = new BindableString("");

                // A new first-column choice also drops the second-column choice that FilterCombo
                // matches on.
                if (_lastCol == 0)
                {
                    _Value1 = e.AddedItems[0].ToString();
                    _Value2 = string.Empty;
                }

                // The display index doubles as the table column index, so display order must match
                // table column order.
                FilterCombo(_lastCol + 1, e.AddedItems[0].ToString());
            }
        }
    }
}
