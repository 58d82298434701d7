/*
 * Wraps an existing property descriptor with extra attributes. It forwards value access, reset,
 * serialization and type queries to the wrapped descriptor, but answers IsReadOnly from the
 * combined attribute set.
 */
namespace SimpleCoversheet.Controls.PropertyDescriptors
{
  using System;
  using System.Windows.Forms;
  using System.Windows.Forms.Design;
  using System.ComponentModel;

  public class CustomPropertyDescriptor : PropertyDescriptor
  {
    //use aggregation to access the inner PropertyDescriptor
    private PropertyDescriptor m_pd;
    private bool m_isReadOnly;

    public CustomPropertyDescriptor(PropertyDescriptor pd, Attribute[] attrs) : base(pd, attrs) 
    {
      m_pd = pd;
      // Read once, at construction, from the attributes merged by the base constructor; with no
      // ReadOnlyAttribute the property stays writable.
      ReadOnlyAttribute readOnlyAtr = this.Attributes[typeof(ReadOnlyAttribute)] as ReadOnlyAttribute;
      m_isReadOnly = readOnlyAtr != null && readOnlyAtr.IsReadOnly;
    }
 
    //Forward the PropertyDescriptor method calls to the inner PropertyDescriptor.
    public override object GetValue(object component)
    {
      return m_pd.GetValue(component);
    }
    
    /// <summary>
    /// Forwards without checking m_isReadOnly, so that flag only changes what IsReadOnly reports.
    /// </summary>
    public override void SetValue(object component, object value)
    {
      m_pd.SetValue(component, value);
    }

    public override bool CanResetValue(object component)
    {
      return m_pd.CanResetValue(component);
    }

    public override Type ComponentType
    {
      get { return m_pd.ComponentType; }
    }

    public override bool IsReadOnly
    {
      get { return m_isReadOnly; }
    }

    public override Type PropertyType
    {
      get { return m_pd.PropertyType; }
    }

    public override void ResetValue(object component)
    {
      m_pd.ResetValue(component);
    }

    public override bool ShouldSerializeValue(object component)
    {
      return m_pd.ShouldSerializeValue(component);
    }

  }

}
