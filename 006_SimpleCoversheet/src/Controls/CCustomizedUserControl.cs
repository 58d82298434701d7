namespace SimpleCoversheet.Controls
{
	using System;
	using System.Collections;
	using System.ComponentModel;
	using System.ComponentModel.Design;
	using System.Drawing;
	using System.Drawing.Design;
	using System.Reflection;
	using System.Runtime.Serialization;
	using System.Security.Permissions;
	using System.Windows.Forms;
	using System.Xml.Serialization;
	
	using SimpleCoversheet.Controls.TypeConverters;
	using SimpleCoversheet.Controls.Utils;
	
	using SimpleCoversheet.Controls.Localization;
	
	using SimpleCoversheet.Controls.PropertyDescriptors;

    /// <summary>
    /// This class implements customized UserControl class, which allows developers to extend it.
    /// </summary>
    [Serializable]
    public class CCustomizedUserControl : System.Windows.Forms.UserControl, INotifyPropertyChanged, ISerializable, ICustomTypeDescriptor, IMeasureUnitsDependant, INameableComponent
    {
        /// <summary>
        /// Default value of the <see cref="System.Windows.Forms.UserControl.AutoSize"/> property.
        /// </summary>
        private const bool DEFAULT_AUTOSIZE = true;

        /// <summary>
        /// Default value of the <see cref="CustomizedUserControl.MinimumSizeF"/> property.
        /// </summary>
        private const string SIZEF_DEFAULT_MINIMUMSIZE = "0,0";

        /// <summary>
        /// Default value of the <see cref="CustomizedUserControl.MaximumSizeF"/> property.
        /// </summary>
        private const string SIZEF_DEFAULT_MAXIMUMSIZE = "0,0";
		#region Private fields
		/// <summary>
		/// Container for components.
		/// </summary>
		private System.ComponentModel.IContainer components;

        /// <summary>
        /// Stores horizontal resolution of the control.
        /// </summary>
        private float m_fDpiX;

        /// <summary>
        /// Stores vertical resolution of the control.
        /// </summary>
        private float m_fDpiY;

        /// <summary>
        /// Stores descriptions of the properties of the class.
        /// </summary>
        private PropertyDescriptorCollection m_pclPropertiesCollection;

        /// <summary>
        /// Stores value of size.
        /// </summary>
        private System.Drawing.SizeF m_szfSize;
        
        /// <summary>
        /// Shows whether the value of the AutoSize property is set.
        /// </summary>
        private bool m_bAutoSize = DEFAULT_AUTOSIZE;
        
        /// <summary>
        /// Stores measure units.
        /// </summary>
        private System.Drawing.GraphicsUnit m_guMeasureUnits = System.Drawing.GraphicsUnit.Millimeter;

        /// <summary>
        /// Stores value of precision.
        /// </summary>
        private int m_iPrecesion = 1;

        /// <summary>
        /// Stores value of location.
        /// </summary>
        private System.Drawing.PointF m_ptfLocation = new PointF();

        /// <summary>
        /// Stores value of max size.
        /// </summary>
        private System.Drawing.SizeF m_szfMaxSize = 
            (System.Drawing.SizeF)TypeDescriptor.GetConverter(typeof(System.Drawing.SizeF)).
            ConvertFromInvariantString(SIZEF_DEFAULT_MAXIMUMSIZE);

        /// <summary>
        /// Stores value of min size.
        /// </summary>
        private System.Drawing.SizeF m_szfMinSize = 
            (System.Drawing.SizeF)TypeDescriptor.GetConverter(typeof(System.Drawing.SizeF)).
            ConvertFromInvariantString(SIZEF_DEFAULT_MINIMUMSIZE);
        #endregion

		/// <summary>
        /// Represents method that will handle events.
        /// </summary>
        public event EventHandler DataSourceChanging;

        /// <summary>
        /// Represents method that will handle events.
        /// </summary>
        public event EventHandler DataSourceChanged;

        /// <summary>
        /// Represents method that will handle events.
        /// </summary>
        public event EventHandler DesignModeChanging;

        /// <summary>
        /// Represents method that will handle events.
        /// </summary>
        public event EventHandler DesignModeChanged;

        /// <summary>
        /// Stores value that defines if the control allows to proceed layout.
        /// </summary>
        private bool m_bLayoutAllowed = true;
		#region Protected properties

        /// <summary>
        /// Gets a value indicating whether changing data source now.
        /// </summary>
        /// <value>
        /// <c>true</c> if changing data source now; otherwise, <c>false</c>.
        /// </value>
        [
        XmlIgnore
        ]
		protected bool ChangingDataSource
		{
			get{return m_bDataSourceChanging;}
		}
		#endregion
		#region Public properties
        /// <summary>
        /// Gets or sets a value indicating whether the control and all its child controls 
        /// are displayed.
        /// </summary>
        [
        Browsable(false)
        ]
		public new bool Visible
		{
			get
			{
				return base.Visible;
			}
			set
			{
				base.Visible = value;
			}
		}

        /// <summary>
        /// Gets or sets a value indicating whether the control resizes itself to fit its contents.
        /// </summary>
        /// <remarks>
        /// To Designers:
        /// The design-time recognition of this property is problematic. Explicitly naming the 
        /// property in a design-time method of the control can cause the control's properties to 
        /// be out of sync in the Properties window. In addition, the Properties window may not be 
        /// updated if one of your container control's methods or events triggers this designer.
        /// </remarks>
        [
        TypeConverter(typeof(EnumTypeConverter))
        ]
        public new AutoSizeMode AutoSizeMode
        {
            get
            {
                return base.AutoSizeMode;
            }
            set
            {
                if (base.AutoSizeMode != value)
                {
                    base.AutoSizeMode = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("AutoSizeMode"));
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether the control should proceed layout operations.
        /// </summary>
        /// <value>
        /// <c>true</c> if the control shoul proceed layout operations; otherwise <c>false</c>.
        /// </value>
        protected bool LayoutAllowed
        {
            get
            {
                return m_bLayoutAllowed;
            }
        }

        /// <summary>
        /// Gets or sets the background color for the control.
        /// </summary>
        [
        TypeConverter(typeof(ColorTypeConverter)),
        Editor(typeof(ColorUITypeEditor), typeof(UITypeEditor))
        ]
        public override Color BackColor
        {
            get
            {
                return base.BackColor;
            }
            set
            {
                if (base.BackColor != value)
                {
                    base.BackColor = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("BackColor"));
                }
            }
        }

        /// <summary>
        /// Indicates the border style for the control.
        /// </summary>
        [
        TypeConverter(typeof(EnumTypeConverter))
        ]
        public BorderStyle BorderStyle
        {
            get
            {
                return base.BorderStyle;
            }
            set
            {
                if (base.BorderStyle != value)
                {
                    base.BorderStyle = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("BorderStyle"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the font of the text displayed by the control.
        /// </summary>
        [
        TypeConverter(typeof(FontTypeConverter))
        ]
        public new System.Drawing.Font Font
        {
            get
            {
                return base.Font;
            }
            set
            {
                if (!base.Font.Equals(value))
                {   
                    // Tells ScaleControl to skip scaling while the new font is applied. The
                    // finally block clears the flag even if the base setter throws.
                    m_bFontChanging = true;
                    try
                    {
                        base.Font = value;
                        OnPropertyChanged(new PropertyChangedEventArgs("Font"));
                    }
                    finally
                    {
                        m_bFontChanging = false;
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the foreground color of the control.
        /// </summary>
        [
        TypeConverter(typeof(ColorTypeConverter)),
        Editor(typeof(ColorUITypeEditor), typeof(UITypeEditor))
        ]
        public Color ForeColor
        {
            get
            {
                return base.ForeColor;
            }
            set
            {
                if (base.ForeColor != value)
                {
                    base.ForeColor = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("ForeColor"));
                }
            }
        }

        /// <summary>
        /// Gets or sets a value that indicates whether the control is automatically resized 
        /// to fit its contents..
        /// </summary>
        [
        Category("Layout"),
        DefaultValue(DEFAULT_AUTOSIZE),
        TypeConverter(typeof(BooleanTypeConverter))
        ]
        [Browsable(true)]
        public override bool AutoSize
        {
            get
            {
                return base.AutoSize;
            }
            set
            {
                if (base.AutoSize != value)
                {
                    base.AutoSize = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("AutoSize"));
                }
            }
        }
        
        /// <summary>
        /// Gets or sets the height and width of the control.
        /// </summary>
        [
        Category("Layout"),
        TypeConverter(typeof(SizeFTypeConverter))
        ]
        [Browsable(true)]
        [RefreshProperties(RefreshProperties.All)]
        public System.Drawing.SizeF SizeF
        {
            get
            {
                return m_szfSize;
            }
            set
            {
                if (m_szfSize != value)
                {
                    // Values keep m_iPrecesion decimals and use Math.Round's default
                    // round-half-to-even rule. In millimetres 0.25 becomes 0.2 and 12.34 becomes
                    // 12.3. In inches 1.234 becomes 1.23. In pixels 2.5 becomes 2. The check above
                    // compares the unrounded input, so an input that rounds to the stored value
                    // still raises the change notifications.
                    m_szfSize = new SizeF(
                        (float)Math.Round(value.Width, m_iPrecesion), 
                        (float)Math.Round(value.Height, m_iPrecesion));
                    
                    // The pixel size follows SizeF only when AutoSize is off and the change did
                    // not come from OnResize. With AutoSize on, SizeF is stored and reported, and
                    // the pixel size is left to layout.
                    if (!(AutoSize || m_bResizing))
                    {
                        m_bResizing = true;
                        try
                        {
                            base.Size = new Size(
                                (int)Math.Round(
                                    ConvertX(m_guMeasureUnits, GraphicsUnit.Pixel, m_szfSize.Width),
                                    0),
                                (int)Math.Round(
                                    ConvertY(m_guMeasureUnits, GraphicsUnit.Pixel, m_szfSize.Height),
                                    0));
                        }
                        finally
                        {
                            m_bResizing = false;
                        }
                    }
                    
                    OnSizeFChanged(EventArgs.Empty);
                    OnPropertyChanged(new PropertyChangedEventArgs("SizeF"));
                }
            }
        }
        
        /// <summary>
        /// Gets or sets the size of the control.
        /// </summary>
        [
        Category("Layout"),
        Browsable(false),
        XmlIgnore
        ]
        public new virtual System.Drawing.Size Size
        {
            get 
            {
                return base.Size;
            }
            set 
            {
                base.Size = value;
            }
        }

        /// <summary>
        /// Gets or sets the position of the control.
        /// </summary>
        [
        Category("Layout"),
        Browsable(true),
        TypeConverter(typeof(CPointFConverter))
        ]
        public PointF Position
        {
            get
            {
                return m_ptfLocation;
            }
            set
            {
                if (m_ptfLocation != value)
                {
                    m_ptfLocation = new PointF(
                        (float)Math.Round(value.X, m_iPrecesion), 
                        (float)Math.Round(value.Y, m_iPrecesion));
                    
                    // PropertyChanged is raised before the pixel location is updated. Listeners
                    // therefore see the new Position while Location still holds the old pixels.
                    OnPropertyChanged(new PropertyChangedEventArgs("Position"));
                    // m_bChangingLocation stops OnLocationChanged from turning the new pixel
                    // location back into Position while it is applied. OnLocationChanged returns
                    // early during this block, so base.OnLocationChanged is not called and
                    // LocationChanged is not raised for moves made through Position.
                    // OnLocationFChanged runs only on this path, never for direct pixel moves.
                    if (!m_bChangingLocation)
                    {
                        try
                        {
                            m_bChangingLocation = true;
                            Location = new Point(
                                (int)Math.Round(
                                    ConvertX(m_guMeasureUnits, GraphicsUnit.Pixel, m_ptfLocation.X),
                                    0),
                                (int)Math.Round(
                                    ConvertY(m_guMeasureUnits, GraphicsUnit.Pixel, m_ptfLocation.Y),
                                    0));
                            OnLocationFChanged(EventArgs.Empty);
                        }
                        finally
                        {
                            m_bChangingLocation = false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the maximum size the user can resize the control.
        /// </summary>
        [
        Category("Layout"),
        Browsable(true),
        TypeConverter(typeof(SizeFTypeConverter)),
        DefaultValue(typeof(SizeF), SIZEF_DEFAULT_MAXIMUMSIZE)
        ]
        public SizeF MaximumSizeF
        {
            get
            {
                return m_szfMaxSize;
            }
            set
            {
                if (m_szfMaxSize != value)
                {
                    // The change arguments are built before the field is overwritten so they carry
                    // the previous value. The member is the descriptor of the pixel MaximumSize
                    // property, so the change is reported under the name "MaximumSize", while the
                    // old and new values are SizeF in measure units.
                    ComponentChangedEventArgs changedArgs = new ComponentChangedEventArgs(
                        this,
                        GetPropertyDescriptor("MaximumSize"),
                        m_szfMaxSize,
                        value);

                    m_szfMaxSize = new SizeF((float)Math.Round(value.Width, m_iPrecesion), (float)Math.Round(value.Height, m_iPrecesion));
                    // The pixel limit comes from the rounded value. A zero width or height means
                    // no limit in that direction, which matches the "0,0" default.
                    MaximumSize = new Size(
                        (int)Math.Round(ConvertX(m_guMeasureUnits, GraphicsUnit.Pixel, m_szfMaxSize.Width), 0),
                        (int)Math.Round(ConvertY(m_guMeasureUnits, GraphicsUnit.Pixel, m_szfMaxSize.Height), 0));
                    OnMaxSizeFChanged();
                    OnComponentChanged(changedArgs);
                }
            }
        }

        /// <summary>
        /// Gets or sets the maximum size the user can resize the control.
        /// </summary>
        [
        Browsable(false)
        ]
        public override Size MaximumSize
        {
            get{
                return base.MaximumSize;
            }
            set{
                base.MaximumSize = value;
            }
        }

        /// <summary>
        /// Gets or sets the minimum size the user can resize the control.
        /// </summary>
        [
        Category("Layout"),
        Browsable(true),
        TypeConverter(typeof(SizeFTypeConverter)),
        DefaultValue(typeof(SizeF), SIZEF_DEFAULT_MINIMUMSIZE)
        ]
        public SizeF MinimumSizeF
        {
            get{
                return m_szfMinSize;
            }
            set
            {
                if (m_szfMinSize != value)
                {
                    // Built before the field changes so the previous value is kept. The change is
                    // reported under the pixel property name "MinimumSize".
                    ComponentChangedEventArgs changedArgs = new ComponentChangedEventArgs(
                        this,
                        GetPropertyDescriptor("MinimumSize"),
                        m_szfMinSize,
                        value);

                    m_szfMinSize = new SizeF((float)Math.Round(value.Width, m_iPrecesion), (float)Math.Round(value.Height, m_iPrecesion));
                    MinimumSize = new Size(
                        (int)Math.Round(ConvertX(m_guMeasureUnits, GraphicsUnit.Pixel, value.Width), 0),
                        (int)Math.Round(ConvertY(m_guMeasureUnits, GraphicsUnit.Pixel, value.Height), 0));
                    OnMinSizeFChanged();
                    OnComponentChanged(changedArgs);
                }
            }
        }

        /// <summary>
        /// Gets or sets the minimum size the user can resize the control.
        /// </summary>
        [
        Browsable(false)
        ]
        public override Size MinimumSize
        {
            get{
                return base.MinimumSize;
            }
            set{
                base.MinimumSize = value;
            }
        }

        /// <summary>
        /// Gets the change service.
        /// </summary>
        /// <value>The change service.</value>
        [XmlIgnore]
        private IComponentChangeService ComponentChangeService
        {
            get
            {
                // A missing service is not cached. The lookup is retried on each access until the
                // control is sited in a host that provides the service.
                if (m_svcComponetChangeService == null)
                {
                    m_svcComponetChangeService = GetService(typeof(IComponentChangeService)) as IComponentChangeService;
                }

                return m_svcComponetChangeService;
            }
        }
        
        private IComponentChangeService m_svcComponetChangeService;
        /// <summary>
        /// Set while the pixel size and SizeF are synchronised in either direction, so neither side
        /// writes back into the other.
        /// </summary>
        private bool m_bResizing;
        /// <summary>
        /// Plays the same role for Location and Position.
        /// </summary>
        private bool m_bChangingLocation;
        private bool m_bDataSourceChanging;
        private object m_oDataSource;
        private bool m_bFontChanging;

        /// <summary>
        /// Indicates whether changing data source connection is performed right now.
        /// </summary>
        private bool m_bChangingConnection;

        /// <summary>
        /// Indcates whether the data source has been fully initialized by designers, etc.
        /// </summary>
        private bool m_bDataSourceInitialized;

        /// <summary>
        /// Indicates whether initialization event has been binded.
        /// </summary>
        private bool m_bInitializationBinded;
        private BindingMemberInfo m_bmiDisplayMember;
        private CurrencyManager m_cmBindingManager;
        private PropertyDescriptorCollection m_propsCollection;
        
        /// <summary>
        /// Gets or sets the site of the component.
        /// </summary>
        [XmlIgnore]
        public override ISite Site
        {
            get { return base.Site; }
            set 
            {
                // DesignModeChanging is raised while the old site is still set, and
                // DesignModeChanged after the new one is set. Taking a site copies its name into
                // Name. Removing the site keeps the current name.
                if (base.Site != value)
                {
                    OnDesignModeChanging();
                    base.Site = value;
                    if (value != null)
                    {
                        base.Name = value.Name;
                        OnRename();
                    }
                    OnDesignModeChanged();
                }
            }
        }
        
        /// <summary>
        /// Gets or sets the name of the control.
        /// </summary>
        [
        Category("Design"),
        Browsable(true)
        ]
        public string Name
        {
            get
            {
                return base.Name;
            }
            set
            {
                if (base.Name != value)
                {
                    // A sited control is renamed through its site, which can reject the name. A
                    // CNameCreationException is shown to the user, and any other error is passed
                    // to ExceptionProcessor. In both cases Name stays unchanged.
                    if (Site != null)
                    {
                        try
                        {
                            Site.Name = value;
                        }
                        catch(CNameCreationException ex)
                        {
                            MessageBox.Show(ex.Message, ControlsLocalizer.ApplicationCaption, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                            return;
                        }
                        catch(Exception ex)
                        {
                            ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_UnexpectedErrorOccured, ex));
                            return;
                        }
                    }
                    else
                    {
                        // Without a site, an empty name is stored as null.
                        if (string.IsNullOrEmpty(value))
                        {
                            value = null;
                        }
                    }

                    base.Name = value;
                    // OnRename already raises PropertyChanged for "Name", so each rename notifies
                    // listeners twice.
                    OnRename();
                    OnPropertyChanged(new PropertyChangedEventArgs("Name"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the source of data for control.
        /// <seealso cref="DataSource"/>
        /// </summary>
        [
        AttributeProvider(typeof(IListSource)),
        DefaultValue(null),
        Category("Data"),
        RefreshProperties(RefreshProperties.Repaint)
        ]
        public virtual object DataSource
        {
            get
            {
                return m_oDataSource;
            }
            set
            {
                // Both sides are typed object, so this is a reference comparison. An equal but
                // distinct string counts as a change.
                if (m_oDataSource != value)
                {
                    try
                    {
                        // The flag, read through ChangingDataSource, is set before
                        // DataSourceChanging is raised and stays set until the value is checked.
                        // The finally block clears it on every path, including the early return
                        // and the exception below.
                        m_bDataSourceChanging = true;
                        OnDataSourceChanging(EventArgs.Empty);
                        if (value != null)
                        {
                            // Only lists and list sources are connected. A string is accepted and
                            // stored without a connection. Any other type throws
                            // NotSupportedException after DataSourceChanging has already been
                            // raised, and the stored source stays as it was.
                            if (value is IList || value is IListSource)
                            {
                                try
                                {
                                    SetDataConnection(value, m_bmiDisplayMember, false);
                                }
                                catch
                                {
                                    // If connecting fails, the display member is cleared and the
                                    // method returns without raising DataSourceChanged here.
                                    // SetDataConnection may already have stored the new source
                                    // before it failed.
                                    DisplayMember = string.Empty;
                                    return;
                                }
                            }
                            else
                            {
                                if (!(value is string))
                                {
                                    throw new NotSupportedException("Invalid DataSource type '" + value.GetType().ToString() + "'.");
                                }
                            }
                        }
                    }
                    finally
                    {
                        m_bDataSourceChanging = false;
                    }
                    // A value that is no list is stored without a connection, so the old source
                    // and its binding manager are let go first. SetDataConnection has then, as for
                    // a list source, normally raised DataSourceChanged already, so listeners can
                    // receive that event twice.
                    if (!(value is IList || value is IListSource))
                        SetDataConnection(null, m_bmiDisplayMember, false);
                    m_oDataSource = value;
                    OnDataSourceChanged(EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Gets or sets the property of the data source to display in the control.
        /// </summary>
        [
        Category("Data"),
        TypeConverter(typeof(DisplayMemberTypeConverter)),
        Editor(typeof(DisplayMemberUITypeEditor), typeof(UITypeEditor)),
        DefaultValue("")
        ]
        public virtual string DisplayMember
        {
            get
            {
                return m_bmiDisplayMember.BindingMember;
            }
            set
            {
                if (m_bmiDisplayMember.BindingMember != value)
                {
                    // Exceptions from the connection are swallowed. The field is assigned below
                    // only on success, but SetDataConnection stores the member itself before
                    // validating it, so a rejected member can still end up stored.
                    BindingMemberInfo bmiNewDisplayMember = new BindingMemberInfo(value);
                    try
                    {
                        SetDataConnection(m_oDataSource, bmiNewDisplayMember, false);
                        m_bmiDisplayMember = bmiNewDisplayMember;
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets measure units used to set control size and position.
        /// </summary>
        [
        TypeConverter(typeof(EnumTypeConverter)),
        Browsable(false),
        CIncludeIntoSerialization,
        AmbientValue(typeof(System.Drawing.GraphicsUnit), "0"),
        Category("Layout")
        ]
        public System.Drawing.GraphicsUnit MeasureUnits
        {
            get
            {
                // World means "use the parent's units" and is the value 0 named by AmbientValue.
                // The parent's MeasureUnits property is read by reflection, whatever the parent's
                // type. If the parent has no such property, or reading it fails, World itself is
                // returned. Failures are passed to ExceptionProcessor and are not rethrown. The
                // conversions in this class read m_guMeasureUnits directly, so this fallback
                // affects only callers of the getter.
                if (((int)m_guMeasureUnits) == ((int)System.Drawing.GraphicsUnit.World))
                {
                    if (Parent != null)
                    {
                        PropertyInfo piMeasureUnits = Parent.GetType().GetProperty("MeasureUnits");
                        if (piMeasureUnits != null)
                        {
                            try
                            {
                                return (System.Drawing.GraphicsUnit)piMeasureUnits.GetValue(Parent, null);
                            }
                            catch (Exception ex)
                            {
                                ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_UnexpectedErrorOccured, ex));
                            }
                        }
                    }
                }
                return m_guMeasureUnits;
            }
            set
            {
                if (m_guMeasureUnits != value)
                {
                    // Changing the units does not convert the stored SizeF, Position or size
                    // limits. They keep their numbers and are read in the new unit at the next
                    // conversion.
                    m_guMeasureUnits = value;
                    
                    // This sets how many decimals the size and position setters keep: 2 for
                    // inches, 0 for pixels, and 1 for millimetres and every other unit, World
                    // included.
                    if (m_guMeasureUnits == GraphicsUnit.Inch)
                    {
                        m_iPrecesion = 2;
                    }
                    else if (m_guMeasureUnits == GraphicsUnit.Pixel)
                    {
                        m_iPrecesion = 0;
                    }
                    else
                    {
                        m_iPrecesion = 1;
                    }
                }
            }
        }
        #endregion

        #region Public hidden/readonly properties
        /// <summary>
        /// Gets or sets the name of the control used by accessibility client applications.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Accessibility")
        ]
        public new string AccessibleName
        {
            get
            {
                return base.AccessibleName;
            }
            set
            {
                if (base.AccessibleName != value)
                {
                    base.AccessibleName = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("AccessibleName"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the description that will be reported to accessibility client applications.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Accessibility")
        ]
        public new string AccessibleDescription
        {
            get
            {
                return base.AccessibleDescription;
            }
            set
            {
                if (base.AccessibleDescription != value)
                {
                    base.AccessibleDescription = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("AccessibleDescription"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the accessible role of the control, which specifies the type of user interface 
        /// element of the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Accessibility")
        ]
        public new AccessibleRole AccessibleRole
        {
            get
            {
                return base.AccessibleRole;
            }
            set
            {
                base.AccessibleRole = value;
            }
        }

        /// <summary>
        /// Gets or sets the cursor that is displayed when the mouse pointer is over the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Appearance")
        ]
        public new Cursor Cursor
        {
            get
            {
                return base.Cursor;
            }
            set
            {
                base.Cursor = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether to show the wait cursor when the mouse 
        ///pointer is over the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Appearance")
        ]
        public new bool UseWaitCursor
        {
            get
            {
                return base.UseWaitCursor;
            }
            set
            {
                base.UseWaitCursor = value;
            }
        }

        /// <summary>
        /// This member overrides Control.RightToLeft.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore
        ]
        public override RightToLeft RightToLeft
        {
            get
            {
                return base.RightToLeft;
            }
            set
            {
                base.RightToLeft = value;
            }
        }


        /// <summary>
        /// Gets or sets the background image displayed in the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Appearance")
        ]
        public new Image BackgroundImage
        {
            get
            {
                return base.BackgroundImage;
            }
            set
            {
                base.BackgroundImage = value;
            }
        }

        /// <summary>
        /// Gets or sets the background image layout as defined in the ImageLayout enumeration.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Appearance")
        ]
        public new ImageLayout BackgroundImageLayout
        {
            get
            {
                return base.BackgroundImageLayout;
            }
            set
            {
                base.BackgroundImageLayout = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether items can be dragged and dropped onto the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new bool AllowDrop
        {
            get
            {
                return base.AllowDrop;
            }
            set
            {
                base.AllowDrop = value;
            }
        }

        /// <summary>
        /// Indicates whether the control will automatically validate the entry when the control is entered.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new AutoValidate AutoValidate
        {
            get
            {
                return base.AutoValidate;
            }
            set
            {
                base.AutoValidate = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the shortcut menu for the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new ContextMenuStrip ContextMenuStrip
        {
            get
            {
                return base.ContextMenuStrip;
            }
            set
            {
                base.ContextMenuStrip = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the user can give the focus to this control using the TAB key.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new bool Enabled
        {
            get
            {
                return base.Enabled;
            }
            set
            {
                base.Enabled = value;
            }
        }

        /// <summary>
        /// Gets or sets the Input Method Editor (IME) mode.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new ImeMode ImeMode
        {
            get
            {
                return base.ImeMode;
            }
            set
            {
                base.ImeMode = value;
            }
        }
        
        /// <summary>
        /// Gets or sets a value indicating the tab order of the control within its container.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new int TabIndex
        {
            get
            {
                return base.TabIndex;
            }
            set
            {
                base.TabIndex = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the user can give the focus to this control using the TAB key.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new bool TabStop
        {
            get
            {
                return base.TabStop;
            }
            set
            {
                base.TabStop = value;
            }
        }

        /// <summary>
        /// Gets the data bindings for the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Data")
        ]
        public new ControlBindingsCollection DataBindings
        {
            get
            {
                return base.DataBindings;
            }
        }
        
        /// <summary>
        /// Gets or sets the object that contains data about the control.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Data")
        ]
        public new object Tag
        {
            get
            {
                return base.Tag;
            }
            set
            {
                base.Tag = value;
            }
        }
        
        /// <summary>
        /// Indicates whether the control will automatically validate the entry when the control is entered.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Behavior")
        ]
        public new bool CausesValidation
        {
            get
            {
                return base.CausesValidation;
            }
            set
            {
                base.CausesValidation = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the edges of the container to which a control is bound and determines 
        /// how a control is resized with its parent.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Layout")
        ]
        public new AnchorStyles Anchor
        {
            get
            {
                return base.Anchor;
            }
            set
            {
                base.Anchor = value;
            }
        }

        /// <summary>
        /// Gets or sets the coordinates of the upper-left corner of the control relative to the upper-left 
        /// corner of its container.
        /// </summary>
        [
        Category("Layout"),
        Browsable(false),
        XmlIgnore
        ]
        public new Point Location
        {
            get
            {
                return base.Location;
            }
            set
            {
                base.Location = value;
            }
        }

        /// <summary>
        /// Gets or sets whether scroll bars should automatically appear whenever part of the control lies 
        /// outside the visible area of its container.
        /// </summary>
        [
        Category("Layout"),
        Browsable(false),
        XmlIgnore
        ]
        public new bool AutoScroll
        {
            get{return base.AutoScroll;}
            set{base.AutoScroll = value;}
        }

        /// <summary>
        /// Gets or sets the margin that surrounds nested controls when <see cref="AutoScroll"/> property 
        /// is set to <see langword="true"/>.
        /// </summary>
        [
        Category("Layout"),
        Browsable(false),
        XmlIgnore
        ]
        public new Size AutoScrollMargin{
            get{return base.AutoScrollMargin;}
            set{base.AutoScrollMargin = value;}
        }

        /// <summary>
        /// Gets or sets the size of the auto-scroll area in pixels, i.e. the minimum size through which 
        /// the control can be scrolled.
        /// </summary>
        [
        Category("Layout"),
        Browsable(false),
        XmlIgnore
        ]
        public new Size AutoScrollMinSize
        {
            get
            {
                return base.AutoScrollMinSize;
            }
            set
            {
                base.AutoScrollMinSize = value;
            }
        }

        /// <summary>
        /// Gets or sets which control borders are docked to its parent control and determines how a control 
        /// is resized with its parent.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore,
        Category("Layout")
        ]
        public new DockStyle Dock
        {
            get
            {
                return base.Dock;
            }
            set
            {
                base.Dock = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the space between controls.
        /// </summary>
        [
        Category("Layout"),
        XmlIgnore,
        Browsable(false)
        ]
        public new Padding Margin
        {
            get
            {
                return base.Margin;
            }
            set
            {
                base.Margin = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the padding within the control.
        /// </summary>
        [
        Category("Layout"),
        XmlIgnore,
        Browsable(false)
        ]
        public new Padding Padding
        {
            get
            {
                return base.Padding;
            }
            set
            {
                base.Padding = value;
            }
        }
        #endregion
        
        #region Protected properties
        /// <summary>
        /// Gets the binding manager.
        /// </summary>
        /// <value>The binding manager.</value>
        protected CurrencyManager BindingManager
        {
            get
            {
                return m_cmBindingManager;
            }
        }

        /// <summary>
        /// Gets description of the properties of this instance.
        /// </summary>
        [
        Browsable(false),
        XmlIgnore
        ]
        protected PropertyDescriptorCollection PropertiesCollection
        {
            get
            {
                return m_propsCollection;
            }
            set
            {
                if (m_propsCollection != value)
                {
                    m_propsCollection = value;
                }
            }
        }

        #endregion

		/// <summary>
        /// Creates an instance of <see cref="CCustomizedUserControl"/> class.
        /// </summary>
		public CCustomizedUserControl()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// AutoSize starts on, so the SizeF setter does not drive the pixel size until AutoSize
			// is switched off.
			base.AutoSize = DEFAULT_AUTOSIZE;
			// CreateGraphics creates the window handle. The resolution is read only once, here,
			// and every later conversion uses these values.
			using (Graphics grfx = CreateGraphics())
			{
				m_fDpiX = grfx.DpiX;
				m_fDpiY = grfx.DpiY;
			}
			// The first SizeF comes from the default pixel size, converted to millimetres because
			// the units have not been changed yet. This value is not rounded.
			m_szfSize = new SizeF(
				ConvertX(GraphicsUnit.Pixel, m_guMeasureUnits, base.Size.Width), 
				ConvertY(GraphicsUnit.Pixel, m_guMeasureUnits, base.Size.Height));
			CreatePropertyDescriptorCollection();
		}

        /// <summary>
        /// Creates an instance of <see cref="CCustomizedUserControl"/> class.
        /// </summary>
        /// <param name="si">
        /// Serialization information instance to copy information from.
        /// </param>
        /// <param name="context">Describes the source and destination of a given serialized stream.</param>
        protected CCustomizedUserControl(SerializationInfo si, StreamingContext context)
			: this()
		{
			PropertyDescriptorCollection colProps = TypeDescriptor.GetProperties(this);
			// Keys are property names and values are the objects stored by GetObjectData. Names
			// that match no property are skipped. An empty or non-string key ends deserialization
			// with a SerializationException. Hashtable order is not defined, so no property may
			// depend on another being set first.
			Hashtable htProperties = si.GetValue("Properties", typeof(Hashtable)) as Hashtable;
			if (htProperties != null)
			{
				// A formatter fills the table only when the whole graph is read, after this
				// constructor, so it is filled here first.
				htProperties.OnDeserialization(this);
				string sPropertyName;
				object oValue;
				PropertyDescriptor pd;
				foreach(DictionaryEntry entry in htProperties)
				{
					sPropertyName = entry.Key as string;
					oValue = entry.Value;
					
					if (sPropertyName == null || sPropertyName.Length == 0)
					{
						throw (new SerializationException(ControlsLocalizer.CouldNotGetPropertyNameToDeserialize));
					}
					
					pd = colProps.Find(sPropertyName, false);
					if (pd != null)
					{
						pd.SetValue(this, oValue);
					}
				}
			}
            
			CreatePropertyDescriptorCollection();
		}
        /// <summary>
        /// Represents method that will handle events.
        /// </summary>
		public event PropertyChangedEventHandler PropertyChanged;
        
        /// <summary>
        /// Represents method that will handle events.
        /// </summary>
		public event ComponentChangedEventHandler ComponentChanged;

        /// <summary>
        /// Disposes resources associated with the control.
        /// </summary>
        /// <param name="disposing">
        /// Specifies whether unmanaged resources should be disposed only.
        /// </param>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

        /// <summary>
        /// Called when [parent changed].
        /// </summary>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected override void OnParentChanged(EventArgs e)
		{
			// The parent's units are taken whenever the new parent implements
			// IMeasureUnitsDependant; otherwise the current units stay.
			IMeasureUnitsDependant p = this.Parent as IMeasureUnitsDependant;
			if (p != null)
			{
				MeasureUnits = p.MeasureUnits;
			}
			base.OnParentChanged(e);
		}

		protected override void ScaleControl(System.Drawing.SizeF factor, BoundsSpecified specified)
		{
			// Scaling is skipped while the Font setter runs. With AutoScaleMode.Font, a new font
			// then does not rescale the bounds, and the size and position in measure units stay as
			// set.
			if (m_bFontChanging)
				return;

			base.ScaleControl (factor, specified);
		}

        /// <summary>
        /// Raises the <see cref="CCustomizedUserControl.Resize"/> event.
        /// </summary>
        /// <param name="e">
        /// Event arguments.
        /// </param>
		protected override void OnResize(EventArgs e)
		{
			// The earlier flag value is restored afterwards rather than cleared. This method also
			// runs while the SizeF setter holds the flag, and clearing it here would end the
			// setter's guard before the setter has finished.
			bool bPrevStatus = m_bResizing;
			m_bResizing = true;
			try
			{
				SizeF szfNewSize = new SizeF(
					ConvertX(GraphicsUnit.Pixel, m_guMeasureUnits, base.Size.Width), 
					ConvertY(GraphicsUnit.Pixel, m_guMeasureUnits, base.Size.Height));
				// The size is written through the type descriptor, so the SizeF setter does the
				// rounding and raises the notifications. m_bResizing is already true here, so that
				// setter stores the value but does not write base.Size back. Writing it back would
				// raise Resize and call this method again.
				TypeDescriptor.GetProperties(this)["SizeF"].SetValue(this, szfNewSize);

                base.OnResize(e);
            }
            finally
            {
                m_bResizing = bPrevStatus;
            }
		}

        /// <summary>
        /// Raises the <see cref="CCustomizedUserControl.LocationChanged"/> event.
        /// </summary>
        /// <param name="e">
        /// Event arguments.
        /// </param>
		protected override void OnLocationChanged(EventArgs e)
		{
			// The flag is set while the Position setter pushes pixels into Location. Returning
			// here keeps the rounded Position from being recomputed from whole pixels.
			if (m_bChangingLocation)
				return;
			m_bChangingLocation = true;
			try
			{
				PointF ptfNewLocation = new PointF(
					ConvertX(GraphicsUnit.Pixel, m_guMeasureUnits, Location.X),
					ConvertY(GraphicsUnit.Pixel, m_guMeasureUnits, Location.Y));
				// This write goes through the descriptor with the flag set. It stores and reports
				// the new Position but skips the branch that would set Location again, and skips
				// OnLocationFChanged.
				TypeDescriptor.GetProperties(this)["Position"].SetValue(this, ptfNewLocation);

                base.OnLocationChanged(e);
            }
            finally
            {
                m_bChangingLocation = false;
            }
		}

        protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
        {
            base.SetBoundsCore(x, y, width, height, specified);
        }

        /// <summary>
        /// Called when the value of the <see cref="Position"/> property has been changed.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnLocationFChanged(EventArgs e)
        {
        }
        
        /// <summary>
        /// Called when the value of the <see cref="SizeF"/> property has been changed.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnSizeFChanged(EventArgs e)
        {
        }

        /// <summary>
        /// Raises the <see cref="ComponentChanged"/> event.
        /// </summary>
        /// <param name="e">
        /// An instance of <see cref="System.ComponentModel.Design.ComponentChangedEventArgs"/> 
        /// which contains event data.
        /// </param>
        /// <seealso cref="System.ComponentModel.Design.ComponentChangedEventArgs"/>
	    protected virtual void OnComponentChanged(ComponentChangedEventArgs e)
		{
			ComponentChangedEventHandler handler = ComponentChanged;
			// Use serice to notify belonging environment, if it's available.
			IComponentChangeService svcComponentChange = ComponentChangeService;
			// PropertyChanged is raised for every component change, with or without a designer.
			// e.Member must not be null. Its name is the pixel property's name, for example
			// "MinimumSize" for a MinimumSizeF change.
			OnPropertyChanged(new PropertyChangedEventArgs(e.Member.Name));

			// The change service and the ComponentChanged event are each notified when present.
			if (svcComponentChange != null)
				svcComponentChange.OnComponentChanged(e.Component, e.Member, e.OldValue, e.NewValue);
			if (handler != null)
				handler(this, e);
		}

        /// <summary>
        /// Raises the <see cref="CCustomizedUserControl.PropertyChanged"/> event.
        /// </summary>
        /// <param name="e">
        /// An instance of <see cref="System.ComponentModel.PropertyChangedEventArgs"/> which contains event data.
        /// </param>
        /// <seealso cref="System.ComponentModel.PropertyChangedEventArgs"/>
        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
		{
			PropertyChangedEventHandler handler = PropertyChanged;
			
			if (PropertyChanged != null)
			{
				handler(this, e);
			}
		}

        /// <summary>
        /// Called when the value of the <see cref="CustomizedUserControl.MaximumSizeF"/> property 
        /// has been changed.
        /// </summary>
        protected virtual void OnMaxSizeFChanged()
        {
        }

        /// <summary>
        /// Called when the value of the <see cref="CustomizedUserControl.MinimumSizeF"/> property 
        /// has been changed.
        /// </summary>
        protected virtual void OnMinSizeFChanged()
        {
        }

        /// <summary>
        /// Called when the control has been renamed.
        /// </summary>
        protected virtual void OnRename()
        {
            PropertyChangedEventArgs args = new PropertyChangedEventArgs("Name");
            if (PropertyChanged != null)
            {
                PropertyChanged(this, args);
            }
        }

        /// <summary>
        /// Raises the <see cref="DesignModeChanging"/> event.
        /// </summary>
        protected virtual void OnDesignModeChanging()
        {
            if (DesignModeChanging != null)
            {
                DesignModeChanging(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Raises the <see cref="DesignModeChanged"/> event.
        /// </summary>
        protected virtual void OnDesignModeChanged()
        {
            if (DesignModeChanged != null)
            {
                DesignModeChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Raises the DataSourceChanged event.
        /// </summary>
        /// <param name="e">
        /// An instance of <see cref="System.EventArgs"/> which contains event data.
        /// </param>
        /// <seealso cref="System.EventArgs"/>
		protected virtual void OnDataSourceChanged(EventArgs e)
		{
			// DataSourceChanged is raised before PropertyChanged for "DataSource".
			EventHandler handler = DataSourceChanged;
            
			if (handler != null)
			{
				handler(this, e);
			}

			OnPropertyChanged(new PropertyChangedEventArgs("DataSource"));
		}

        /// <summary>
        /// Raises the DataSourceChanging event.
        /// </summary>
        /// <param name="e">
        /// An instance of <see cref="System.EventArgs"/> which contains event data.
        /// </param>
        /// <seealso cref="System.EventArgs"/>
		protected virtual void OnDataSourceChanging(EventArgs e)
		{
			EventHandler handler = DataSourceChanging;
            
			if (handler != null)
			{
				handler(this, e);
			}
		}

        /// <summary>
        /// Called when the value of the <see cref="DisplayMember"/> property has been changed.
        /// </summary>
        /// <param name="e">
        /// An instance of System.EventArgs which contains event data.
        /// </param>
        /// <seealso cref="System.EventArgs"/>
        protected virtual void OnDisplayMemberChanged(EventArgs e)
		{

		}

        /// <summary>
        /// Sets list of items as data source for the control.
        /// </summary>
        /// <param name="items">New data source for the control.</param>
        protected virtual void SetItemsList(IList items)
		{
		}


        /// <summary>
        /// Sets a value for the item with the specified index in the binding source.
        /// </summary>
        /// <param name="index">Index of the item to set value for.</param>
        /// <param name="value">New value for the item.</param>
        protected virtual void SetItem(int index, object value)
		{
		}

        /// <summary>
        /// Creates collection of properties.
        /// </summary>
		protected virtual void CreatePropertyDescriptorCollection()
		{
			// The collection is rebuilt from scratch on each call. Both constructors call this as
			// their last step.
			m_propsCollection = new PropertyDescriptorCollection(null);
			
			Assembly executingAssembly = Assembly.GetExecutingAssembly();
            
			// Passing true bypasses this class's own ICustomTypeDescriptor. That descriptor's
			// GetProperties returns the very collection being rebuilt here, so without true the
			// real properties would not be reflected.
			PropertyDescriptorCollection colProps = TypeDescriptor.GetProperties(this, true);
			PropertyDescriptor pdCurrent;
			foreach(PropertyDescriptor pd in colProps)
			{
				pdCurrent = pd;
				// Only browsable properties declared by types in this assembly are wrapped in
				// DisplayNamePropertyDescriptor. Framework properties, and properties of derived
				// types in other assemblies, are added unchanged. Non-browsable properties are
				// kept too, so the collection holds every property.
				if (pd.ComponentType.Assembly == executingAssembly && pd.IsBrowsable)
				{
					pdCurrent = new DisplayNamePropertyDescriptor(pd);
				}
                m_propsCollection.Add(pdCurrent);
			}
		}

        /// <summary>
        /// Stops layout procedure of the control.
        /// </summary>
        protected void StopLayout()
        {
            // This only sets the flag returned by LayoutAllowed. Nothing else in this class reads
            // it.
            m_bLayoutAllowed = false;
        }

        /// <summary>
        /// Continues layout procedure of the control.
        /// </summary>
        protected void ContinueLayout()
        {
            m_bLayoutAllowed = true;
        }
		#region Private methods
        /// <summary>
        /// Converts value from one measure unit to another, using 
        /// horizontal resolution if implements it.
        /// </summary>
        /// <param name="unitsFrom">Measure unit to convert from.</param>
        /// <param name="unitsTo">Measure unit to convert to.</param>
        /// <param name="fromValue">Value to convert.</param>
        /// <returns>
        /// A floating-point value expressed in different measure unit.
        /// </returns>
		private float ConvertX(System.Drawing.GraphicsUnit unitsFrom, System.Drawing.GraphicsUnit unitsTo, float fromValue)
		{
			// This uses the horizontal resolution and ConvertY uses the vertical one. Widths and X
			// coordinates must go through ConvertX, and heights and Y coordinates through
			// ConvertY.
			return CUtils.Convert(
				unitsFrom, 
				unitsTo, 
				fromValue, 
				m_fDpiX);
		}
        
        /// <summary>
        /// Converts value from one measure unit to another, using 
        /// vertical resolution if implements it.
        /// </summary>
        /// <param name="unitsFrom">Measure unit to convert from.</param>
        /// <param name="unitsTo">Measure unit to convert to.</param>
        /// <param name="fromValue">Value to convert.</param>
        /// <returns>
        /// A floating-point value expressed in different measure unit.
        /// </returns>
        /// <see cref="ConvertX"/>
		private float ConvertY(System.Drawing.GraphicsUnit unitsFrom, System.Drawing.GraphicsUnit unitsTo, float fromValue)
		{
			return CUtils.Convert(
				unitsFrom, 
				unitsTo, 
				fromValue, 
				m_fDpiY);
		}
        

        /// <summary>
        /// Gets description of the property by property name.
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        /// <returns>Object that describes the property.</returns>
		private PropertyDescriptor GetPropertyDescriptor(string propertyName)
		{
			// Descriptors are looked up once, on the CCustomizedUserControl type rather than on
			// the instance or a derived type. The lookup is case-sensitive and returns null for an
			// unknown name.
			if (m_pclPropertiesCollection == null)
			{
				m_pclPropertiesCollection = TypeDescriptor.GetProperties(typeof(CCustomizedUserControl));
			}
			return m_pclPropertiesCollection.Find(propertyName, false);
		}

        /// <summary>
        /// Connects the control to the data source and the display member.
        /// </summary>
        /// <param name="dataSource">Data source to connect to.</param>
        /// <param name="displayMember">Describes the member to display.</param>
        /// <param name="refreshExisting">Specifies whether an existing connection should be refreshed.</param>
        private void SetDataConnection(object dataSource, BindingMemberInfo displayMember, bool refreshExisting)
        {
            // A nested call returns at once, for example one made from a handler raised during the
            // connection. The check sits outside the try block, so such a call cannot clear the
            // outer call's flag in the finally block.
            if (m_bChangingConnection)
                return;

            // The change flags are taken before anything is replaced. They decide which events are
            // raised at the end, even when refreshExisting alone forced the rebind. The source
            // comparison is by reference.
            bool bDataSourceChanged = m_oDataSource != dataSource;
            bool bDisplayMemberChanged = !m_bmiDisplayMember.Equals(displayMember);
            try
            {
                if (bDataSourceChanged || refreshExisting || bDisplayMemberChanged)
                {
                    m_bChangingConnection = true;
                    IList lstOldList = null;
                    bool bHadBindingManager = false;
                    if (BindingManager != null)
                    {
                        lstOldList = BindingManager.List;
                        bHadBindingManager = true;
                    }

                    // The old source must be unbound while m_oDataSource still points at it,
                    // because UnbindDataSource detaches from whatever that field holds. The new
                    // source is stored only afterwards.
                    UnbindDataSource();
                    m_oDataSource = dataSource;
                    // The new source and member are stored before the display member is validated
                    // below. If validation throws, they stay stored and the events at the end are
                    // skipped.
                    m_bmiDisplayMember = displayMember;
                    BindDataSource();

                    // While the source is still initializing, no binding manager is touched.
                    // DataSourceInitialized repeats the connection with refreshExisting set once
                    // the source is ready.
                    if (m_bDataSourceInitialized)
                    {
                        CurrencyManager cmNewBindingManager = null;
                        if (dataSource != null && BindingContext != null && !Convert.IsDBNull(dataSource))
                        {
                            cmNewBindingManager = (CurrencyManager)BindingContext[dataSource, displayMember.BindingPath];
                        }

                        // The ItemChanged handler moves from the old manager to the new one, so at
                        // most one manager feeds this control.
                        if (BindingManager != cmNewBindingManager)
                        {
                            if (BindingManager != null)
                            {
                                BindingManager.ItemChanged -= new ItemChangedEventHandler(BindingManager_ItemChanged);
                            }
                            m_cmBindingManager = cmNewBindingManager;
                            if (BindingManager != null)
                            {
                                BindingManager.ItemChanged += new ItemChangedEventHandler(BindingManager_ItemChanged);
                            }
                        }

                        if (BindingManager != null && (bDisplayMemberChanged || bDataSourceChanged))
                        {
                            // An empty display member is always accepted. Any other member must
                            // name an item property of the current manager.
                            if (!string.IsNullOrEmpty(m_bmiDisplayMember.BindingMember) &&
                                !BindingManagerHasProperty(m_bmiDisplayMember))
                            {
                                throw new ArgumentException(ControlsLocalizer.Error_WrongDisplayMemberSpecified);
                            }
                        }

                        if (BindingManager != null && (bDataSourceChanged || bDisplayMemberChanged || refreshExisting))
                        {
                            // A full reload passes null event arguments, which
                            // BindingManager_ItemChanged treats as replacing the whole list.
                            if (bDisplayMemberChanged ||
                                (refreshExisting && (bHadBindingManager || lstOldList != BindingManager.List)))
                            {
                                BindingManager_ItemChanged(BindingManager, null);
                            }
                        }
                    }
                }

                // OnDisplayMemberChanged runs before OnDataSourceChanged. Both still run inside
                // the guarded region.
                if (bDisplayMemberChanged)
                {
                    OnDisplayMemberChanged(EventArgs.Empty);
                }
                if (bDataSourceChanged || bDisplayMemberChanged)
                {
                    OnDataSourceChanged(EventArgs.Empty);
                }
            }
            finally
            {
                m_bChangingConnection = false;
            }
        }

        /// <summary>
        /// Binds a data source.
        /// </summary>
        private void BindDataSource()
		{
			if (m_oDataSource == null)
				return;
            
			// Disposing a component data source resets the connection through DataSourceDisposed.
			IComponent comp = m_oDataSource as IComponent;
			if (comp != null)
			{
				comp.Disposed += new EventHandler(DataSourceDisposed);
			}
			ISupportInitializeNotification cur = m_oDataSource as ISupportInitializeNotification;
			// A source that is not yet initialized is connected later, from its Initialized event.
			// m_bInitializationBinded records the subscription, so UnbindDataSource removes only a
			// handler that was actually added.
			if (cur != null && !cur.IsInitialized)
			{
				cur.Initialized += new EventHandler(DataSourceInitialized);
				m_bInitializationBinded = true;
				m_bDataSourceInitialized = false;
			}
			else
			{
				// Any other source, including a plain list, counts as ready at once.
				m_bDataSourceInitialized = true;
			}
		    
		    // Changes to a CBindingSource re-check the display member in
		    // bsBindingSource_BindingSourceChanged.
		    CBindingSource bsBindingSource = m_oDataSource as CBindingSource;
		    if (bsBindingSource != null)
		    {
                bsBindingSource.BindingSourceChanged += new EventHandler(bsBindingSource_BindingSourceChanged);
		    }
		}

        /// <summary>
        /// Unbinds data source.
        /// </summary>
		private void UnbindDataSource()
		{
			// This mirrors BindDataSource and reads the same field, so it must run before
			// m_oDataSource is replaced.
			if (m_oDataSource == null)
				return;
			IComponent comp = m_oDataSource as IComponent;
			if (comp != null)
			{
				comp.Disposed -= new EventHandler(DataSourceDisposed);
			}
			ISupportInitializeNotification cur = m_oDataSource as ISupportInitializeNotification;
			if (cur != null && m_bInitializationBinded)
			{
				cur.Initialized -= new EventHandler(DataSourceInitialized);
				m_bInitializationBinded = false;
			}
            
			CBindingSource bsBindingSource = m_oDataSource as CBindingSource;
			if (bsBindingSource != null)
			{
				bsBindingSource.BindingSourceChanged -= new EventHandler(bsBindingSource_BindingSourceChanged);
			}
		}

        /// <summary>
        /// Determines if data source (<see cref="CCustomizedUserControl.m_cmBindingManager"/>) 
        /// has specified property.
        /// </summary>
        /// <param name="bindingMemberInfo">Instance of 
        /// <see cref="System.Windows.Forms.BindingMemberInfo"/> that describes the property.
        /// </param>
        /// <returns>
        /// <c>true</c> if data source has specified property; otherwise <c>false</c>.
        /// </returns>
		private bool BindingManagerHasProperty(BindingMemberInfo bindingMemberInfo)
		{
			if (BindingManager != null)
			{
				PropertyDescriptorCollection props = 
					BindingManager.GetItemProperties();
                
				for (int i = 0; i < props.Count; i++) 
				{
					// BindingField is the last part of a dotted member path, so "Orders.Total" is
					// matched as "Total". Properties whose type is a list are never accepted as
					// display members.
					if (props[i].Name == bindingMemberInfo.BindingField &&
						!typeof(IList).IsAssignableFrom(props[i].PropertyType)) 
					{
						return true;
					}
				}
			}
			return false;
		}

        /// <summary>
        /// Called when the <see cref="CCustomizedUserControl.m_oDataSource"/> 
        /// has been disposed, resets the <see cref="CCustomizedUserControl.DataSource"/>, 
        /// <see cref="CCustomizedUserControl.DisplayMember"/> properties.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">Event arguments.</param>
		private void DataSourceDisposed(object sender, EventArgs e)
		{
			// Both the source and the display member are cleared once the source is disposed.
			SetDataConnection(null, new BindingMemberInfo(string.Empty), true);
		}

        /// <summary>
        /// Called when the <see cref="m_oDataSource"/> has been initialized.
        /// </summary>
        /// <remarks>
        /// Called when the data source has been initialized.
        /// </remarks>
        /// <param name="sender">The event source.</param>
        /// <param name="e">Event arguments.</param>
		private void DataSourceInitialized(object sender, EventArgs e)
		{
			// refreshExisting forces the reconnect although the source and member are unchanged.
			// The rebind inside marks the source ready if it now reports IsInitialized.
			SetDataConnection(m_oDataSource, m_bmiDisplayMember, true);
		}

        /// <summary>
        /// Called when the binding source data has changed. 
        /// Sets the <see cref="DataSource"/> to support changes into the binding source.
        /// </summary>
        /// <param name="sender">The event source.</param>
        /// <param name="e">Event arguments.</param>
		private void BindingManager_ItemChanged(object sender, ItemChangedEventArgs e)
		{
			if (BindingManager != null)
			{
				// Null arguments (a full reload requested by SetDataConnection) and index -1 (the
				// manager's reset) reload the whole list. Otherwise only the item at e.Index is
				// passed on.
				if (e == null || e.Index < 0)
				{
					SetItemsList(BindingManager.List);
				}
				else
				{
					SetItem(e.Index, BindingManager.List[e.Index]);
				}
			}
		}
        
        /// <summary>
        /// Called when the columns of binding source has changed.
        /// </summary>
        /// <param name="sender">An event source.</param>
        /// <param name="e">Event arguments.</param>
        private void bsBindingSource_BindingSourceChanged(object sender, EventArgs e)
        {
            CBindingSource bsBindingSource = m_oDataSource as CBindingSource;
            // When the display column has gone from the binding source, the member is cleared
            // through the property, which reconnects if the member really changes. The refresh
            // below is then skipped.
            if (bsBindingSource != null && !bsBindingSource.ContainsColumn(m_bmiDisplayMember.BindingField))
            {
                 DisplayMember = null;
                 return;
            }
            SetDataConnection(m_oDataSource, m_bmiDisplayMember, true);
        }
		#endregion

        /// <summary>
        /// Initializes the components of the control.
        /// </summary>
		private void InitializeComponent()
		{
            components = new System.ComponentModel.Container();
			AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		}

        /// <summary>
        /// Sets the specified <see cref="System.Runtime.Serialization.SerializationInfo">SerializationInfo</see>
        /// with information about the control.
        /// </summary>
        /// <param name="info">The <see cref="System.Runtime.Serialization.SerializationInfo">SerializationInfo</see> to populate with data.</param>
        /// <param name="context">The destination <see cref="System.Runtime.Serialization.StreamingContext">StreamingContext</see> for this serialization.</param>
		[
		SecurityPermissionAttribute(SecurityAction.Demand, SerializationFormatter=true)
		]
		public void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			PropertyDescriptorCollection colProps = TypeDescriptor.GetProperties(this);
			XmlIgnoreAttribute xmlignoreAttr = new XmlIgnoreAttribute();
			BrowsableAttribute browsableAttr = new BrowsableAttribute(true);
			Hashtable htProperties = new Hashtable();
			foreach(PropertyDescriptor pd in colProps)
			{
				// Only properties without XmlIgnore whose Browsable attribute is true are saved. A
				// property with no Browsable attribute is compared against its default, which is
				// true, so it is saved as well. Every saved value must itself be serializable by
				// the formatter in use.
				if (!pd.Attributes.Contains(xmlignoreAttr) && 
					pd.Attributes.Contains(browsableAttr))
				{
					htProperties.Add(pd.Name, pd.GetValue(this));
				}
			}

			info.AddValue("Properties", htProperties);
		}

		#region ICustomTypeDescriptor Members

        /// <summary>
        /// <para>
        /// Returns a collection of custom attributes for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// An <see cref="System.ComponentModel.AttributeCollection"/> containing the 
        /// attributes for this object.
        /// </para>
        /// </returns>
        public AttributeCollection GetAttributes()
		{
			return TypeDescriptor.GetAttributes(this, true);
		}
        
        /// <summary>
        /// <para>
        /// Gets the class name for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// The class name of the object, or <see langword="null"/> if the class does not 
        /// have a name.
        /// </para>
        /// </returns>
        public string GetClassName()
		{
			return TypeDescriptor.GetClassName(this, true);
		}

        /// <summary>
        /// <para>
        /// Gets the name for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// The name of the object, or <see langword="null"/> if the object does not have a name.
        /// </para>
        /// </returns>
        public string GetComponentName()
		{
			return TypeDescriptor.GetComponentName(this, true);
		}

        /// <summary>
        /// <para>
        /// Returns a type converter for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// A <see cref="System.ComponentModel.TypeConverter"/> that is the converter for this 
        /// object, or <see langword="null"/> if there is no <see cref="System.ComponentModel.TypeConverter"/> 
        /// for this object.
        /// </para>
        /// </returns>
        public TypeConverter GetConverter()
		{
			return TypeDescriptor.GetConverter(this, true);
		}

        /// <summary>
        /// <para>
        /// Returns the default event for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// An <see cref="System.ComponentModel.EventDescriptor"/> that represents the default event 
        /// for this object, or <see langword="null"/> if this object does not have events.
        /// </para>
        /// </returns>
        public EventDescriptor GetDefaultEvent()
		{
			return TypeDescriptor.GetDefaultEvent(this, true);
		}

        /// <summary>
        /// <para>
        /// Returns the default property for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// A <see cref="System.ComponentModel.PropertyDescriptor"/> that represents the default 
        /// property for this object, or <see langword="null"/> if this object does not have properties.
        /// </para>
        /// </returns>
        public PropertyDescriptor GetDefaultProperty()
		{
			return TypeDescriptor.GetDefaultProperty(this, true);
		}

        /// <summary>
        /// <para>
        /// Returns an editor of the specified type for this instance of a component.
        /// </para>
        /// </summary>
        /// <param name="editorBaseType">
        /// <para>
        /// A <see cref="System.Type"/> that represents the editor for this object.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// An <see cref="object"/> of the specified type that is the editor for this object, or 
        /// <see langword="null"/> if the editor cannot be found.
        /// </para>
        /// </returns>
        public object GetEditor(Type editorBaseType)
		{
			return TypeDescriptor.GetEditor(this, editorBaseType, true);
		}

        /// <summary>
        /// <para>
        /// Returns the events for this instance of a component.
        /// </para>
        /// </summary>
        /// <param name="attributes">
        /// <para>
        /// An array of type <see cref="System.ComponentModel.Attribute"/> that is used as a filter.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// An <see cref="System.ComponentModel.EventDescriptorCollection"/> that represents the filtered 
        /// events for this object.
        /// </para>
        /// </returns>
        public EventDescriptorCollection GetEvents(Attribute[] attributes)
		{
			return TypeDescriptor.GetEvents(this, attributes, true);
		}

        /// <summary>
        /// <para>
        /// Returns events for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// An <see cref="System.ComponentModel.EventDescriptorCollection"/> that represents the 
        /// events for this component instance.
        /// </para>
        /// </returns>
        public EventDescriptorCollection GetEvents()
		{
			return TypeDescriptor.GetEvents(this, true);
		}

        /// <summary>
        /// <para>
        /// Returns the properties for this instance of a component using the attribute array as a filter.
        /// </para>
        /// </summary>
        /// <param name="attributes">
        /// <para>
        /// An array of type <see cref="System.Attribute"/> that is used as a filter.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// A <see cref="System.ComponentModel.PropertyDescriptorCollection"/> that represents the filtered 
        /// properties for this object.
        /// </para>
        /// </returns>
        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
		{
			// Both overloads return the collection from CreatePropertyDescriptorCollection.
			// TypeDescriptor lookups on this instance, including the SizeF and Position
			// write-backs in OnResize and OnLocationChanged, go through it.
			return m_propsCollection;
		}

        /// <summary>
        /// <para>
        /// Returns the properties for this instance of a component.
        /// </para>
        /// </summary>
        /// <returns>
        /// <para>
        /// A <see cref="System.ComponentModel.PropertyDescriptorCollection"/> that represents the properties 
        /// for this component instance.
        /// </para>
        /// </returns>
        public PropertyDescriptorCollection GetProperties()
		{
			return m_propsCollection;
		}

        /// <summary>
        /// <para>
        /// Returns an object that contains the property described by the specified property descriptor.
        /// </para>
        /// </summary>
        /// <param name="pd">
        /// <para>
        /// A <see cref="System.ComponentModel.PropertyDescriptor"/> that represents the property 
        /// whose owner is to be found.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// An <see cref="object"/> that represents the owner of the specified property.
        /// </para>
        /// </returns>
        public object GetPropertyOwner(PropertyDescriptor pd)
		{
			return this;
		}
		#endregion
	}
}
