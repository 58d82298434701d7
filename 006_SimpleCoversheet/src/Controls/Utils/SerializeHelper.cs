using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml;
using System.Xml.Serialization;

namespace SimpleCoversheet.Controls.Utils
{
    /// <summary>
    /// Layout XML of the coversheet elements: each property is one element holding its value
    /// as invariant text. Browsable properties without <see cref="XmlIgnoreAttribute"/> are
    /// written, and hidden ones marked with <see cref="CIncludeIntoSerializationAttribute"/>.
    /// </summary>
    public static class SerializeHelper
    {
        private const string STR_ARRAY_ITEM = "string";

        /// <summary>
        /// Writes the properties of the component as elements of the current element.
        /// </summary>
        public static void SerializeProperties(XmlWriter writer, object component)
        {
            foreach (PropertyDescriptor pd in TypeDescriptor.GetProperties(component))
            {
                TypeConverter converter = GetConverter(pd);
                if (converter == null)
                    continue;

                object value = pd.GetValue(component);
                if (value != null)
                {
                    writer.WriteElementString(pd.Name, converter.ConvertToInvariantString(value));
                }
            }
        }

        /// <summary>
        /// Reads the element written by <see cref="SerializeProperties"/>, start and end tags
        /// included, into the component. The properties named in <paramref name="firstProperties"/>
        /// are set first (the measure units before the sizes and positions given in them), the
        /// others in the order of the file; names the component does not have are skipped.
        /// </summary>
        public static void DeserializeProperties(XmlReader reader, object component, string[] firstProperties)
        {
            List<KeyValuePair<string, string>> values = new List<KeyValuePair<string, string>>();
            reader.MoveToContent();
            bool bEmpty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (!bEmpty)
            {
                while (reader.MoveToContent() == XmlNodeType.Element)
                {
                    string name = reader.LocalName;
                    values.Add(new KeyValuePair<string, string>(name, reader.ReadElementString()));
                }
                reader.ReadEndElement();
            }

            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(component);
            List<string> first = new List<string>(firstProperties ?? new string[0]);
            foreach (string name in first)
            {
                foreach (KeyValuePair<string, string> pair in values)
                {
                    if (pair.Key == name)
                        SetProperty(properties.Find(name, false), component, pair.Value);
                }
            }
            foreach (KeyValuePair<string, string> pair in values)
            {
                if (!first.Contains(pair.Key))
                    SetProperty(properties.Find(pair.Key, false), component, pair.Value);
            }
        }

        /// <summary>
        /// Writes the array as an element named <paramref name="elementName"/> with one child
        /// element a string.
        /// </summary>
        public static void SerializeStringArray(XmlWriter writer, string[] array, string elementName)
        {
            writer.WriteStartElement(elementName);
            if (array != null)
            {
                foreach (string item in array)
                {
                    writer.WriteElementString(STR_ARRAY_ITEM, item);
                }
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads the element written by <see cref="SerializeStringArray"/> at the reader's position.
        /// </summary>
        public static string[] DeserializeStringArray(XmlReader reader)
        {
            List<string> items = new List<string>();
            reader.MoveToContent();
            bool bEmpty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (!bEmpty)
            {
                while (reader.MoveToContent() == XmlNodeType.Element)
                {
                    items.Add(reader.ReadElementString());
                }
                reader.ReadEndElement();
            }
            return items.ToArray();
        }

        private static void SetProperty(PropertyDescriptor pd, object component, string value)
        {
            TypeConverter converter = GetConverter(pd);
            if (converter != null)
            {
                pd.SetValue(component, converter.ConvertFromInvariantString(value));
            }
        }

        /// <summary>
        /// The converter that turns the property into text and back, or null when the property
        /// is not part of the layout. The type's own converter is preferred, because the
        /// property grid's converters show localized text.
        /// </summary>
        private static TypeConverter GetConverter(PropertyDescriptor pd)
        {
            if (pd == null || pd.IsReadOnly)
                return null;
            bool bInclude = pd.Attributes[typeof(CIncludeIntoSerializationAttribute)] != null ||
                (pd.IsBrowsable && pd.Attributes[typeof(XmlIgnoreAttribute)] == null);
            if (!bInclude)
                return null;

            TypeConverter converter = TypeDescriptor.GetConverter(pd.PropertyType);
            if (converter.CanConvertFrom(typeof(string)) && converter.CanConvertTo(typeof(string)))
                return converter;
            converter = pd.Converter;
            if (converter != null && converter.CanConvertFrom(typeof(string)) && converter.CanConvertTo(typeof(string)))
                return converter;
            return null;
        }
    }
}
