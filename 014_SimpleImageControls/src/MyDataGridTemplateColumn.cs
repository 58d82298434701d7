/*
 * Makes each cell's template receive its own field's value instead of the whole row, by binding
 * the generated presenter's content to the column named at construction.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Simple.ImageControls
{
    public class MyDataGridTemplateColumn : DataGridTemplateColumn
    {
        public MyDataGridTemplateColumn(string column)
        {
            this.ColumnName = column;
        }

        public string ColumnName { get; private set; }

        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            ContentPresenter presenter = (ContentPresenter)base.GenerateElement(cell, dataItem);

            BindingOperations.SetBinding(presenter, ContentPresenter.ContentProperty, new Binding(ColumnName));
            return presenter;
        }
    }
}
