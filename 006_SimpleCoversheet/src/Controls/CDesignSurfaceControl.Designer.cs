using SimpleCoverSheet.Designer.Services;
using SimpleCoversheet.Controls.Localization;
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace SimpleCoversheet.Controls
{
    public class CDesignSurfaceControl : UserControl
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        // <summary>
        // Required method for Designer support - do not modify
        // the contents of this method with the code editor.
        // </summary>
        private void InitializeComponent()
        {
            this.pnlDocumentHostPanel = new SimpleCoversheet.Controls.CScrollablePanel();
            this.fpnlComponents = new System.Windows.Forms.FlowLayoutPanel();
            this.splitMain = new System.Windows.Forms.SplitContainer();
            this.rlrVerticalRuler = new SimpleCoversheet.Controls.CRulerControl();
            this.rlrHorizontalRuler = new SimpleCoversheet.Controls.CRulerControl();
            this.splitMain.Panel1.SuspendLayout();
            this.splitMain.Panel2.SuspendLayout();
            this.splitMain.SuspendLayout();
            this.SuspendLayout();
            //
            // pnlDocumentHostPanel
            //
            this.pnlDocumentHostPanel.AutoSize = true;
            this.pnlDocumentHostPanel.BackColor = System.Drawing.Color.FromArgb(144, 153, 174);
            this.pnlDocumentHostPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlDocumentHostPanel.Location = new System.Drawing.Point(18, 17);
            this.pnlDocumentHostPanel.Name = "pnlDocumentHostPanel";
            this.pnlDocumentHostPanel.Size = new System.Drawing.Size(465, 368);
            this.pnlDocumentHostPanel.TabIndex = 3;
            //
            // fpnlComponents
            //
            this.fpnlComponents.AutoScroll = true;
            this.fpnlComponents.Dock = System.Windows.Forms.DockStyle.Fill;
            this.fpnlComponents.Location = new System.Drawing.Point(0, 0);
            this.fpnlComponents.Name = "fpnlComponents";
            this.fpnlComponents.Size = new System.Drawing.Size(483, 50);
            this.fpnlComponents.TabIndex = 0;
            //
            // splitMain
            //
            this.splitMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitMain.Location = new System.Drawing.Point(0, 0);
            this.splitMain.Name = "splitMain";
            this.splitMain.Orientation = System.Windows.Forms.Orientation.Horizontal;
            //
            // splitMain.Panel1
            //
            this.splitMain.Panel1.Controls.Add(this.pnlDocumentHostPanel);
            this.splitMain.Panel1.Controls.Add(this.rlrVerticalRuler);
            this.splitMain.Panel1.Controls.Add(this.rlrHorizontalRuler);
            //
            // splitMain.Panel2
            //
            this.splitMain.Panel2.Controls.Add(this.fpnlComponents);
            this.splitMain.Size = new System.Drawing.Size(483, 438);
            this.splitMain.SplitterWidth = 3;
            this.splitMain.TabIndex = 4;
            //
            // rlrVerticalRuler
            //
            this.rlrVerticalRuler.ActualSize = true;
            this.rlrVerticalRuler.BackColor = System.Drawing.SystemColors.Control;
            this.rlrVerticalRuler.DivisionMarkFactor = 5;
            this.rlrVerticalRuler.Divisions = 5;
            this.rlrVerticalRuler.Dock = System.Windows.Forms.DockStyle.Left;
            this.rlrVerticalRuler.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.rlrVerticalRuler.ForeColor = System.Drawing.SystemColors.WindowText;
            this.rlrVerticalRuler.Location = new System.Drawing.Point(0, 17);
            this.rlrVerticalRuler.MajorInterval = 100;
            this.rlrVerticalRuler.MiddleMarkFactor = 3;
            this.rlrVerticalRuler.MouseTrackingOn = false;
            this.rlrVerticalRuler.Name = "rlrVerticalRuler";
            this.rlrVerticalRuler.Orientation = SimpleCoversheet.Controls.enumOrientation.orVertical;
            this.rlrVerticalRuler.RulerAlignment = SimpleCoversheet.Controls.enumRulerAlignment.raTopOrLeft;
            this.rlrVerticalRuler.RulerBackColor = System.Drawing.SystemColors.Window;
            this.rlrVerticalRuler.ScaleMode = System.Drawing.GraphicsUnit.Millimeter;
            this.rlrVerticalRuler.Size = new System.Drawing.Size(18, 368);
            this.rlrVerticalRuler.StartPadding = 0;
            this.rlrVerticalRuler.StartValue = 0;
            this.rlrVerticalRuler.TabIndex = 1;
            this.rlrVerticalRuler.TargetPanel = null;
            this.rlrVerticalRuler.Text = "cRulerControl2";
            this.rlrVerticalRuler.VerticalNumbers = true;
            this.rlrVerticalRuler.ZoomFactor = 1F;
            //
            // rlrHorizontalRuler
            //
            this.rlrHorizontalRuler.ActualSize = true;
            this.rlrHorizontalRuler.BackColor = System.Drawing.SystemColors.Control;
            this.rlrHorizontalRuler.DivisionMarkFactor = 5;
            this.rlrHorizontalRuler.Divisions = 5;
            this.rlrHorizontalRuler.Dock = System.Windows.Forms.DockStyle.Top;
            this.rlrHorizontalRuler.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.rlrHorizontalRuler.ForeColor = System.Drawing.SystemColors.WindowText;
            this.rlrHorizontalRuler.Location = new System.Drawing.Point(0, 0);
            this.rlrHorizontalRuler.MajorInterval = 100;
            this.rlrHorizontalRuler.MiddleMarkFactor = 3;
            this.rlrHorizontalRuler.MouseTrackingOn = false;
            this.rlrHorizontalRuler.Name = "rlrHorizontalRuler";
            this.rlrHorizontalRuler.Orientation = SimpleCoversheet.Controls.enumOrientation.orHorizontal;
            this.rlrHorizontalRuler.RulerAlignment = SimpleCoversheet.Controls.enumRulerAlignment.raBottomOrRight;
            this.rlrHorizontalRuler.RulerBackColor = System.Drawing.SystemColors.Window;
            this.rlrHorizontalRuler.ScaleMode = System.Drawing.GraphicsUnit.Millimeter;
            this.rlrHorizontalRuler.Size = new System.Drawing.Size(483, 17);
            this.rlrHorizontalRuler.StartPadding = 0;
            this.rlrHorizontalRuler.StartValue = 0;
            this.rlrHorizontalRuler.TabIndex = 0;
            this.rlrHorizontalRuler.TargetPanel = null;
            this.rlrHorizontalRuler.Text = "cRulerControl1";
            this.rlrHorizontalRuler.VerticalNumbers = false;
            this.rlrHorizontalRuler.ZoomFactor = 1F;
            //
            // CDesignSurfaceControl
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.splitMain);
            this.Name = "CDesignSurfaceControl";
            this.Size = new System.Drawing.Size(483, 438);
            this.splitMain.Panel1.ResumeLayout(false);
            this.splitMain.Panel1.PerformLayout();
            this.splitMain.Panel2.ResumeLayout(false);
            this.splitMain.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        private CRulerControl rlrHorizontalRuler;
        private CRulerControl rlrVerticalRuler;
        private CScrollablePanel pnlDocumentHostPanel;
        private FlowLayoutPanel fpnlComponents;
        private SplitContainer splitMain;

        #region Properties

        private EVisibleRulers m_evrVisibleRulers;

        [DefaultValue(typeof(Color), STR_DEFAULT_THIS_BACKCOLOR)]
        public override Color BackColor
        {
            get
            {
                return base.BackColor;
            }
            set
            {
                base.BackColor = value;
            }
        }

        [Browsable(true)]
        [DefaultValue(INT_DEFAULT_VISIBLERULERS)]
        public EVisibleRulers VisibleRulers
        {
            get
            {
                return m_evrVisibleRulers;
            }
            set
            {
                if (m_evrVisibleRulers != value)
                {
                    SetRulersVisibility(value);
                }
            }
        }
        [DefaultValue(typeof(Color), STR_DEFAULT_HOSTPANEL_BACKCOLOR)]
        public Color DocumentHostPanelBackColor
        {
            get
            {
                return pnlDocumentHostPanel.BackColor;
            }
            set
            {
                pnlDocumentHostPanel.BackColor = value;
            }
        }
        [DefaultValue(INT_DEFAULT_MEASUREUNITS)]
        public GraphicsUnit MeasureUnits
        {
            get
            {
                return rlrHorizontalRuler.ScaleMode;
            }
            set
            {
                rlrHorizontalRuler.ScaleMode = rlrVerticalRuler.ScaleMode = value;
            }
        }
        private Panel m_pnlDesignPanel;
        [Browsable(false)]
        public Panel DesignPanel
        {
            get
            {
                return m_pnlDesignPanel;
            }
            set
            {
                if (m_pnlDesignPanel != value)
                {
                    if (value != null)
                    {
                        pnlDocumentHostPanel.Controls.Remove(m_pnlDesignPanel);
                        pnlDocumentHostPanel.Controls.Add(value);
                    }

                    m_pnlDesignPanel = value;

                    rlrHorizontalRuler.TargetPanel = rlrVerticalRuler.TargetPanel = m_pnlDesignPanel;

                    if (m_pnlDesignPanel == null)
                        SetRulersVisibility(EVisibleRulers.scsVisibleNone);
                }
            }
        }
        [Browsable(false)]
        public Panel DocumentHostPanel
        {
            get
            {
                return this.pnlDocumentHostPanel;
            }
        }
        public bool MouseTrackingOn
        {
            get
            {
                return rlrHorizontalRuler.MouseTrackingOn;
            }
            set
            {
                rlrHorizontalRuler.MouseTrackingOn = rlrVerticalRuler.MouseTrackingOn = value;
            }
        }
        private System.ComponentModel.Design.ISelectionService m_svcSelectionService = null;
        private bool m_bHandleEvents = true;
        private System.Collections.Generic.Dictionary<System.ComponentModel.IComponent, CCustomLabel> m_dicComponents =
            new System.Collections.Generic.Dictionary<System.ComponentModel.IComponent, CCustomLabel>();
        public System.ComponentModel.IComponent[] SelectedComponents
        {
            get
            {
                System.ComponentModel.IComponent[] c = new System.ComponentModel.IComponent[m_dicComponents.Count];

                m_dicComponents.Keys.CopyTo(c, 0);

                return c;
            }
        }
        public Panel ComponentsPanel
        {
            get
            {
                return this.fpnlComponents;
            }
        }

        private bool m_bShowComponentsPanel;

        public bool ShowComponentsPanel
        {
            get
            {
                return m_bShowComponentsPanel;
            }
            set
            {
                m_bShowComponentsPanel = value;
                OnShowComponentsPanelChanged();
            }
        }
        #endregion
        #region Methods

        #region Constructor

        public CDesignSurfaceControl()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            // Add any initialization after the InitializeComponent() call
            SetDefaults();
        }

        #endregion
        #region Public
        public void SetDesignersHost(System.ComponentModel.Design.IDesignerHost host)
        {
            if (host != null)
            {
                System.ComponentModel.Design.IComponentChangeService svcComponentChangeService = host.GetService(typeof(System.ComponentModel.Design.IComponentChangeService)) as System.ComponentModel.Design.IComponentChangeService;

                svcComponentChangeService.ComponentAdded += new System.ComponentModel.Design.ComponentEventHandler(svcComponentChangeService_ComponentAdded);
                svcComponentChangeService.ComponentRemoved += new System.ComponentModel.Design.ComponentEventHandler(svcComponentChangeService_ComponentRemoved);
                svcComponentChangeService.ComponentRename += new System.ComponentModel.Design.ComponentRenameEventHandler(svcComponentChangeService_ComponentRename);

                m_svcSelectionService = host.GetService(typeof(System.ComponentModel.Design.ISelectionService)) as System.ComponentModel.Design.ISelectionService;
                m_svcSelectionService.SelectionChanged += new System.EventHandler(svcSelectionService_SelectionChanged);

                ShowComponentsPanel = true;

                //Add any controls already in the container.
                foreach (System.ComponentModel.Component component in host.Container.Components)
                {
                    AddComponent(component);
                }

                //VISIBLE SELECTION OVERLAY
                SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService svcSelectionUIOverlayService = host.GetService(typeof(ISelectionUIOverlayService)) as SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService;
                if (svcSelectionUIOverlayService != null)
                {
                    svcSelectionUIOverlayService.Listeners = new System.Windows.Forms.Control[]{ rlrHorizontalRuler, 
                                                                                                rlrVerticalRuler}; 
                }
            }
            else
            {
                ShowComponentsPanel = false;

                m_svcSelectionService = null;

                fpnlComponents.Controls.Clear();
                m_dicComponents.Clear();
            }
        }
        #endregion
        #region Protected

        /// <summary>
        /// Shows or collapses the components panel after the value
        /// of the <see cref="ShowComponentsPanel"/> property has been changed.
        /// </summary>
        protected virtual void OnShowComponentsPanelChanged()
        {
            if (m_bShowComponentsPanel && fpnlComponents.Controls.Count > 0)
            {
                splitMain.Panel2Collapsed = false;
            }
            else
            {
                splitMain.Panel2Collapsed = true;
            }
        }
        #endregion
        #region Private

        #region Events

        private void svcSelectionService_SelectionChanged(object sender, EventArgs e)
        {
            if (!m_bHandleEvents)
                return;

            if (m_svcSelectionService == null)
                return;

            try
            {
                m_bHandleEvents = false;

                ClearSelection();

                CCustomLabel selectedLabel = null;
                System.ComponentModel.IComponent component;

                foreach (object o in m_svcSelectionService.GetSelectedComponents())
                {
                    component = o as System.ComponentModel.IComponent;

                    if (!(component is System.Windows.Forms.Control))
                    {
                        if (m_dicComponents.TryGetValue(component, out selectedLabel))
                        {
                            selectedLabel.Selected = true;
                        }
                    }

                }
            }
            finally
            {
                m_bHandleEvents = true;
            }
        }

        private void ClearSelection()
        {
            System.Collections.Generic.IEnumerator<CCustomLabel> labels = m_dicComponents.Values.GetEnumerator();

            try
            {
                while (labels.MoveNext())
                {
                    if (labels.Current != null)
                    {
                        labels.Current.Selected = false;
                    }
                }
            }
            finally
            {
                labels.Dispose();
            }
        }

        private void svcComponentChangeService_ComponentAdded(object sender, System.ComponentModel.Design.ComponentEventArgs e)
        {
            AddComponent(e.Component);
        }

        private void svcComponentChangeService_ComponentRemoved(object sender, System.ComponentModel.Design.ComponentEventArgs e)
        {
            RemoveComponent(e.Component);
        }

        private void svcComponentChangeService_ComponentRename(object sender, System.ComponentModel.Design.ComponentRenameEventArgs e)
        {
            System.ComponentModel.IComponent component = e.Component as System.ComponentModel.IComponent;

            if (component == null)
            {
                throw new ArgumentException("Unexpected error.");
            }

            if (!(component is System.Windows.Forms.Control))
            {
                CCustomLabel label = null;

                if (m_dicComponents.TryGetValue(component, out label))
                {
                    label.Text = e.NewName;
                }
            }
        }

        private void ComponentLabelSelected(object sender, EventArgs e)
        {
            CCustomLabel currentLabel = sender as CCustomLabel;

            if (currentLabel != null)
            {
                if (m_bHandleEvents)
                {
                    //Find the component related to this label
                    System.ComponentModel.IComponent componentRelatedToLabel = null;

                    foreach (System.Collections.Generic.KeyValuePair<System.ComponentModel.IComponent, CCustomLabel> kp in m_dicComponents)
                    {
                        if (kp.Value == currentLabel)
                        {
                            componentRelatedToLabel = kp.Key;
                            break;
                        }
                    }

                    //SELECT THE COMPONENT!!!
                    m_svcSelectionService.SetSelectedComponents(new object[] { componentRelatedToLabel });
                }
            }

        }
        #endregion

        #region Support Methods

        private void AddComponent(System.ComponentModel.IComponent component)
        {
            if (component == null)
            {
                throw new ArgumentNullException("Input argument 'component' could not be null.");
            }

            if (!(component is System.Windows.Forms.Control))
            {
                CCustomLabel label = new CCustomLabel(component);

                label.LabelSelected += new System.EventHandler(ComponentLabelSelected);

                System.Drawing.ToolboxBitmapAttribute imgAtt = new System.Drawing.ToolboxBitmapAttribute(component.GetType());
                System.Drawing.ToolboxBitmapAttribute[] atts = (System.Drawing.ToolboxBitmapAttribute[])component.GetType().GetCustomAttributes(typeof(System.Drawing.ToolboxBitmapAttribute), false);

                System.Drawing.Image img = null;

                if (atts.Length == 1)
                {
                    img = atts[0].GetImage(component, false);
                }
                else
                {
                    img = imgAtt.GetImage(component, false);
                }

                label.Image = img;

                m_dicComponents.Add(component, label);
                fpnlComponents.Controls.Add(label);
                ShowComponentsPanel = true;
            }

        }

        private void RemoveComponent(System.ComponentModel.IComponent component)
        {
            if (component == null)
            {
                throw new ArgumentNullException(String.Format(ControlsLocalizer.Error_InputParameterCouldNotBeNull, "component"));
            }

            if (!(component is System.Windows.Forms.Control))
            {
                CCustomLabel label = null;
                if (m_dicComponents.TryGetValue(component, out label))
                {
                    RemoveComponentLabel(label);
                    m_dicComponents.Remove(component);
                }
            }
        }
        
        private void RemoveComponentLabel(CCustomLabel labelToRemove)
        {
            if (labelToRemove == null)
            {
                throw new ArgumentNullException(String.Format(ControlsLocalizer.Error_InputParameterCouldNotBeNull, "labelToRemove"));
            }

            fpnlComponents.Controls.Remove(labelToRemove);
            labelToRemove.Dispose();

            if (fpnlComponents.Controls.Count == 0)
            {
                ShowComponentsPanel = false;
            }
        }

        private void SetRulersVisibility(EVisibleRulers visibleRulers)
        {
            switch (visibleRulers)
            {
                case EVisibleRulers.scsVisibleBoth:
                    rlrHorizontalRuler.Visible = true;
                    rlrVerticalRuler.Visible = true;
                    break;
                case EVisibleRulers.scsVisibleHorizontal:
                    rlrHorizontalRuler.Visible = true;
                    rlrVerticalRuler.Visible = false;
                    break;
                case EVisibleRulers.scsVisibleVertical:
                    rlrHorizontalRuler.Visible = false;
                    rlrVerticalRuler.Visible = true;
                    break;
                case EVisibleRulers.scsVisibleNone:
                    rlrHorizontalRuler.Visible = false;
                    rlrVerticalRuler.Visible = false;
                    break;
                default:
                    throw new NotSupportedException("Unsupported type of rulers visibility");
            }

            m_evrVisibleRulers = visibleRulers;

            if (m_evrVisibleRulers == EVisibleRulers.scsVisibleBoth)
            {
                rlrHorizontalRuler.StartPadding = rlrVerticalRuler.Width;
            }
        }


        private void SetDefaults()
        {
            pnlDocumentHostPanel.BackColor = (Color)this.GetValue(typeof(Color), CDesignSurfaceControl.STR_DEFAULT_HOSTPANEL_BACKCOLOR);
            this.BackColor = (Color)this.GetValue(typeof(SystemColors), CDesignSurfaceControl.STR_DEFAULT_THIS_BACKCOLOR);
            SetRulersVisibility(EVisibleRulers.scsVisibleNone);
            rlrVerticalRuler.ScaleMode = rlrHorizontalRuler.ScaleMode = (System.Drawing.GraphicsUnit)CDesignSurfaceControl.INT_DEFAULT_MEASUREUNITS;
            rlrVerticalRuler.TargetPanel = rlrHorizontalRuler.TargetPanel = this.pnlDocumentHostPanel;
            splitMain.Panel2Collapsed = true;
        }

        private object GetValue(System.Type type, string propertyName)
        {
            object value = null;

            try
            {
                System.ComponentModel.TypeConverter conv = System.ComponentModel.TypeDescriptor.GetConverter(type);
                
                bool canConvertFromString = conv.CanConvertFrom(typeof(string));

                if (canConvertFromString)
                {
                    value = conv.ConvertFromInvariantString(propertyName);
                }
                else
                {
                    System.Reflection.PropertyInfo prop = type.GetProperty(propertyName);
                    value = prop.GetValue(type, null);
                }

            }
            catch (Exception)
            {
            }

            return value;
        }
        #endregion

        #endregion

        #endregion

        private const string STR_DEFAULT_HOSTPANEL_BACKCOLOR = "144,153,174";
        private const string STR_DEFAULT_THIS_BACKCOLOR = "Control";

        private const int INT_DEFAULT_VISIBLERULERS = 0;
        private const int INT_DEFAULT_MEASUREUNITS = 2;
        private const bool BOOL_DEFAULT_COMPONENTPANEL_VISIBILITY = false;

    }
}
