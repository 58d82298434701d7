/*
 * Forwards every abstract XmlWriter member, and the state properties, to the writer it was built
 * with. A subclass then overrides only the calls it means to change and inherits pass-through for
 * the rest. WriteState, XmlLang and XmlSpace are read from the inner writer, so the wrapper
 * reports the same position and scope as the writer it wraps.
 */
using System;
using System.Xml;

namespace Simple.Export
{
	/// <summary>
	/// Base of XmlTextWriterFull2: an XmlWriter that hands every call to the writer it wraps
	/// (the framework's own class of this name is internal).
	/// </summary>
	public class XmlWrappingWriter : XmlWriter
	{
		/// <summary>
		/// Protected so a subclass can write straight to the inner writer, skipping its own
		/// overrides.
		/// </summary>
		protected XmlWriter writer;

		public XmlWrappingWriter(XmlWriter baseWriter)
		{
			writer = baseWriter;
		}

		public override XmlWriterSettings Settings { get { return writer.Settings; } }
		public override WriteState WriteState { get { return writer.WriteState; } }
		public override string XmlLang { get { return writer.XmlLang; } }
		public override XmlSpace XmlSpace { get { return writer.XmlSpace; } }

		public override void WriteStartDocument() { writer.WriteStartDocument(); }
		public override void WriteStartDocument(bool standalone) { writer.WriteStartDocument(standalone); }
		public override void WriteEndDocument() { writer.WriteEndDocument(); }
		public override void WriteDocType(string name, string pubid, string sysid, string subset) { writer.WriteDocType(name, pubid, sysid, subset); }
		/// <summary>
		/// The XmlWriter base routes its shorter WriteStartElement overloads and its
		/// WriteElementString helper to this three-argument overload, so overriding it catches
		/// every element start.
		/// </summary>
		public override void WriteStartElement(string prefix, string localName, string ns) { writer.WriteStartElement(prefix, localName, ns); }
		public override void WriteEndElement() { writer.WriteEndElement(); }
		public override void WriteFullEndElement() { writer.WriteFullEndElement(); }
		/// <summary>
		/// The base class's attribute helpers open their attributes through this overload, so a
		/// subclass sees them here too.
		/// </summary>
		public override void WriteStartAttribute(string prefix, string localName, string ns) { writer.WriteStartAttribute(prefix, localName, ns); }
		public override void WriteEndAttribute() { writer.WriteEndAttribute(); }
		public override void WriteCData(string text) { writer.WriteCData(text); }
		public override void WriteComment(string text) { writer.WriteComment(text); }
		public override void WriteProcessingInstruction(string name, string text) { writer.WriteProcessingInstruction(name, text); }
		public override void WriteEntityRef(string name) { writer.WriteEntityRef(name); }
		public override void WriteCharEntity(char ch) { writer.WriteCharEntity(ch); }
		public override void WriteWhitespace(string ws) { writer.WriteWhitespace(ws); }
		/// <summary>
		/// Text passed to the base class's WriteElementString and WriteAttributeString helpers also
		/// arrives here.
		/// </summary>
		public override void WriteString(string text) { writer.WriteString(text); }
		public override void WriteSurrogateCharEntity(char lowChar, char highChar) { writer.WriteSurrogateCharEntity(lowChar, highChar); }
		public override void WriteChars(char[] buffer, int index, int count) { writer.WriteChars(buffer, index, count); }
		public override void WriteRaw(char[] buffer, int index, int count) { writer.WriteRaw(buffer, index, count); }
		public override void WriteRaw(string data) { writer.WriteRaw(data); }
		public override void WriteBase64(byte[] buffer, int index, int count) { writer.WriteBase64(buffer, index, count); }
		/// <summary>
		/// Closing the wrapper closes the inner writer too.
		/// </summary>
		public override void Close() { writer.Close(); }
		public override void Flush() { writer.Flush(); }
		/// <summary>
		/// Prefixes are resolved against the inner writer's namespace scopes.
		/// </summary>
		public override string LookupPrefix(string ns) { return writer.LookupPrefix(ns); }
	}
}
