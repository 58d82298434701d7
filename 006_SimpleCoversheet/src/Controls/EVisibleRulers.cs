namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// Which rulers of the design surface are shown.
	/// </summary>
	public enum EVisibleRulers
	{
		scsVisibleNone = 0,
		scsVisibleHorizontal = 1,
		scsVisibleVertical = 2,
		scsVisibleBoth = 3
	}
}
