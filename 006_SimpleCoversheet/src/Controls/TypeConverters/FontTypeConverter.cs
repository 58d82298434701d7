/*
 * Lets a property grid edit a Font as a localized, expandable value, and converts fonts to and
 * from strings and designer code. The constructor builds, once, the six Font sub-properties the
 * grid shows, with localized display names and with BooleanTypeConverter on the bool ones.
 * GetProperties hands back that same collection for any font. CreateInstance rebuilds a Font from
 * the edited values. Strings take the form name; size; style. BooleanTypeConverter shows bool
 * values as the localized true and false texts and reads them back.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Drawing;
using System.Drawing.Design;
using System.Globalization;
using System.Reflection;
using System.Resources;

using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls.TypeConverters
{
	public class FontTypeConverter : FontConverter
	{
		#region Fields (9) 

		private const string Prefix = "PG_TypeFont";
		private const char Separator = ';';
		private const string PropertyName = "Name";
		private const string PropertySize = "Size";
		private const string PropertyBold = "Bold";
		private const string PropertyItalic = "Italic";
		private const string PropertyStrikeout = "Strikeout";
		private const string PropertyUnderline = "Underline";
		protected PropertyDescriptorCollection m_pdc;

		#endregion Fields 

		#region Constructors (1) 

		public FontTypeConverter()
		{
			CreatePropertyDescriptorCollection();
		}

		#endregion Constructors 

		#region Properties (1) 

		protected virtual ResourceManager ResourceManager
		{
			get { return ControlsLocalizer.ResourceManager; }
		}

		#endregion Properties 

		#region Methods (9) 

		/// <summary>
		/// Each Font property named in the array is copied with a display name from the resource
		/// key PG_TypeFont plus the name, for example PG_TypeFontBold. Bool properties also get a
		/// BooleanTypeConverter. Sorting by the same array keeps the grid order Name, Size, Bold,
		/// Italic, Strikeout, Underline instead of alphabetical.
		/// </summary>
		protected virtual void CreatePropertyDescriptorCollection()
		{
			m_pdc = new PropertyDescriptorCollection(null);
			string[] names = new string[]{
				PropertyName,
				PropertySize,
				PropertyBold,
				PropertyItalic,
				PropertyStrikeout,
				PropertyUnderline
			};

			PropertyDescriptorCollection pdcFont = TypeDescriptor.GetProperties(typeof(Font));
			PropertyDescriptor p = null;
			PropertyDescriptor pdOld;
			DisplayNameAttribute displayName;
			TypeConverterAttribute typeConverter;

			foreach (string name in names)
			{
				pdOld = pdcFont[name];
				displayName = new DisplayNameAttribute(ResourceManager.GetString(Prefix + name));

				if (pdOld.PropertyType == typeof(bool))
				{
					typeConverter = new TypeConverterAttribute(typeof(BooleanTypeConverter));
					p = TypeDescriptor.CreateProperty(typeof(System.Drawing.Font), pdOld, displayName, typeConverter);
				}
				else
				{
					p = TypeDescriptor.CreateProperty(typeof(System.Drawing.Font), pdOld, displayName);
				}

				m_pdc.Add(p);
			}

			m_pdc = m_pdc.Sort(names);
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(string))
			{
				return true;
			}

			return base.CanConvertFrom(context, sourceType);
		}

		/// <summary>
		/// Expects at least three parts split on the semicolon. The third part is parsed with
		/// Enum.Parse, which accepts combined flags such as Bold, Italic. Any failure, including
		/// too few parts, falls through to FontConverter's own parsing.
		/// </summary>
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			if (value is string)
			{
				try
				{
					string[] v = ((string)value).Split(Separator);
					string name = v[0].Trim();
					float size = Convert.ToSingle(v[1].Trim());
					FontStyle style = (FontStyle)Enum.Parse(typeof(FontStyle), v[2].Trim());

					return new Font(name, size, style);
				}
				catch
				{
					// fail silently
				}
			}

			return base.ConvertFrom(context, culture, value);
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				return true;
			}

			if (destinationType == typeof(InstanceDescriptor))
			{
				return true;
			}

			return base.CanConvertTo(context, destinationType);
		}


		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			Font font;
			if (value is Font)
			{
				font = (Font)value;

				if (destinationType == typeof(string))
				{
					// The parts are joined with a semicolon and a space, giving for example Arial;
					// 10; Bold. ConvertFrom trims each part, so this text reads back.
					string[] values = new string[]{
					font.Name,
					font.Size.ToString(),
					font.Style.ToString()
				};

					return string.Join(Separator + " ", values);
				}

				ConstructorInfo ci;
				// An InstanceDescriptor lets designer code create the font with the name, size and
				// style constructor.
				if (destinationType == typeof(InstanceDescriptor))
				{
					ci = typeof(Font).GetConstructor(new Type[]{
					typeof(string),
					typeof(float),
					typeof(FontStyle)
				});

					if (ci != null)
					{
						return new InstanceDescriptor(ci, new object[]{
						font.Name,
						font.Size,
						font.Style});
					}
				}
			}


			return base.ConvertTo(context, culture, value, destinationType);
		}

		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			return m_pdc;
		}

		public override bool GetCreateInstanceSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		/// <summary>
		/// The grid calls this with the current value of each sub-property, keyed by property name.
		/// The style starts as Regular and each true flag is OR-ed in, so Bold and Underline set
		/// give Bold | Underline.
		/// </summary>
		public override object CreateInstance(ITypeDescriptorContext context, IDictionary propertyValues)
		{
			string name = (string)propertyValues[PropertyName];
			float size = (float)propertyValues[PropertySize];
			bool bold = (bool)propertyValues[PropertyBold];
			bool italic = (bool)propertyValues[PropertyItalic];
			bool strikeout = (bool)propertyValues[PropertyStrikeout];
			bool underline = (bool)propertyValues[PropertyUnderline];

			FontStyle style = FontStyle.Regular;
			if (bold) style |= FontStyle.Bold;
			if (italic) style |= FontStyle.Italic;
			if (strikeout) style |= FontStyle.Strikeout;
			if (underline) style |= FontStyle.Underline;

			return new Font(name, size, style);
		}

		#endregion Methods 
	}

	/// <summary>
	/// Shows bool values as the localized PG_BooleanTrue and PG_BooleanFalse texts.
	/// </summary>
	public class BooleanTypeConverter : BooleanConverter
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

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string) && value is bool)
			{
				return ((bool)value) == false ? ControlsLocalizer.PG_BooleanFalse : ControlsLocalizer.PG_BooleanTrue;
			}

			return base.ConvertTo(context, culture, value, destinationType);
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			if (value is string)
			{

				// Only an exact match with the localized true text gives true. Any other string,
				// including the English True in another language, gives false.
				return ((string)value) == ControlsLocalizer.PG_BooleanTrue;
			}

			return base.ConvertFrom(context, culture, value);
		}

	}
}
