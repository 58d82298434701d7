/*
 * Type converter for arrays. It shows a fixed localized caption in place of the array's text and,
 * when the array is expanded, lists each element through a CustomPropertyDescriptor carrying
 * ReadOnlyAttribute(true), so the elements are shown but reported as read-only.
 */
namespace SimpleCoversheet.Controls.TypeConverters
{
  using System;
  using System.ComponentModel;
  using System.Globalization;

  using SimpleCoversheet.Controls.Localization;
  using SimpleCoversheet.Controls.PropertyDescriptors;

  public class ReadOnlyArrayConverter : ArrayConverter
  {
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
      if (destinationType == typeof(string))
      {
        // The value is ignored, so every array, empty or not, yields the same string.
        return ControlsLocalizer.StringArrayTypeConverter_Data;
      }
      return base.ConvertTo(context, culture, value, destinationType);
    }

    public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
    {
      // Element descriptors come from ArrayConverter; each one is wrapped rather than changed, and
      // reads and writes still go to the original descriptor.
      PropertyDescriptorCollection pdc = base.GetProperties(context, value, attributes);
      PropertyDescriptorCollection returnPDC = new PropertyDescriptorCollection(null);
      Attribute[] extraAttrs = new Attribute[] { new ReadOnlyAttribute(true) };
      foreach (PropertyDescriptor pd in pdc)
      {
        returnPDC.Add(new CustomPropertyDescriptor(pd, extraAttrs));
      }
      return returnPDC;
    }

    /// <summary>
    /// Returning true reports that the value can be expanded into the element list built by
    /// GetProperties.
    /// </summary>
    public override bool GetPropertiesSupported(ITypeDescriptorContext context)
    {
      return true;
    }
  }
}
