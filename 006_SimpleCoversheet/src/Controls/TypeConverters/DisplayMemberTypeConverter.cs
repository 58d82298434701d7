using System;
using System.ComponentModel;

namespace SimpleCoversheet.Controls.TypeConverters
{
	/// <summary>
	/// Offers the columns of the control's <see cref="CBindingSource"/> as the values of
	/// <see cref="CCustomizedUserControl.DisplayMember"/>.
	/// </summary>
	public class DisplayMemberTypeConverter : StringConverter
	{
		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			return new StandardValuesCollection(GetColumns(context));
		}

		/// <summary>
		/// The columns of the edited control's binding source; none without one.
		/// </summary>
		internal static string[] GetColumns(ITypeDescriptorContext context)
		{
			CCustomizedUserControl control = (context != null) ? context.Instance as CCustomizedUserControl : null;
			CBindingSource bindingSource = (control != null) ? control.DataSource as CBindingSource : null;
			if (bindingSource == null || bindingSource.DataSourceColumns == null)
			{
				return new string[0];
			}
			return bindingSource.DataSourceColumns;
		}
	}
}
