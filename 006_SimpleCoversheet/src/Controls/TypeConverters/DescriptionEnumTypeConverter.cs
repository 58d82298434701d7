using System;
using System.Reflection;
using System.Linq;
using System.Resources;
using System.Text;
using System.ComponentModel;
using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls.TypeConverters
{
    /// <summary>
    /// Enum converter which converts using the localized Description Attribute instead of the Enum value name
    /// </summary>
    public class DescriptionEnumTypeConverter : EnumConverter
    {
        private Type m_type;

        /// <summary>
        /// Constructor of DescriptionEnumTypeConverter
        /// </summary>
        public DescriptionEnumTypeConverter(Type type)
            : base(type)
        {
            m_type = type;
        }


        protected virtual ResourceManager ResourceManager
        {
            get { return ControlsLocalizer.ResourceManager; }
        }

        /// <summary>
        /// Main implementation of converter. This implementation checks, to what we have convert
        /// </summary>
        /// <returns>true if can convert</returns>
        public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
        {
            return (destType == typeof(string));
        }

        /// <summary>
        /// Main implementation of converter. This implementation converts Enum to string
        /// </summary>
        /// <returns>Localized description or the value name</returns>
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destType)
        {
            DescriptionAttribute attr = null;
            // GetName returns null for values that match no single named member, such as combined
            // flags, so those fall back to ToString.
            string name = Enum.GetName(m_type, value);
            if (!string.IsNullOrEmpty(name))
            {
                var fi = m_type.GetField(Enum.GetName(m_type, value));
                if (fi != null)
                    attr = (DescriptionAttribute)Attribute.GetCustomAttribute(fi, typeof(DescriptionAttribute));
            }
            if (attr != null)
            {
                // The Description text is a resource key, not the displayed text; a missing key
                // gives null rather than the key itself.
                return ResourceManager.GetString(attr.Description);
            }
            else
            {
                return value.ToString();
            }
        }


        /// <summary>
        /// Main implementation of converter. This implementation checks, from what we have convert
        /// </summary>
        /// <returns>true if can convert</returns>
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType)
        {
            return (srcType == typeof(string));
        }

        /// <summary>
        /// Main implementation of converter. This implementation converts string to Enum
        /// </summary>
        /// <returns>Enum value</returns>
        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            foreach (var fi in m_type.GetFields())
            {
                var attr = (DescriptionAttribute)Attribute.GetCustomAttribute(fi, typeof(DescriptionAttribute));
                // A reverse lookup through every localized description; when two members localize
                // to the same text, the first field wins.
                if ((attr != null) && ((string)value == ResourceManager.GetString(attr.Description)))
                {
                    return Enum.Parse(m_type, fi.Name);
                }
            }
            // Text that matches no localized description is parsed as a member name, and Parse
            // throws if that fails too.
            return Enum.Parse(m_type, (string)value);
        }
    }
}
