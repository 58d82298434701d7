using System;

using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// Gives the localized base name from which the names of new components of the class are
	/// made. The stored name is a resource key; without a localized string the key is used.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class)]
	public class CCustomClassNameAttribute : Attribute
	{
		private string m_sClassName;

		public string ClassName
		{
			get
			{
				string sLoc = ControlsLocalizer.ResourceManager.GetString(m_sClassName);

				return string.IsNullOrEmpty(sLoc) ? m_sClassName : sLoc;
			}
		}

		public CCustomClassNameAttribute(string className)
		{
			m_sClassName = className;
		}
	}
}
