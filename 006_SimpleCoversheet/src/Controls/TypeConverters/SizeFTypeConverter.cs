/*
 * Turns a SizeF into "width; height" text and back, so that a size can be typed in the property
 * grid. As an ExpandableObjectConverter, it also lets the grid expand the size's own members.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Drawing;
using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls.TypeConverters
{
	/// <summary>
	/// Converts SizeF values to and from text of the form "width; height", the SizeF twin of
	/// <see cref="CPointFConverter"/>.
	/// </summary>
	public class SizeFTypeConverter : ExpandableObjectConverter
	{
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertFrom(context, sourceType);
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				return true;
			}
			return base.CanConvertTo(context, destinationType);
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			if (value is string)
			{
				try
				{
					// The text is split on ';' only; "12.5; 30" gives "12.5" and " 30".
					// Convert.ToSingle accepts the surrounding spaces and parses with the thread's
					// current culture rather than the culture argument.
					string[] v = ((string)value).Split(new char[] {';'});

					float width = System.Convert.ToSingle(v[0]);
					float height = System.Convert.ToSingle(v[1]);

					return new SizeF(width, height);
				}
				catch
				{
					// Any failure, such as fewer than two parts or a number that does not parse,
					// becomes one exception with the localized message. Parts after the second are
					// ignored.
					throw new ApplicationException(ControlsLocalizer.Error_UnableToCast);
				}
			}

			return base.ConvertFrom(context, culture, value);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (value is SizeF && destinationType == typeof(string))
			{
				SizeF size = (SizeF)value;
				// A width of 210 and a height of 297 become "210; 297", which ConvertFrom reads
				// back as long as the culture's decimal separator is not ';'.
				return size.Width + "; " + size.Height;
			}
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}
}
