using System.Drawing;

namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// A container whose measure units its child layout elements take over.
	/// </summary>
	public interface IMeasureUnitsDependant
	{
		GraphicsUnit MeasureUnits { get; }
	}
}
