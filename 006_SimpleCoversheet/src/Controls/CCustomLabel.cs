/*
 * A component-tray entry drawn as an optional image followed by text, always sized to fit both
 * with 2 pixels of padding. Setting Image or changing Text runs FitControl, which resizes the
 * control and repaints it. A click highlights the entry and then raises LabelSelected. Nothing
 * here clears the highlight, so other code has to set Selected back to false.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// Entry of the design surface's component tray: the icon and name of a component that is
	/// not a control. A click selects it and raises <see cref="LabelSelected"/>.
	/// </summary>
	[ToolboxItem(false)]
	public class CCustomLabel : Control
	{
		private const int INT_PADDING = 2;

		private Image m_imgImage;
		private bool m_bSelected;

		public event EventHandler LabelSelected;

		public Image Image
		{
			get { return m_imgImage; }
			set
			{
				m_imgImage = value;
				FitControl();
			}
		}

		public bool Selected
		{
			get { return m_bSelected; }
			set
			{
				// The colours change only on a real change, so assigning the value it already has
				// does nothing.
				if (m_bSelected != value)
				{
					m_bSelected = value;
					BackColor = m_bSelected ? SystemColors.Highlight : SystemColors.Control;
					ForeColor = m_bSelected ? SystemColors.HighlightText : SystemColors.ControlText;
				}
			}
		}

		/// <summary>
		/// Setting Text here raises OnTextChanged and so FitControl, which gives the label its size
		/// from the start.
		/// </summary>
		public CCustomLabel(IComponent component)
		{
			SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
			// The component's site name, or its class name while it has none.
			Text = (component.Site != null) ? component.Site.Name : component.GetType().Name;
		}

		protected override void OnTextChanged(EventArgs e)
		{
			FitControl();
			base.OnTextChanged(e);
		}

		protected override void OnClick(EventArgs e)
		{
			// Selected is set before the event is raised, so handlers already see the entry
			// highlighted.
			Selected = true;
			if (LabelSelected != null)
			{
				LabelSelected(this, EventArgs.Empty);
			}
			base.OnClick(e);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			int x = INT_PADDING;
			if (m_imgImage != null)
			{
				// The image is centred vertically; for example, a 16-pixel image in a 20-pixel
				// control is drawn at y = 2.
				e.Graphics.DrawImage(m_imgImage, x, (Height - m_imgImage.Height) / 2, m_imgImage.Width, m_imgImage.Height);
				x += m_imgImage.Width + INT_PADDING;
			}
			TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(x, 0, Width - x, Height), ForeColor,
				TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
			base.OnPaint(e);
		}

		private void FitControl()
		{
			Size szText = TextRenderer.MeasureText(Text, Font);
			int iImageWidth = (m_imgImage != null) ? m_imgImage.Width + INT_PADDING : 0;
			int iImageHeight = (m_imgImage != null) ? m_imgImage.Height : 0;
			// For example, a 16x16 image and text measuring 40x13 give a width of 16+2+40+4 = 62
			// and a height of max(16,13)+4 = 20.
			Size = new Size(iImageWidth + szText.Width + 2 * INT_PADDING, Math.Max(iImageHeight, szText.Height) + 2 * INT_PADDING);
			Invalidate();
		}
	}
}
