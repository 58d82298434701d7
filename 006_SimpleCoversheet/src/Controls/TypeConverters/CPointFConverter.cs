using System;
using System.ComponentModel;
using System.Globalization;
using System.Drawing;
using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls.TypeConverters
{
	/// <summary>
	/// Converts PointF values to and from text of the form "x; y", so a point can be typed as one
	/// string in the property grid.
	/// </summary>
	class CPointFConverter : ExpandableObjectConverter
	{

		// Overrides the CanConvertFrom method of TypeConverter.
		// The ITypeDescriptorContext interface provides the context for the
		// conversion. Typically, this interface is used at design time to 
		// provide information about the design-time container.
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertFrom(context, sourceType);
		}
		// Overrides the CanConvertTo method of TypeConverter.
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{ 
			if(destinationType == typeof(string))
			{ 
				return true;
			} 
			return base.CanConvertTo(context, destinationType); 
		} 

		public override object ConvertFrom(
			ITypeDescriptorContext context, 
			CultureInfo culture, 
			object value) 
		{ 
			if (value is string) 
			{ 
				try
				{ 
					// Splits on ';' only. "1.5; 2" gives x 1.5 and y 2, because float parsing
					// allows the leading space. Parts after the second are ignored. Both
					// directions use the current culture.
					string[] v = ((string)value).Split(new char[] {';'});

					float x = System.Convert.ToSingle(v[0]);
					float y = System.Convert.ToSingle(v[1]);

					return new PointF(x,y);
				}
 
				catch 
				{ 
					throw new ApplicationException(ControlsLocalizer.Error_UnableToCast);
				} 
			}

			return base.ConvertFrom(context, culture, value); 
		}

		// Overrides the ConvertTo method of TypeConverter.
		public override object ConvertTo(
			ITypeDescriptorContext context, 
			CultureInfo culture, 
			object value, 
			Type destinationType)
		{ 
			if (value is PointF) 
			{ 
				PointF point = (PointF)value;

				if (destinationType == typeof(string)) 
				{ 
					return point.X + "; " + point.Y;	
				} 
			} 
			return base.ConvertTo(context, culture, value, destinationType); 
		}

	}
}
