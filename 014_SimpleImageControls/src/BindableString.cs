/*
 * Wraps a string together with an optional list of allowed choices, and turns pipe-delimited text
 * into a DataTable whose cells are these wrappers. The implicit conversions and ToString let cells
 * be compared and assigned as plain strings, while ValueList supplies a bound combo's items.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;

namespace Simple.ImageControls
{
    [DebuggerDisplay("{Value}"), DefaultProperty("{Value}")]
    public class BindableString : INotifyPropertyChanged
    {
        public string Value
        {
            get { return _value; }
            set { _value = value; }
        }
        string _value = string.Empty;

        public BindableString(string val)
        {
            this.Value = val;
        }

        public ObservableCollection<string> ValueList { get; set; }

        public static implicit operator string(BindableString d)
        {
            return d.Value;
        }

        public static implicit operator BindableString(string d)
        {
            return new BindableString(d);
        }

        public override string ToString()
        {
            return this.Value;
        }

        /// <summary>
        /// The first line gives the column names and each later line becomes a row split on the
        /// delimiter. With PopulateList only column 0 gets a list, the distinct first-column
        /// values, stored on the first data row's cell, which must then exist. Example:
        /// "Make|Model", "A|x", "B|y", "A|z" give the list A, B.
        /// </summary>
        public static DataTable ConvertToBindingDataTable(string input, bool PopulateList = false, char Delimiter = '|')
        {
            var datatable = new DataTable();

            using (var reader = new StringReader(input))
            {
                var columns = BindableStringArray(reader.ReadLine(), Delimiter); ;
                foreach (var item in columns)
                {
                    datatable.Columns.Add(item.Value, typeof(BindableString));
                }
                // Peek returns -1 at the end of the text, ending the loop.
                while (reader.Peek() > 0)
                {
                    datatable.Rows.Add(BindableStringArray(reader.ReadLine(), Delimiter));
                }
            }

            if (PopulateList)
            {
                for (int rCol = 0; rCol < 1; rCol++)
                {
                    ObservableCollection<string> colvalues = new ObservableCollection<string>();
                    foreach (DataRow drow in datatable.Rows)
                    {
                        if (!colvalues.Contains(drow[datatable.Columns[rCol]].ToString()))
                        {
                            colvalues.Add(drow[datatable.Columns[rCol]].ToString());
                        }
                    }
                    ((BindableString)datatable.Rows[0][datatable.Columns[rCol]]).ValueList = colvalues;
                }
            }

            return datatable;
        }

        public static BindableString[] BindableStringArray(string[] StringArray)
        {
            return System.Array.ConvertAll(StringArray, item => (BindableString)item);
        }

        public static BindableString[] BindableStringArray(string line, char delimiter)
        {
            // Empty fields between delimiters become empty-valued cells.
            return BindableStringArray(line.Split(delimiter));
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
