using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace SimpleCoversheet.Controls.TypeConverters
{
	/// <summary>
	/// <para>Represents the Editor class for the System.Drawing.Color type.</para>
	/// </summary>
	public class ColorUITypeEditor : UITypeEditor
	{
		/// <summary>
		/// <para>Edits the specified object's value using the editor style indicated by the GetEditStyle method. </para>
		/// <listheader>
		///  <description> 
		/// It allows you to select the color from the dialog window.
		/// </description>
		/// </listheader>
		/// </summary>
		public override object EditValue(ITypeDescriptorContext context,
						 IServiceProvider provider, object value)
		{
			IWindowsFormsEditorService edSvc =
				(IWindowsFormsEditorService)provider.GetService(
				typeof(IWindowsFormsEditorService));
			if (edSvc == null)
			{
				return null; // can't edit this type of object
			}
			// show the dialog to select the color and return it
		   ColorDialog dialog = new ColorDialog();
		   dialog.FullOpen = true;
		   // A null value starts the dialog at Color.Empty. Any other value must be a Color, or
		   // the cast throws.
		   if (value == null)
		   {
		          dialog.Color = Color.Empty;
		   }
		   else
		   {
		             dialog.Color = (Color)value;
		   }
		   // On Cancel the incoming value is returned unchanged, so the property keeps its value.
		   if (dialog.ShowDialog() == DialogResult.OK)
		   {
		          value = dialog.Color;
		   }
		   return value;
		}

		/// <summary>
		/// <para> Sets the editor style. </para>
		/// </summary>
		/// <param name="context">A<see cref="ITypeDescriptorContext"/> that can be used to gain additional context information.</param>
		/// <returns>A <see cref="UITypeEditorEditStyle"/> value that indicates the style of editor used by 
		/// the <see cref="EditValue"/> method.</returns>
		/// <remarks>By default, this method returns <see cref="UITypeEditorEditStyle.Modal"/>,
		/// which indicates <see cref="EditValue"/> displays an editor for a value. </remarks>
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			// Modal makes the property grid show a button that opens EditValue's dialog.
			return UITypeEditorEditStyle.Modal;
		}

		/// <summary>
		/// <para>Indicates whether the specified context supports painting a representation of an object's value within the specified context.</para>
		/// </summary>
		/// <param name="context">A <see cref="ITypeDescriptorContext"/> that can be used to gain additional context information.</param>
		/// <returns>True if <see cref="PaintValue(PaintValueEventArgs)"/> is implemented; otherwise, false</returns>
		public override bool GetPaintValueSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		/// <summary>
		/// <para>Paints a representation of the value of an <see cref="System.Drawing.Color"/>.</para>
		/// </summary>
		/// <param name="e">A <see cref="PaintValueEventArgs"/> that indicates what to paint and where to paint it.</param>
		public override void PaintValue(PaintValueEventArgs e)
		{
			// Fills the whole swatch rectangle with the color. A null value leaves it blank. Any
			// non-Color value would make the cast throw.
			if (e.Value != null)
			{
				Color color = (Color)e.Value;
				e.Graphics.FillRectangle(new SolidBrush(color), e.Bounds);
			}
		}

	}
}
