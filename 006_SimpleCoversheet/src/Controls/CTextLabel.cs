/*
 * A user control that wraps one docked Label, exposes the label's Text as its own, and keeps the
 * two sizes in step. Both the label's and the control's Resize events go to FitControl. With
 * AutoSize on, the control grows to the label plus padding. With AutoSize off, the label is sized
 * to the control's display area. XML serialization goes through SerializeHelper, and ReadXml
 * passes it four property names. DataSource and DisplayMember are hidden from the property grid,
 * and in design mode a dashed border marks the control's bounds.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;

using Neodynamic.WinControls.BarcodeProfessional;

using SimpleCoversheet.Controls.Utils;


namespace SimpleCoversheet.Controls
{
	[
	ToolboxBitmap(typeof(System.Windows.Forms.Label))
	]
	[CCustomClassName("ClassName_CText")]
	[CDisplayName("Text")]
	public class CTextLabel : CCustomizedUserControl, IXmlSerializable
	{
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Label lblText;

		[
		Browsable(true)
		]
		public override string Text
		{
			get
			{
				return this.lblText.Text;
			}
			set
			{
				this.lblText.Text = value;
			}
		}
		
		public override bool AutoSize
		{
			get
			{
				return base.AutoSize;
			}
			set
			{
				base.AutoSize = value;
			}
		}

		[
		Browsable(false)
		]
		public override object DataSource
		{
			get
			{
				return base.DataSource;
			}
			set
			{
				base.DataSource = value;
			}
		}

		[
		Browsable(false)
		]
		public override string DisplayMember
		{
			get
			{
				return base.DisplayMember;
			}
			set
			{
				base.DisplayMember = value;
			}
		}

		private BorderStyle BorderStyle
		{
			get
			{
				return base.BorderStyle;
			}
		}

		public CTextLabel()
		{
			InitializeComponent();
			this.Padding = new Padding(1, 1, 1, 1);
			// Runs the fit once by hand so that the first size already matches the label and the
			// new padding, without waiting for a resize event.
			lblText_Resize(lblText, EventArgs.Empty);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			// The dashed outline is drawn only in the designer, so the control can still be seen
			// and selected when its text is empty; at run time no border is drawn.
			if (this.DesignMode)
			{
				ControlPaint.DrawBorder(e.Graphics, new Rectangle(Point.Empty, this.Size),
					Color.Black, ButtonBorderStyle.Dashed);
			}

			base.OnPaint(e);
		}

		protected override void OnAutoSizeChanged(EventArgs e)
		{
			// AutoSize can change before InitializeComponent has created lblText. While lblText is
			// null, the change is not copied to the label and base.OnAutoSizeChanged is not
			// raised.
			if (lblText != null)
			{
				lblText.AutoSize = base.AutoSize;
				base.OnAutoSizeChanged(e);
			}
		}

		private void lblText_Resize(object sender, EventArgs e)
		{
			FitControl();
		}

		private void CTextLabel_Resize(object sender, EventArgs e)
		{
			FitControl();
		}

		private void FitControl()
		{
			if (this.AutoSize)
			{
				// Padding.Horizontal and Padding.Vertical are the sums of both sides. With the
				// default 28x13 label and the padding of 1 set in the constructor, the control
				// becomes 30x15.
				this.Size = lblText.Size + new Size(Padding.Horizontal, Padding.Vertical);
			}
			else
			{
				// DisplayRectangle is the client area minus padding, so the label fills the
				// control inside its 1-pixel margin.
				lblText.Size = DisplayRectangle.Size;
			}
		}

		public XmlSchema GetSchema()
		{
			return null;
		}

		public void ReadXml(XmlReader reader)
		{
			SerializeHelper.DeserializeProperties(reader, this, new string[] {"MeasureUnits",
				"IterateOnDataAccess", "IterationOrderValue", "FormatString"});
		}

		public void WriteXml(XmlWriter writer)
		{
			SerializeHelper.SerializeProperties(writer, this);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CTextLabel));
			this.lblText = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// lblText
			// 
			this.lblText.AutoSize = true;
			this.lblText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblText.Location = new System.Drawing.Point(0, 0);
			this.lblText.Name = "lblText";
			this.lblText.Size = new System.Drawing.Size(28, 13);
			this.lblText.TabIndex = 0;
			this.lblText.Text = "Text";
			this.lblText.Resize += new System.EventHandler(this.lblText_Resize);
			// 
			// CTextLabel
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.Controls.Add(this.lblText);
			this.Name = "CTextLabel";
			this.Position = ((System.Drawing.PointF)(resources.GetObject("$this.Position")));
			this.Resize += new System.EventHandler(this.CTextLabel_Resize);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
