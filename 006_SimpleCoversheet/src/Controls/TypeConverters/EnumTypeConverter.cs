/*
 * Hands EnumTypeConverterBase the PG_Enum key prefix and the controls' resource manager, which it
 * uses when converting enum values.
 */
using System;
using System.Resources;

using SimpleCoverSheetShared.TypeConverters;

using SimpleCoversheet.Controls.Localization;


namespace SimpleCoversheet.Controls.TypeConverters
{
	public class EnumTypeConverter : EnumTypeConverterBase
	{
		public EnumTypeConverter(Type type) : base(type)
		{
		}

		protected override string Prefix
		{
			get { return "PG_Enum"; }
		}

		protected override ResourceManager ResourceManager
		{
			get { return ControlsLocalizer.ResourceManager; }
		}
	}
}
