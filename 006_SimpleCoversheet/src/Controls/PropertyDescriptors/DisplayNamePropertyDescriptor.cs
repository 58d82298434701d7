/*
 * Wraps an existing property descriptor and forwards every value operation and type query to it
 * unchanged. Only Category, DisplayName and Description are replaced. Each is looked up in the
 * controls' resources under a key made of a prefix plus the wrapped property's category or name.
 * When no resource is found, the raw key is shown instead. ResourceManager is virtual, so a
 * subclass can point the lookups at other resources.
 */
using System;
using System.ComponentModel;
using System.Resources;

using SimpleCoversheet.Controls.Localization;

namespace SimpleCoversheet.Controls.PropertyDescriptors
{
	public class DisplayNamePropertyDescriptor : PropertyDescriptor
	{
		#region Fields (2) 

		private PropertyDescriptor m_pd;
		private string m_messageKey;

		#endregion Fields 

		#region Constructors (1) 

		public DisplayNamePropertyDescriptor(PropertyDescriptor pd)
			:
			base(pd)
		{
			m_pd = pd;
		}

		#endregion Constructors 

		#region Properties (7) 

		public override string Category
		{
			// A wrapped property in category Appearance is looked up as PG_CategoryAppearance.
			get { return GetLocalizedText("PG_Category" + m_pd.Category); }
		}

		public override Type ComponentType
		{
			get { return m_pd.ComponentType; }
		}

		public override string DisplayName
		{
			get { return GetLocalizedText("PG_DisplayName" + m_pd.Name); }
		}

		public override string Description
		{
			get { return GetLocalizedText("PG_Description" + m_pd.Name); }
		}

		public override bool IsReadOnly
		{
			get { return m_pd.IsReadOnly; }
		}

		public override Type PropertyType
		{
			get { return m_pd.PropertyType; }
		}

		protected virtual ResourceManager ResourceManager
		{
			get { return ControlsLocalizer.ResourceManager; }
		}

		#endregion Properties 

		#region Methods (6) 

		public override bool CanResetValue(object component)
		{
			return m_pd.CanResetValue(component);
		}

		public override object GetValue(object component)
		{
			return m_pd.GetValue(component);
		}

		public override void ResetValue(object component)
		{
			m_pd.ResetValue(component);
		}

		public override void SetValue(object component, object value)
		{
			m_pd.SetValue(component, value);
		}

		public override bool ShouldSerializeValue(object component)
		{
			return m_pd.ShouldSerializeValue(component);
		}

		/// <summary>
		/// Both a null and an empty resource string count as missing. In that case the key itself
		/// is returned, for example PG_DisplayNameText, so the grid never shows a blank label.
		/// </summary>
		private string GetLocalizedText(string key)
		{
			string value = ResourceManager.GetString(key);

			if (!string.IsNullOrEmpty(value))
			{
				return value;
			}

			return key;
		}

		#endregion Methods 
	}
}
