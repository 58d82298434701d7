/*
 * Covers two helpers that run without WPF objects: BindableString turns a pipe-separated lookup
 * result into a DataTable, and a Notify extension raises PropertyChanged with a name taken from a
 * property expression.
 */
using System;
using System.ComponentModel;
using System.Data;
using Simple.ImageControls;
using Xunit;

namespace Simple.ImageControls.Tests
{
    // The parts of the autofill dialog and the zone editor that run without WPF objects.
    public class AutofillTableTests
    {
        [Fact]
        public void LookupResultBecomesTableWithFirstColumnChoices()
        {
            // The first line gives the column names and each later line one row, so the trailing
            // newline adds no row. Cells in the first column are BindableString, carrying the
            // column's distinct values in order of first appearance: Acme and Beta.
            DataTable table = BindableString.ConvertToBindingDataTable("Client|Matter\nAcme|100\nAcme|200\nBeta|300\n", true);

            Assert.Equal(new[] { "Client", "Matter" }, new[] { table.Columns[0].ColumnName, table.Columns[1].ColumnName });
            Assert.Equal(3, table.Rows.Count);
            Assert.Equal("200", table.Rows[1][1].ToString());
            Assert.Equal(new[] { "Acme", "Beta" }, ((BindableString)table.Rows[0][0]).ValueList);
        }

        [Fact]
        public void RowWithMoreFieldsThanColumnsIsRefused()
        {
            // Three fields under two columns fail with an ArgumentException or a subtype of it.
            Assert.ThrowsAny<ArgumentException>(() => BindableString.ConvertToBindingDataTable("Client|Matter\nAcme|100|x\n"));
        }

        /// <summary>
        /// X returns an int, so the expression passed to Notify names a value-type property.
        /// </summary>
        class Zone : INotifyPropertyChanged
        {
            public event PropertyChangedEventHandler PropertyChanged;
            public int X { get { return 5; } }
            public void Changed() { PropertyChanged.Notify(() => X); }
        }

        [Fact]
        public void NotifyNamesAValueTypeProperty()
        {
            var zone = new Zone();
            object sender = null;
            string name = null;
            zone.PropertyChanged += (s, e) => { sender = s; name = e.PropertyName; };

            zone.Changed();

            // The event's sender is the zone itself, and the name is the one taken from the
            // expression.
            Assert.Same(zone, sender);
            Assert.Equal("X", name);
        }
    }
}
