using System;
using System.ComponentModel;

namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// A layout component that carries its own name, renamed through its site, and reports
	/// when it enters or leaves the designer.
	/// </summary>
	public interface INameableComponent : IComponent
	{
		string Name { get; set; }

		event EventHandler DesignModeChanging;

		event EventHandler DesignModeChanged;
	}
}
