/*
 * A user control that wraps one inner PictureBox docked to fill it, forwards image and appearance
 * properties to that box, and resizes itself to match it. It serializes by gathering property
 * values through TypeDescriptor into a count plus parallel key and value arrays. It restores them
 * the reverse way: the deserialization constructor only stores the SerializationInfo, and
 * OnDeserialization later reads the three entries back and assigns each value through the matching
 * property descriptor. The inner box's Resize event drives FitControl, so size flows from the
 * inner box out to this control.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using System.Collections;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using SimpleCoversheet.Controls.Utils;

namespace SimpleCoversheet.Controls
{
    [Serializable]
    [CDisplayName("Picture box")]
    [ToolboxBitmap(typeof(PictureBox))]
    [ToolboxItem(true)]
    public class CCustomizedPictureBox :
        CCustomizedUserControl, INotifyPropertyChanged, ISerializable, IDeserializationCallback
    {
        #region "Attributes"

        /// <summary>
        /// Set only by the deserialization constructor and read in OnDeserialization, so that
        /// callback depends on the constructor having run first; it stays null for instances built
        /// with the parameterless constructor.
        /// </summary>
        SerializationInfo m_siSerializationInfo;

        private IContainer components;

        private PictureBox m_pbPictureBox;

        #endregion

        #region "Properties"
       
        /// <summary>
        /// Hidden from the property grid, and because GetObjectData keeps only browsable
        /// properties, AutoSize is also left out of the serialized set.
        /// </summary>
        [Browsable(false)]
        public override bool AutoSize
        {
            get { return base.AutoSize; }
            set { base.AutoSize = value; }
        }

        /// <summary>
        /// Marked non-browsable, so the inner control itself is never written by GetObjectData;
        /// only the forwarded properties below are.
        /// </summary>
        [Browsable(false)]
        public PictureBox PictureBox
        {
            get { return m_pbPictureBox; }
        }

        [Category("Appearance")]
        public Image BackgroundImage
        {
            get { return m_pbPictureBox.BackgroundImage; }
            set { m_pbPictureBox.BackgroundImage = value; }
        }

        [Category("Appearance")]
        public ImageLayout BackgroundImageLayout
        {
            get { return m_pbPictureBox.BackgroundImageLayout; }
            set { m_pbPictureBox.BackgroundImageLayout = value; }
        }

        [Category("Appearance")]
        public BorderStyle BorderStyle
        {
            get { return m_pbPictureBox.BorderStyle; }
            set { m_pbPictureBox.BorderStyle = value; }
        }

        [Category("Appearance")]
        public Image Image
        {
            get { return m_pbPictureBox.Image; }
            set { m_pbPictureBox.Image = value; }
        }

        [Category("Appearance")]
        public Image ErrorImage
        {
            get { return m_pbPictureBox.ErrorImage; }
            set { m_pbPictureBox.ErrorImage = value; }
        }

        [Category("Appearance")]
        public string ImageLocation
        {
            get { return m_pbPictureBox.ImageLocation; }
            set { m_pbPictureBox.ImageLocation = value; }
        }

        [Category("Appearance")]
        public Image InitialImage
        {
            get { return m_pbPictureBox.InitialImage; }
            set { m_pbPictureBox.InitialImage = value; }
        }

        /// <summary>
        /// The inner box is touched only on a real change. Switching to AutoSize mode also turns on
        /// this control's AutoSize, but switching away from it leaves AutoSize as it was.
        /// </summary>
        [Category("Layout")]
        public PictureBoxSizeMode SizeMode
        {
            get { return m_pbPictureBox.SizeMode; }
            set
            {
                if (m_pbPictureBox.SizeMode != value)
                {
                    m_pbPictureBox.SizeMode = value;

                    if (m_pbPictureBox.SizeMode == PictureBoxSizeMode.AutoSize)                    
                        AutoSize = true;                    
                }
            }
        }
                
        #endregion

        #region "Constructors"

        /// <summary>
        /// The child box is created first, then AutoSize is forced off so the control starts at a
        /// fixed size until SizeMode is set to AutoSize.
        /// </summary>
        public CCustomizedPictureBox()
        {
            InitializeComponent();

            AutoSize = false;
        }

        /// <summary>
        /// Chaining to this() builds the inner box before any property is restored, since the
        /// forwarded setters write straight into it.
        /// </summary>
        public CCustomizedPictureBox(SerializationInfo si, StreamingContext context)
            : this()
        {
            m_siSerializationInfo = si;
        }

        #endregion

        #region "ISerializable members"

        /// <summary>
        /// The table is rebuilt by pairing index i of the keys with index i of the values, up to
        /// the stored count. A key that is not a non-empty string throws SerializationException,
        /// and a name not found among this instance's properties is skipped silently.
        /// </summary>
        void IDeserializationCallback.OnDeserialization(object sender)
        {
            PropertyDescriptorCollection templatePropertyDescriptors =
                TypeDescriptor.GetProperties(this);

            int itemsCount = m_siSerializationInfo.GetInt32("PictureBox_ItemsCount");

            object[] propertyKeys = (object[])m_siSerializationInfo.GetValue("PictureBox_Keys", typeof(object[]));

            object[] propertyValues = (object[])m_siSerializationInfo.GetValue("PictureBox_Values", typeof(object[]));

            Hashtable deserializedProperties = new Hashtable();

            for (int i = 0; i < itemsCount; i++)
            {
                deserializedProperties.Add(propertyKeys[i], propertyValues[i]);
            }

            // With zero stored items nothing is assigned and the control keeps its constructor
            // defaults.
            if (deserializedProperties.Count > 0 & !(deserializedProperties == null))
            {
                foreach (DictionaryEntry deserializedProperty in deserializedProperties)
                {
                    string propertyName = deserializedProperty.Key as string;
                    object propertyValue = deserializedProperty.Value;

                    if (string.IsNullOrEmpty(propertyName))
                        throw new SerializationException("CouldNotGetPropertyNameToDeserialize");

                    PropertyDescriptor propDesc =
                        templatePropertyDescriptors.Find(propertyName, false);

                    if (propDesc != null)
                    {
                        propDesc.SetValue(this, propertyValue);
                    }
                }
            }
        }

        /// <summary>
        /// Properties are kept unless they carry XmlIgnore or are marked Browsable(false);
        /// properties with no Browsable attribute count as browsable.
        /// </summary>
        void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
        {
            PropertyDescriptorCollection propertyDescriptors =
                TypeDescriptor.GetProperties(this);

            XmlIgnoreAttribute xmlIgnoreMarker = new XmlIgnoreAttribute();

            BrowsableAttribute browsableMarker = new BrowsableAttribute(true);

            Hashtable serializableProperties = new Hashtable();

            foreach (PropertyDescriptor property in propertyDescriptors)
            {
                if (!(property.Attributes.Contains(xmlIgnoreMarker))
                    && property.Attributes.Contains(browsableMarker))
                {
                    // Just for assing the value (otherwise the property will not be serializable)
                    property.GetValue(this);

                    serializableProperties.Add(property.Name, property.GetValue(this));
                }
            }

            // Hashtable enumeration order is unspecified, so keys and values are copied in one
            // shared pass to keep each name at the same index as its value.
            object[] propertyKeys = new object[serializableProperties.Count];
            object[] propertyValues = new object[serializableProperties.Count];

            int i = 0;
            foreach (DictionaryEntry serializableProperty in serializableProperties)
            {
                propertyKeys[i] = serializableProperty.Key;
                propertyValues[i] = serializableProperty.Value;
                i++;
            }

            // These three entry names must match the ones read in OnDeserialization.
            info.AddValue("PictureBox_ItemsCount", serializableProperties.Count);
            info.AddValue("PictureBox_Keys", propertyKeys);
            info.AddValue("PictureBox_Values", propertyValues);
        }

        #endregion

        #region "Events"

        private void m_pbPictureBox_Resize(object sender, System.EventArgs e)
        {
            FitControl();
        }

        #endregion

        #region "Methods"

        /// <summary>
        /// Copies the inner box's size to the control; for example, an inner resize to 200x100
        /// makes the control 200x100.
        /// </summary>
        private void FitControl()
        {
            Size = m_pbPictureBox.Size;
        }

        /// <summary>
        /// Releases the designer component container before the base control disposes.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region "Component Designer generated code"

        /// <summary>
        /// Designer-generated setup: the box fills the control, starts at 150x150 and has its
        /// Resize event wired to FitControl, with BeginInit/EndInit and Suspend/ResumeLayout
        /// bracketing the changes.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(CCustomizedPictureBox));
            this.m_pbPictureBox = new PictureBox();
            ((ISupportInitialize)(this.m_pbPictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // m_pbPictureBox
            // 
            this.m_pbPictureBox.Dock = DockStyle.Fill;
            this.m_pbPictureBox.Location = new Point(0, 0);
            this.m_pbPictureBox.Name = "m_pbPictureBox";
            this.m_pbPictureBox.Size = new Size(150, 150);
            this.m_pbPictureBox.TabIndex = 0;
            this.m_pbPictureBox.TabStop = false;
            this.m_pbPictureBox.Resize += new System.EventHandler(this.m_pbPictureBox_Resize);
            // 
            // CCustomizedPictureBox
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.Controls.Add(this.m_pbPictureBox);
            ((ISupportInitialize)(this.m_pbPictureBox)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion
    }
}
