/*
 * Shows the columns that DisplayMemberTypeConverter.GetColumns returns as a borderless list in the
 * property grid's drop-down. Clicking an item closes the list, and the selected item becomes the
 * new value.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace SimpleCoversheet.Controls.TypeConverters
{
	/// <summary>
	/// Drop-down list of the binding source's columns for
	/// <see cref="CCustomizedUserControl.DisplayMember"/> in the property grid.
	/// </summary>
	public class DisplayMemberUITypeEditor : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.DropDown;
		}

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			IWindowsFormsEditorService svcEditor = (provider != null) ?
				provider.GetService(typeof(IWindowsFormsEditorService)) as IWindowsFormsEditorService : null;
			if (svcEditor == null)
			{
				// Without the editor service there is no drop-down to show, so the value stays as
				// it was.
				return value;
			}

			ListBox lbColumns = new ListBox();
			lbColumns.BorderStyle = BorderStyle.None;
			lbColumns.Items.AddRange(DisplayMemberTypeConverter.GetColumns(context));
			// The current value is preselected; a value that is not among the columns leaves
			// nothing selected.
			lbColumns.SelectedItem = value;
			lbColumns.Click += delegate { svcEditor.CloseDropDown(); };
			// This call returns only after the drop-down closes.
			svcEditor.DropDownControl(lbColumns);

			// Closing the list with nothing selected keeps the old value.
			return (lbColumns.SelectedItem != null) ? lbColumns.SelectedItem : value;
		}
	}
}
