using System.Xml;
using System.Xml.Schema;

namespace Simple.Export
{
	/// <summary>
	/// Wrapper writer that never emits self-closing tags, so an empty element comes out as
	/// &lt;a&gt;&lt;/a&gt; instead of &lt;a/&gt;.
	/// </summary>
	public class XmlTextWriterFull2 : XmlWrappingWriter 
	{
		//--------------------------------------------------
		// Constructor
		//--------------------------------------------------

		// When constructing, you have to give the base writer that this
		// writer will wrap.
		public XmlTextWriterFull2(XmlWriter baseWriter) : base(baseWriter)
		{ 
		}

		/// <summary>
		/// Applies to every element, including empty ones.
		/// </summary>
		public override void WriteEndElement() 
		{
			// Always writes a full end element instead.
			base.WriteFullEndElement();
		}
	}
}
