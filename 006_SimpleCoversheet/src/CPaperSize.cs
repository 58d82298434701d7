using System;
using System.Drawing;
using System.Windows.Forms;

namespace SimpleCoversheet
{
	/// <summary>
	/// The CPaperSize class represents a paper size.
	/// </summary>
	public class CPaperSize : IComparable<CPaperSize>
	{
		#region Fields (6) 

		/// <summary>
		/// Units used when a constructor is given none.
		/// </summary>
		private const GraphicsUnit GU_DEFAULT_MEASURE_UNITS = GraphicsUnit.Millimeter;

		/// <summary>
		/// Used only when converting to or from pixels; 96 until SetDpi is called.
		/// </summary>
		private SizeF m_szfDpi = new SizeF(96, 96);
		private GraphicsUnit m_guMeasureUnits = GraphicsUnit.Millimeter;
		/// <summary>
		/// Stored in hundredths of an inch, whatever units the name is shown in.
		/// </summary>
		private Size m_szPaperSizeBase;
		private string m_sNameBase;
		private string m_sFullName;

		#endregion Fields 

		#region Properties (5) 

		/// <summary>
		/// Gets the width of the paper
		/// </summary>
		public int Width
		{
			get{ return m_szPaperSizeBase.Width; }
		}

		/// <summary>
		/// Gets short paper name, wihout measure units
		/// </summary>
		public string ShortPaperName
		{
			get { return m_sNameBase; }
		}

		/// <summary>
		/// Gets or sets the measure units
		/// </summary>
		public GraphicsUnit MeasureUnits
		{
			get { return m_guMeasureUnits; }
			set
			{
				// The new name is built before the field changes, because GetName returns the
				// cached name when the units equal the current ones.
				if (m_guMeasureUnits != value)
				{
					m_sFullName = GetName(value);
					m_guMeasureUnits = value;
				}
			}
		}

		/// <summary>
		/// Gets the height of the paper
		/// </summary>
		public int Height
		{
			get { return m_szPaperSizeBase.Height; }
		}

		/// <summary>
		/// Gets the name of the paper
		/// </summary>
		public string PaperName
		{
			get { return m_sFullName; }
		}

		#endregion Properties 

		#region Constructors (2) 

		/// <summary>
		/// Create a new instance of the CPaperSize class
		/// </summary>
		/// <param name="name">The name of the paper</param>
		/// <param name="width">Width (in hundreths of an inch)</param>
		/// <param name="height">Height (in hundreths of an inch)</param>
		public CPaperSize(string name, int width, int height) : this(name, width, height, GU_DEFAULT_MEASURE_UNITS)
		{
		}

		/// <summary>
		/// Create a new instance of the CPaperSize class with the specified measure units.
		/// </summary>
		/// <param name="name">The name of the paper, without the measure unit.</param>
		/// <param name="width">The width of the paper expresed in hundreds of an inch.</param>
		/// <param name="height">The height of the paper expresed in hundreds of an inch.</param>
		/// <param name="measureUnits">The measure units used in the paper name.</param>
		public CPaperSize(string name, int width, int height, GraphicsUnit measureUnits)
		{

			if (!HasMeasureUnitsSupport(measureUnits))
			{
				throw new NotSupportedException("Measure units '" + measureUnits.ToString() + "'are not supported.");
			}

			m_sNameBase = name;
			m_szPaperSizeBase = new Size(width, height);
			m_guMeasureUnits = measureUnits;

			// m_sFullName is still null here, so GetName builds the name instead of returning the
			// cache.
			m_sFullName = GetName(measureUnits);

		}

		#endregion Constructors 

		#region Methods (5) 

		/// <summary>
		/// Return the paper name with the specified measure units.
		/// </summary>
		public string GetName(GraphicsUnit measureUnits)
		{
			if (!HasMeasureUnitsSupport(measureUnits)) 
			{
				throw new NotSupportedException("Measure units '" + measureUnits.ToString() 
					+ "' are not supported.");
			}

			// Rebuilds the name only for units other than the cached ones or when nothing is
			// cached yet.
			if (measureUnits != m_guMeasureUnits || string.IsNullOrEmpty(m_sFullName))
			{
				// Decimal places: one for inches, none for millimetres and pixels.
				int index = 0;
				string measureUnitsName = Controls.Localization.ControlsLocalizer.GraphicsUnitsMillimeter;
				if (measureUnits == GraphicsUnit.Inch)
				{
					index = 1;
					measureUnitsName = Controls.Localization.ControlsLocalizer.GraphicsUnitInch;
				}
				else if (measureUnits == GraphicsUnit.Pixel)
				{
					measureUnitsName = Controls.Localization.ControlsLocalizer.GraphicsUnitPixel;
				}

				// Example: width 827 is 8.27 in, giving 210 mm, or 794 px at 96 DPI, or 8.3 in.
				decimal paperWidth = Math.Round((decimal) 
					CUtils.Convert(GraphicsUnit.Inch, measureUnits, m_szPaperSizeBase.Width / 100f, m_szfDpi.Width), index);
				decimal paperHeight = Math.Round((decimal)
					CUtils.Convert(GraphicsUnit.Inch, measureUnits, m_szPaperSizeBase.Height / 100f, m_szfDpi.Height), index);
				return string.Format(m_sNameBase + ", {0} x {1} {2}", paperWidth, paperHeight, measureUnitsName);
			}

			return m_sFullName;
		}

		/// <summary>
		/// Set the specified Dpi
		/// </summary>
		/// <param name="dpiXY">The dpi to set.</param>
		public void SetDpi(SizeF dpiXY)
		{
			// Zero or negative DPI is rejected because pixel conversions multiply or divide by it.
			if (dpiXY.Width <= 0 || dpiXY.Height <= 0) 
			{
				throw new ArgumentException("Invalid DPI specified.");
			}

			// Changing the DPI does not rebuild the cached PaperName.
			m_szfDpi = dpiXY;
		}

		/// <summary>
		/// Override the ToString method to return the paper name.
		/// </summary>
		public override string ToString()
		{
			return m_sFullName;
		}

		/// <summary>
		/// Returns whether the class currently supports the specified units.
		/// </summary>
		/// <param name="measureUnits">The measure units to evaluate</param>
		/// <returns>TRUE if measureUnits is currently supported; otherwise FALSE</returns>
		public bool HasMeasureUnitsSupport(GraphicsUnit measureUnits)
		{
			switch (measureUnits)
			{
				case GraphicsUnit.Inch:
				case GraphicsUnit.Millimeter:
				case GraphicsUnit.Pixel:
					return true;
				default:
					return false;
			}
		}


		#endregion Methods 
		#region IComparable<CPaperSize> Members

		/// <summary>
		/// Defines a type-specific comparison method that an object uses to order or sort itself.
		/// </summary>
		public int CompareTo(CPaperSize other)
		{
			if (other == null) {
				return 1;
			}

			// Orders papers by their full display name, so the order depends on the current units
			// and language.
			return this.ToString().CompareTo(other.ToString());
		}

		#endregion
	}
}
