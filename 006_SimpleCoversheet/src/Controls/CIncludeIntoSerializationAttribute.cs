using System;

namespace SimpleCoversheet.Controls
{
	/// <summary>
	/// <para>Represents the attribute of the property that defines whether to include this property into component serialization.</para>
	/// </summary>
	[AttributeUsage(AttributeTargets.Property)]
	public class CIncludeIntoSerializationAttribute : Attribute
	{
		/// <summary>
		/// <para>Initializes a new instance of the <see cref="CIncludeIntoSerializationAttribute"/> class.</para>
		/// </summary> 
		public CIncludeIntoSerializationAttribute()
		{
		}
	}
}
