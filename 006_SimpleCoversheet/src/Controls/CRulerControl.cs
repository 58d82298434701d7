/*
 * Draws a measuring scale whose zero follows the on-screen position of a target panel. One major
 * interval is 10 mm, 1 inch, or MajorInterval in the scale's own unit for any other ScaleMode.
 * CUtils.Convert turns it into pixels at the graphics DPI, or at 96 when ActualSize is false, and
 * the result is multiplied by ZoomFactor. Every property setter stores its value and invalidates
 * the control. TargetPanel hooks the panel's Move, Resize and MouseMove events, so the ruler
 * repaints when the panel shifts and, with tracking on, draws a red line under the mouse.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// Direction in which a ruler runs.
	/// </summary>
	public enum enumOrientation
	{
		orHorizontal,
		orVertical
	}

	/// <summary>
	/// Edge of the ruler from which its marks are drawn.
	/// </summary>
	public enum enumRulerAlignment
	{
		raTopOrLeft,
		raBottomOrRight
	}

	/// <summary>
	/// Ruler beside the design surface. A numbered major mark stands every 10 mm, every inch or
	/// every <see cref="MajorInterval"/> pixels (by <see cref="ScaleMode"/>), split into
	/// <see cref="Divisions"/> parts; zero lies on the edge of the <see cref="TargetPanel"/>.
	/// </summary>
	[ToolboxItem(false)]
	public class CRulerControl : Control
	{
		private bool m_bActualSize = true;
		private int m_iDivisionMarkFactor = 5;
		private int m_iDivisions = 5;
		private int m_iMajorInterval = 100;
		private int m_iMiddleMarkFactor = 3;
		private bool m_bMouseTrackingOn;
		private enumOrientation m_eOrientation = enumOrientation.orHorizontal;
		private enumRulerAlignment m_eRulerAlignment = enumRulerAlignment.raBottomOrRight;
		private Color m_clrRulerBackColor = SystemColors.Window;
		private GraphicsUnit m_guScaleMode = GraphicsUnit.Millimeter;
		private int m_iStartPadding;
		private double m_dStartValue;
		private Panel m_pnlTargetPanel;
		private bool m_bVerticalNumbers;
		private float m_fZoomFactor = 1F;
		/// <summary>
		/// A value of -1 means there is no tracked position; the MouseTrackingOn setter resets it
		/// so that a stale line is not drawn.
		/// </summary>
		private int m_iMousePosition = -1;

		#region Properties
		[DefaultValue(true)]
		public bool ActualSize { get { return m_bActualSize; } set { m_bActualSize = value; Invalidate(); } }

		[DefaultValue(5)]
		public int DivisionMarkFactor { get { return m_iDivisionMarkFactor; } set { m_iDivisionMarkFactor = Math.Max(1, value); Invalidate(); } }

		[DefaultValue(5)]
		public int Divisions { get { return m_iDivisions; } set { m_iDivisions = Math.Max(1, value); Invalidate(); } }

		[DefaultValue(100)]
		public int MajorInterval { get { return m_iMajorInterval; } set { m_iMajorInterval = Math.Max(1, value); Invalidate(); } }

		[DefaultValue(3)]
		public int MiddleMarkFactor { get { return m_iMiddleMarkFactor; } set { m_iMiddleMarkFactor = Math.Max(1, value); Invalidate(); } }

		[DefaultValue(false)]
		public bool MouseTrackingOn { get { return m_bMouseTrackingOn; } set { m_bMouseTrackingOn = value; m_iMousePosition = -1; Invalidate(); } }

		public enumOrientation Orientation { get { return m_eOrientation; } set { m_eOrientation = value; Invalidate(); } }

		public enumRulerAlignment RulerAlignment { get { return m_eRulerAlignment; } set { m_eRulerAlignment = value; Invalidate(); } }

		public Color RulerBackColor { get { return m_clrRulerBackColor; } set { m_clrRulerBackColor = value; Invalidate(); } }

		public GraphicsUnit ScaleMode { get { return m_guScaleMode; } set { m_guScaleMode = value; Invalidate(); } }

		[DefaultValue(0)]
		public int StartPadding { get { return m_iStartPadding; } set { m_iStartPadding = value; Invalidate(); } }

		public double StartValue { get { return m_dStartValue; } set { m_dStartValue = value; Invalidate(); } }

		[DefaultValue(null)]
		public Panel TargetPanel
		{
			get { return m_pnlTargetPanel; }
			set
			{
				// Assigning the same panel again returns here, so its handlers are not subscribed
				// twice.
				if (m_pnlTargetPanel == value)
					return;
				// The old panel's handlers are removed first, so a replaced panel no longer
				// repaints this ruler.
				if (m_pnlTargetPanel != null)
				{
					m_pnlTargetPanel.Move -= new EventHandler(TargetPanel_Changed);
					m_pnlTargetPanel.Resize -= new EventHandler(TargetPanel_Changed);
					m_pnlTargetPanel.MouseMove -= new MouseEventHandler(TargetPanel_MouseMove);
				}
				m_pnlTargetPanel = value;
				if (m_pnlTargetPanel != null)
				{
					m_pnlTargetPanel.Move += new EventHandler(TargetPanel_Changed);
					m_pnlTargetPanel.Resize += new EventHandler(TargetPanel_Changed);
					m_pnlTargetPanel.MouseMove += new MouseEventHandler(TargetPanel_MouseMove);
				}
				Invalidate();
			}
		}

		[DefaultValue(false)]
		public bool VerticalNumbers { get { return m_bVerticalNumbers; } set { m_bVerticalNumbers = value; Invalidate(); } }

		[DefaultValue(1F)]
		public float ZoomFactor { get { return m_fZoomFactor; } set { m_fZoomFactor = (value > 0) ? value : 1F; Invalidate(); } }
		#endregion

		public CRulerControl()
		{
			SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
		}

		/// <summary>
		/// Pixel position on this ruler where the scale starts.
		/// </summary>
		private int GetOrigin()
		{
			int iOrigin = m_iStartPadding;
			// Both window handles are needed to map through screen coordinates; until they exist,
			// StartPadding serves as the origin.
			if (m_pnlTargetPanel != null && m_pnlTargetPanel.IsHandleCreated && IsHandleCreated)
			{
				// The result is the panel's top-left corner in this ruler's coordinates, and it
				// can be negative when the panel starts before the ruler.
				Point ptTarget = PointToClient(m_pnlTargetPanel.PointToScreen(Point.Empty));
				iOrigin = (m_eOrientation == enumOrientation.orHorizontal) ? ptTarget.X : ptTarget.Y;
			}
			return iOrigin;
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			Graphics g = e.Graphics;
			bool bHorizontal = m_eOrientation == enumOrientation.orHorizontal;
			int iLength = bHorizontal ? Width : Height;
			int iDepth = bHorizontal ? Height : Width;
			using (SolidBrush brBack = new SolidBrush(m_clrRulerBackColor))
			{
				g.FillRectangle(brBack, ClientRectangle);
			}

			// One major step in the scale's units, then in pixels at the screen (or nominal) DPI.
			float fMajorUnits = (m_guScaleMode == GraphicsUnit.Millimeter) ? 10F :
				(m_guScaleMode == GraphicsUnit.Inch) ? 1F : m_iMajorInterval;
			float fDpi = m_bActualSize ? (bHorizontal ? g.DpiX : g.DpiY) : 96F;
			float fMajorPixels = CUtils.Convert(m_guScaleMode, GraphicsUnit.Pixel, fMajorUnits, fDpi) * m_fZoomFactor;
			float fStep = fMajorPixels / m_iDivisions;
			// When a step is under 2 pixels the marks would run together, so only the background
			// is drawn.
			if (fStep < 2)
				return;

			int iOrigin = GetOrigin();
			using (Pen pen = new Pen(ForeColor))
			using (SolidBrush brText = new SolidBrush(ForeColor))
			using (StringFormat sf = new StringFormat())
			{
				if (m_bVerticalNumbers)
					sf.FormatFlags = StringFormatFlags.DirectionVertical;
				// This is the index of the first mark at or before pixel 0. For example, with 10
				// mm at 96 DPI, 5 divisions and an origin of 30, the step is 7.56, floor(-3.97)
				// gives -4, and that mark's position rounds to 0.
				int iFirst = (int)Math.Floor(-iOrigin / fStep);
				for (int i = iFirst; iOrigin + i * fStep < iLength; i++)
				{
					int iPos = (int)Math.Round(iOrigin + i * fStep);
					// Adding Divisions before taking the remainder keeps negative indices in
					// range: with i = -4 and 5 divisions, (-4 % 5 + 5) % 5 = 1.
					int iDivision = ((i % m_iDivisions) + m_iDivisions) % m_iDivisions;
					// Major marks span the full depth. With a depth of 20 and 4 divisions, index 2
					// is the middle mark at 20/3 = 6 pixels and the others are 20/5 = 4 pixels. An
					// odd count has no middle mark.
					int iMark = (iDivision == 0) ? iDepth :
						(m_iDivisions % 2 == 0 && iDivision == m_iDivisions / 2) ? iDepth / m_iMiddleMarkFactor : iDepth / m_iDivisionMarkFactor;
					// With raTopOrLeft, marks hang from the near edge; otherwise they rise from
					// the far edge.
					int iFrom = (m_eRulerAlignment == enumRulerAlignment.raTopOrLeft) ? 0 : iDepth - iMark;
					if (bHorizontal)
						g.DrawLine(pen, iPos, iFrom, iPos, iFrom + iMark);
					else
						g.DrawLine(pen, iFrom, iPos, iFrom + iMark, iPos);

					if (iDivision == 0)
					{
						// Only multiples of Divisions reach this point, so the integer division is
						// exact; for example, i = -5 labels StartValue - 10 in millimetre mode.
						string sValue = (m_dStartValue + (i / m_iDivisions) * fMajorUnits).ToString();
						if (bHorizontal)
							g.DrawString(sValue, Font, brText, iPos + 1, 0, sf);
						else
							g.DrawString(sValue, Font, brText, 0, iPos + 1, sf);
					}
				}

				// The tracking line is drawn after the scale, so it lies on top of the marks.
				if (m_bMouseTrackingOn && m_iMousePosition >= 0)
				{
					if (bHorizontal)
						g.DrawLine(Pens.Red, m_iMousePosition, 0, m_iMousePosition, iDepth);
					else
						g.DrawLine(Pens.Red, 0, m_iMousePosition, iDepth, m_iMousePosition);
				}
			}
			base.OnPaint(e);
		}

		private void TargetPanel_Changed(object sender, EventArgs e)
		{
			Invalidate();
		}

		private void TargetPanel_MouseMove(object sender, MouseEventArgs e)
		{
			if (!m_bMouseTrackingOn || !IsHandleCreated)
				return;
			// The mouse point goes from panel coordinates to screen coordinates and then to this
			// ruler's coordinates.
			Point pt = PointToClient(m_pnlTargetPanel.PointToScreen(e.Location));
			m_iMousePosition = (m_eOrientation == enumOrientation.orHorizontal) ? pt.X : pt.Y;
			Invalidate();
		}
	}
}
