using System;
using System.ComponentModel;
using System.Drawing;

using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls.TypeConverters
{
	/// <summary>
	/// <para>Represents the converter class for  System.Drawing.Color type</para>
	/// </summary>
	public class ColorTypeConverter : ColorConverter
	{
		//Conversion strings separator
		const char Separator = ';';

		/// <summary>
		/// <para>Returns whether this converter can convert an object of the given type to the type of this converter, using the specified context.</para>
		/// </summary>
		/// <param name="context">An <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="sourceType">A <see cref="Type"/> that represents the type you want to convert a 	
		/// style from.</param>
		/// <returns>true if this converter can perform the conversion; otherwise, false.</returns>
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertFrom(context, sourceType);
		}

		/// <summary>
		/// <para>Converts the specified value object to the type of this converter, using the specified context and culture.</para>
		/// </summary>
		/// <param name="context">An <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="culture">A <see cref="CultureInfo"/>. If null is passed, the current culture is 
		/// assumed.</param>
		/// <param name="value">The System.Object to convert.</param>
		/// <returns>The newly created <see cref="System.Drawing.Color"/> object.</returns>
		public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
		{
			if (value is string)
			{
				try
				{
					// Expects at least three ';'-separated parts, each trimmed and parsed as a
					// byte 0–255. Any fourth part is ignored.
					string[] vs = (value as string).Split(Separator);
					byte r = System.Convert.ToByte(vs[0].Trim());
					byte g = System.Convert.ToByte(vs[1].Trim());
					byte b = System.Convert.ToByte(vs[2].Trim());

					// Alpha is always 255. A color saved as text and read back is therefore
					// opaque, whatever its original transparency.
					return  System.Drawing.Color.FromArgb(255, r, g, b);
				}
				catch
				{
					// A missing part, non-numeric text or a value outside 0–255 such as "300" all
					// become this single exception.
					throw new ApplicationException(ControlsLocalizer.Error_UnableToCast);
				}
			}
			return base.ConvertFrom(context, culture, value);
		}

		/// <summary>
		/// <para>Gets a value indicating whether this converter can convert an object in the given source
		/// type to the native type of the converter using the context.</para>
		/// </summary>
		/// <param name="context">An <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="destinationType">A <see cref="Type"/> that represents the type you wish to convert to.</param>
		/// <returns>True if this converter can perform the operation; otherwise, false.</returns>
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				return true;
			}
			return base.CanConvertTo(context, destinationType);
		}

		/// <summary>
		/// <para>Gets a value indicating whether this converter can convert an object in the given source
		/// type to the native type of the converter using the context.</para>
		/// </summary>
		/// <param name="context">An <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="culture">A <see cref="CultureInfo"/> object used in conversion process</param>	
		/// <param name="value">The value to convert</param>
		/// <param name="destinationType">The destination type</param>
		/// <returns>True if this converter can perform the operation; otherwise, false.</returns>
		public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string) && value is System.Drawing.Color)
			{
				System.Drawing.Color lColor = (System.Drawing.Color)value;
				// Writes "R; G; B" without alpha, e.g. "255; 128; 0". This is the same form
				// ConvertFrom reads back.
				return  String.Join(Separator + " ", new string[3] {lColor.R.ToString(), lColor.G.ToString(), lColor.B.ToString()});
			}

			return base.ConvertTo(context, culture, value, destinationType);
		}

		/// <summary>
		/// <para>Gets a value indicating whether this object supports a 	
		/// standard set of values that can be picked from a list using 
		/// the specified context.</para>
		/// </summary>
		/// <param name="context">An <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <returns>true if the <see cref="GetStandardValues"/> should be called to find a common set of
		/// values the object supports; otherwise, false.</returns>
		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			// Returning false hides the named-color list that the base ColorConverter offers, so
			// values are entered as r; g; b text.
			return false;
		}

	}
}
