namespace SimpleCoversheet.Controls.PropertyDescriptors
{
  using System;
  using System.Windows.Forms;
  using System.Windows.Forms.Design;
  using System.ComponentModel;

  using SimpleCoversheet.Controls.TypeConverters;

  /// <summary>
  /// The property grid uses this fixed converter instead of the one from the wrapped descriptor.
  /// </summary>
  public class BooleanDisplayNamePropertyDescriptor : DisplayNamePropertyDescriptor
  {
    TypeConverter m_converter;

    public BooleanDisplayNamePropertyDescriptor(PropertyDescriptor pd) : base(pd)
    {
      // One converter instance is created per descriptor and reused for every Converter request.
      m_converter = new BooleanTypeConverter();
    }
    
    #region Overriden properties

    /// <summary>
    /// Gets the <see cref="TypeConverter"/> for the property.
    /// </summary>
    /// <value>The <see cref="TypeConverter"/> associated with the property.</value>
    public override TypeConverter Converter
    {
      get { return m_converter; }
    }

    #endregion
  }

}
