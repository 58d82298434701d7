/*
 * Turns an index file into a report by running it through an XSLT template, and can open the
 * result afterwards. Assigning IndexPath parses a delimited index into rows of fields at once,
 * while an .xml index is left for the transform to read directly. ReportBuild wraps delimited rows
 * in a generated JalnoNix XML document with style settings and link elements. It saves that
 * document to a temp file, transforms it into ReportPath and deletes the temp file. Problems that
 * IndexParse and ReportBuild detect, and exceptions inside their try blocks, are recorded in
 * ErrorMessage instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.ComponentModel.Design.Serialization;
using System.Data;

namespace Simple.Export
{
    /// <summary>
    /// With ClassInterfaceType.None, COM callers see only iSimpleReport members. StyleShowBorders,
    /// StyleFontSize, StyleHeaderBold, ShortLink, ErrorMessage and Index are reachable only from
    /// .NET code.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("98AF563C-E438-41EB-A4BB-88E638C41E3F")]
    [ComDefaultInterface(typeof(iSimpleReport))]
    public class SimpleReport : iSimpleReport
    {
        #region global variables

        private bool _showReport;
        private bool _shortLink;
        private bool _styleHeaderBold;
        private bool _styleShowBorders;
        public bool StyleShowBorders
        {
            get { return this._styleShowBorders; }
            set { _styleShowBorders = value; }
        }

        public int StyleFontSize
        {
            get { return this._styleFontSize; }
            set { _styleFontSize = value; }
        }

        public bool StyleHeaderBold
        {
            get { return this._styleHeaderBold; }
            set { _styleHeaderBold = value; }
        }
        public bool ShortLink
        {
            get { return this._shortLink; }
            set { _shortLink = value; }
        }
        public string ImagePath
        {
            get { return this._imagePath; }
            set { _imagePath = value; }
        }
        public string XsltPath
        {
            get { return this._xsltPath; }
            set { _xsltPath = value; }
        }
        public string Delimiter
        {
            get { return this._delimiter; }
            set { _delimiter = value; }
        }
        public string ErrorMessage
        {
            get { return this._errorMessage; }
            set { _errorMessage = value; }
        }
        public List<string[]> Index
        {
            get { return this._index; }
            set { _index = value; }
        }
        public bool ShowReport
        {
            get { return this._showReport; }
            set { _showReport = value; }
        }
        public string ReportPath
        {
            get { return this._reportPath; }
            set { _reportPath = value; }
        }
        public string IndexPath
        {
            get { return this._indexPath; }
            set
            {
                this._indexPath = value;
                // Assigning a non-XML path parses the file at once, so Delimiter must already be
                // set before IndexPath is assigned.
                if (Path.GetExtension(this._indexPath).ToLower() != ".xml")
                {
                    this._index = this.IndexParse();
                }
                else { this._index = new List<string[]>(); }
            }
        }
        private string _indexPath = string.Empty;
        private string _reportPath = string.Empty;
        private List<string[]> _index = new List<string[]>();
        private string _errorMessage = string.Empty;
        private string _delimiter = ",";
        private XmlDocument _xmlDoc = new XmlDocument();
        private string _xsltPath = string.Empty;
        private string _imagePath = string.Empty;
        private int _styleFontSize = 10;

        #endregion

        #region constructor

        /// <summary>
        /// Delimiter is assigned before IndexPath, so the index is parsed with iDelimiter.
        /// </summary>
        public SimpleReport(string iIndexPath, string iReportPath, string iDelimiter)
        {
            this.Delimiter = iDelimiter;
            this.IndexPath = iIndexPath;
            this.ReportPath = iReportPath;
        }
        public SimpleReport()
        {
            this.Delimiter = ",";
        }

        #endregion

        public void New()
        {

        }

        #region private functions

        /// <summary>
        /// Reads the whole file at IndexPath into one string array per non-empty line. Fields are
        /// expected to be wrapped in double quotes, so the split happens on quote-delimiter-quote
        /// rather than on the bare delimiter.
        /// </summary>
        private List<string[]> IndexParse()
        {
            List<string[]> newIndex = new List<string[]>();
            string[] fieldSeparator = new string[0];

            if (!File.Exists(this.IndexPath))
            {
                this._errorMessage = "JalnoNix index file not found.";
                return newIndex;
            }

            if (this.Delimiter.Length == 0)
            {
                this._errorMessage = "Check delimiter.";
                return newIndex;
            }
            // The word Tab in Delimiter stands for a tab character. A comma delimiter gives the
            // three-character separator quote, comma, quote, and Tab gives quote, tab, quote.
            fieldSeparator = new string[1] { "\"" + this.Delimiter.Replace("Tab", "\t") + "\"" };
            try
            {
                List<string> raw = File.ReadAllLines(this.IndexPath).ToList();

                foreach (string line in raw.Where(s => !string.IsNullOrEmpty(s)))
                {
                    string tmp = line;
                    // The line "Name","\img\a.jpg" loses its first and last characters to become
                    // Name","\img\a.jpg. Splitting that on quote-comma-quote gives the fields Name
                    // and \img\a.jpg.
                    if (line.Trim().StartsWith("\"")) { tmp = line.Remove(0, 1); }
                    if (line.Trim().EndsWith("\"")) { tmp = tmp.Remove(tmp.Length - 1, 1); }
                    newIndex.Add(tmp.Split(fieldSeparator, StringSplitOptions.None));
                }
            }
            catch (Exception ex)
            {
                // Any read error discards rows already parsed, so the caller gets either every
                // line or an empty list.
                this._errorMessage = ex.Message;
                newIndex.Clear();
                return newIndex;
            }
            return newIndex;

        }

        public void ReportBuild()
        {
            // An empty row list is accepted only for an .xml index, which is transformed directly.
            // For other extensions it means the parse failed or the file had no usable lines, and
            // this message overwrites the one IndexParse left.
            if (this.Index.Count == 0 && (Path.GetExtension(_indexPath).ToLower() != ".xml"))
            {
                this._errorMessage = "Check index file.";
                return;
            }

            // With no ReportPath the report replaces the index file itself, which goes through the
            // .tmp route further down.
            if (this.ReportPath.Length == 0) { this.ReportPath = this.IndexPath; }

            if (!File.Exists(this.XsltPath))
            {
                this._errorMessage = "XSLT template file not found.";
                return;
            }

            try
            {
                string xmlLocation = string.Empty;
                // A delimited index is first rewritten as a JalnoNix XML document for the
                // template, while an XML index is transformed as it is.
                if (this.Index.Count >= 1)
                {

                    XmlWriterSettings writerSettings = new XmlWriterSettings();
                    writerSettings.Indent = true;
                    writerSettings.Encoding = Encoding.UTF8;

                    MemoryStream stream = new MemoryStream();
                    XmlWriter xmlWriter = XmlWriter.Create(stream, writerSettings);
                    xmlWriter.WriteStartDocument();

                    xmlWriter.WriteStartElement("JalnoNix");
                    // i counts rows, not fields. Every field of row 0 is treated as a header with
                    // a bold attribute, and no header field is ever turned into a link.
                    int i = 0;

                    // Styles are emitted only for a delimited index, so an XML index reaches the
                    // template without them. Convert.ToString writes the booleans as True or
                    // False.
                    xmlWriter.WriteStartElement("Styles");
                    xmlWriter.WriteElementString("ShowBorders", Convert.ToString(this.StyleShowBorders));
                    xmlWriter.WriteElementString("FontSize", Convert.ToString(this.StyleFontSize));
                    xmlWriter.WriteEndElement();

                    foreach (string[] line in this.Index)
                    {
                        xmlWriter.WriteStartElement("Index");
                        foreach (string item in line)
                        {
                            if (i == 0)
                            {
                                xmlWriter.WriteStartElement("Field");
                                xmlWriter.WriteAttributeString("bold", Convert.ToString(this.StyleHeaderBold));
                                xmlWriter.WriteString(item);
                            }
                            else if (!item.Contains("<?xml") && this.IsFilePath(item))
                            {
                                xmlWriter.WriteStartElement("Field");
                                xmlWriter.WriteAttributeString("url", "True");
                                if (this.ImagePath.Length == 0)
                                {
                                    // The leading backslash is stripped because Path.Combine
                                    // returns its second argument unchanged when that argument is
                                    // rooted, and a leading backslash makes it rooted. For
                                    // example, IndexPath C:\data\idx.txt and field \img\a.jpg give
                                    // Link C:\data\img\a.jpg. Text is a.jpg with ShortLink, or
                                    // \img\a.jpg without it.
                                    string theLink = Path.Combine(Path.GetDirectoryName(this.IndexPath), RemoveSlash(item));
                                    if (this.ShortLink)
                                    {
                                        xmlWriter.WriteElementString("Link", theLink);
                                        xmlWriter.WriteElementString("Text", Path.GetFileName(item).ToString());
                                    }
                                    else
                                    {
                                        xmlWriter.WriteElementString("Link", theLink);
                                        xmlWriter.WriteElementString("Text", item);
                                    }
                                }
                                else
                                {
                                    // Same as the branch above but relative to ImagePath, so
                                    // ImagePath D:\pics and field \img\a.jpg give
                                    // D:\pics\img\a.jpg.
                                    string theLink = Path.Combine(this.ImagePath, RemoveSlash(item));
                                    if (this.ShortLink)
                                    {
                                        xmlWriter.WriteElementString("Link", theLink);
                                        xmlWriter.WriteElementString("Text", Path.GetFileName(item).ToString());
                                    }
                                    else
                                    {
                                        xmlWriter.WriteElementString("Link", theLink);
                                        xmlWriter.WriteElementString("Text", item);
                                    }
                                }

                            }
                            else
                            {
                                xmlWriter.WriteStartElement("Field");
                                xmlWriter.WriteString(item);
                            }
                            xmlWriter.WriteEndElement();
                        }
                        xmlWriter.WriteEndElement();
                        i++;
                    }
                    xmlWriter.WriteEndElement();
                    xmlWriter.WriteEndDocument();
                    xmlWriter.Flush();
                    xmlWriter.Close();

                    byte[] arr = new byte[stream.Length];
                    arr = stream.ToArray();
                    stream.Flush();
                    stream.Close();

                    // The generated XML goes to a fixed file name in the temp folder and is
                    // deleted once the transform has run.
                    xmlLocation = Path.Combine(Path.GetTempPath(), "SimpleReport.xml");
                    File.WriteAllBytes(xmlLocation, arr);
                }
                else
                {
                    // For an .xml index the template reads the index file itself, so nothing is
                    // generated here or deleted later.
                    xmlLocation = this.IndexPath;
                }
                XmlReaderSettings readerSettings = new XmlReaderSettings();
                // DTDs in the input are parsed, but with no resolver, external DTD files and
                // entities are not fetched.
                readerSettings.DtdProcessing = DtdProcessing.Parse;
                readerSettings.XmlResolver = null;
                XPathDocument myXPathDocument;
                using (XmlReader xmlReader = XmlReader.Create(xmlLocation, readerSettings))
                {
                    myXPathDocument = new XPathDocument(xmlReader);
                }
                XslCompiledTransform myXslTransform = new XslCompiledTransform();
                myXslTransform.Load(this.XsltPath);
                string location = ReportPath;
                // When the report would overwrite the index, output goes to a .tmp file first. The
                // index is deleted and replaced only after the transform finishes without
                // throwing, so a failed transform leaves the index untouched.
                if (this.ReportPath == this.IndexPath)
                {
                    location += ".tmp";
                }
                // The writer takes the template's xsl:output settings, so output method, encoding
                // and indentation come from the XSLT file.
                XmlWriter myWriter = XmlWriter.Create(location, myXslTransform.OutputSettings);
                myXslTransform.Transform(myXPathDocument, null, myWriter);
                myWriter.Flush();
                myWriter.Close();

                // Only the generated temp file may be deleted here. When Index is empty,
                // xmlLocation is the index file itself and must survive.
                if (this.Index.Count > 0)
                {
                    if (File.Exists(xmlLocation))
                    {
                        File.Delete(xmlLocation);
                    }
                }

                if (this.ReportPath == this.IndexPath)
                {
                    File.Delete(this.ReportPath);
                    File.Move(location, this.ReportPath);
                }

                if (this.ShowReport)
                {
                    // Opens the finished report through Process.Start; any exception it raises
                    // ends up in ErrorMessage via the catch below.
                    Process.Start(this.ReportPath);
                }
            }
            catch (Exception ex)
            {
                this._errorMessage = ex.Message;
            }
        }

        /// <summary>
        /// A value counts as a path only if it starts with a backslash and has an extension.
        /// \img\a.jpg passes, while img\a.jpg, C:\a.jpg and \img do not.
        /// </summary>
        private bool IsFilePath(string input)
        {
            bool isPath = false;
            if (string.IsNullOrEmpty(input)) { return false; }
            if (input.StartsWith(@"\") && Path.HasExtension(input))
            {
                isPath = true;
            }
            return isPath;
        }

        /// <summary>
        /// Removes exactly one leading backslash, so \\share\x keeps one.
        /// </summary>
        private string RemoveSlash(string ImagePath)
        {
            if (ImagePath.StartsWith(@"\"))
            {
                return ImagePath.Remove(0, 1);
            }
            return ImagePath;
        }
        #endregion

    }
}
