/*
 * Wraps one shared EnumTypeConverter for GraphicsUnit in static helpers that turn a unit into its
 * localized text and back.
 */
using System.Drawing;


namespace SimpleCoversheet.Controls.TypeConverters
{
	/// <summary>
	/// Utility class for converting a GraphicsUnit enum into a string
	/// </summary>
	public static class GraphicsUnitConverter
	{
		#region Fields (1) 

			private static EnumTypeConverter m_converter = new EnumTypeConverter(typeof(GraphicsUnit));

		#endregion Fields 

		#region Methods (3) 

			public static string ConvertTo(GraphicsUnit graphicsUnit)
			{
				return (string)m_converter.ConvertTo(graphicsUnit, typeof(string));
			}

			public static GraphicsUnit ConvertFrom(string value)
			{
				// The cast to object selects the object overload. Without it, this call would
				// resolve to itself and recurse.
				return ConvertFrom((object)value);
			}

			public static GraphicsUnit ConvertFrom(object value)
			{
				return (GraphicsUnit)m_converter.ConvertFrom(value);
			}

		#endregion Methods 
	}
}
