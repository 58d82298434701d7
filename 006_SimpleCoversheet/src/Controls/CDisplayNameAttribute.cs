using System;
using System.Text;
using System.ComponentModel;
using System.Resources;
using System.Xml.Serialization;
using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// <para>Represents the attribute of the property that defines property name to display.</para>
	/// </summary>
	public class CDisplayNameAttribute : Attribute
	{
		/// <summary>
		/// Holds a resource key or a literal name, as passed to the constructor.
		/// </summary>
		private string m_sDisplayName;
		/// <summary>
		/// <para>Gets the name of the property that will be displayed.</para>
		/// </summary> 
		public string DisplayName
		{
			get
			{
				// The stored name is used as a resource key. If no localized string exists, the
				// key itself is displayed.
				string sLoc = ControlsLocalizer.ResourceManager.GetString(m_sDisplayName);

				return string.IsNullOrEmpty(sLoc)?m_sDisplayName:sLoc;
			}
			set
			{
				m_sDisplayName = value;
			}
		}

		/// <summary>
		/// <para>Initializes a new instance of the <see cref="CDisplayNameAttribute"/> class.</para>
		/// </summary>
		/// <param name="displayName">A <see cref="String"/> value that contains the property display name</param>
		public CDisplayNameAttribute(string displayName)
		{
			m_sDisplayName = displayName;
		}

	}
}
