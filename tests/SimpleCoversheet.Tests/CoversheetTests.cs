/*
 * Checks the cover-sheet designer's support code. It covers unit conversion, the paper-size table,
 * XML and binary serialization of controls, binding sources and connections, the type locator,
 * data binding into list controls, and the change notices a control sends to its parent and to a
 * designer host.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoversheet.Controls.Utils;
using Xunit;

public class CoversheetTests
{
    [Fact]
    public void UnitsConvertThroughEveryPairAndRejectOthers()
    {
        // 210 mm is 210 / 25.4 = 8.27 in, times 96 gives 793.7 pixels.
        Assert.Equal(793.7f, CUtils.Convert(GraphicsUnit.Millimeter, GraphicsUnit.Pixel, 210, 96), 1);
        Assert.Equal(25.4f, CUtils.Convert(GraphicsUnit.Inch, GraphicsUnit.Millimeter, 1, 96), 3);
        Assert.Equal(2f, CUtils.Convert(GraphicsUnit.Pixel, GraphicsUnit.Inch, 192, 96), 3);
        // 72 points make one inch, which is 300 document units.
        Assert.Equal(300f, CUtils.Convert(GraphicsUnit.Point, GraphicsUnit.Document, 72, 96), 2);
        // 300 document units are one inch, so 72 pixels at 72 dpi.
        Assert.Equal(72f, CUtils.Convert(GraphicsUnit.Document, GraphicsUnit.Pixel, 300, 72), 3);
        Assert.Equal(5f, CUtils.Convert(GraphicsUnit.Millimeter, GraphicsUnit.Millimeter, 5, 96));
        // Display units are rejected with this exact message.
        var ex = Assert.Throws<NotSupportedException>(() => CUtils.Convert(GraphicsUnit.Display, GraphicsUnit.Pixel, 1, 96));
        Assert.Equal("The conversion between these measure units is not supported.", ex.Message);
    }

    [Fact]
    public void PaperSizeTableGivesTheSeriesOfTheFilterInTheChosenUnits()
    {
        // The flags combine paper series, so A4 is not in the table while RA, C, DL and American
        // sizes are.
        var papers = new CPaperSizeCollection(GraphicsUnit.Millimeter,
            new CPaperSizesFilter(EPaperSizes.epsISO217_SRA | EPaperSizes.epsISO269_C | EPaperSizes.epsAmerican));
        Assert.False(papers.Contains("A4"));
        Assert.Throws<KeyNotFoundException>(() => papers["A4"]);
        Assert.Equal("RA0, 860 x 1220 mm", papers["RA0"].ToString());
        Assert.Equal("DL, 110 x 220 mm", papers["DL"].ToString());
        Assert.Equal("Tabloid, 279 x 432 mm", papers["Tabloid"].ToString());
        // Ledger is Tabloid turned, so its width and height swap.
        Assert.Equal("Ledger, 432 x 279 mm", papers["Ledger"].ToString());

        CPaperSize letter = papers["Letter"];
        letter.MeasureUnits = GraphicsUnit.Inch;
        Assert.Equal("Letter, 8.5 x 11 in", letter.PaperName);
        // 8.5 × 11 in at 96 dpi gives 816 × 1056 pixels.
        Assert.Equal("Letter, 816 x 1056 px", letter.GetName(GraphicsUnit.Pixel));
        Assert.Throws<NotSupportedException>(() => letter.GetName(GraphicsUnit.Point));
        // With no filter or units given, the collection holds 11 sizes.
        Assert.Equal(11, new CPaperSizeCollection().Count);
    }

    [Fact]
    public void TextLabelXmlHoldsItsPropertiesAndReadsTheUnitsFirst()
    {
        var label = new CTextLabel { Name = "Title", Text = "Hello", AutoSize = false };
        label.MeasureUnits = GraphicsUnit.Inch;
        label.Position = new PointF(1.5f, 2);
        label.SizeF = new SizeF(2, 0.5f);
        var sb = new StringBuilder();
        using (var writer = XmlWriter.Create(sb))
            new XmlSerializer(typeof(CTextLabel)).Serialize(writer, label);
        string xml = sb.ToString();
        Assert.Contains("<Text>Hello</Text>", xml);
        Assert.Contains("<Position>1.5; 2</Position>", xml);
        Assert.Contains("<MeasureUnits>Inch</MeasureUnits>", xml);
        Assert.DoesNotContain("<Location>", xml);
        // Position is written before MeasureUnits, and Location is not written at all.
        Assert.True(xml.IndexOf("<Position>") < xml.IndexOf("<MeasureUnits>"));

        var copy = (CTextLabel)new XmlSerializer(typeof(CTextLabel)).Deserialize(new StringReader(xml));
        Assert.Equal("Title", copy.Name);
        Assert.Equal("Hello", copy.Text);
        Assert.Equal(GraphicsUnit.Inch, copy.MeasureUnits);
        Assert.Equal(new PointF(1.5f, 2), copy.Position);
        // Although Position comes before the units in the XML, the copy places the label at 1.5 in
        // × 96 = 144 and 2 × 96 = 192 pixels, so the position is applied in inches.
        Assert.Equal(new Point(144, 192), copy.Location);
        // 2 × 0.5 in at 96 dpi gives 192 × 48 pixels.
        Assert.Equal(new Size(192, 48), copy.Size);
    }

    /// <summary>
    /// Binary deserialization calls this protected constructor, which hands the saved values to the
    /// base class.
    /// </summary>
    [Serializable]
    class SavedControl : CCustomizedUserControl
    {
        public SavedControl() { }
        protected SavedControl(SerializationInfo si, StreamingContext context) : base(si, context) { }
    }

    [Fact]
    public void ControlIsRestoredThroughItsSerializationConstructor()
    {
        // No units are set, and 25.4 and 50.8 restore to 96 and 192 pixels, so the default units
        // here are millimetres at 96 dpi.
        var control = new SavedControl { Position = new PointF(25.4f, 50.8f) };
        var stream = new MemoryStream();
        new BinaryFormatter().Serialize(stream, control);
        stream.Position = 0;
        var copy = (SavedControl)new BinaryFormatter().Deserialize(stream);
        Assert.Equal(new PointF(25.4f, 50.8f), copy.Position);
        Assert.Equal(new Point(96, 192), copy.Location);
    }

    [Fact]
    public void BindingSourceXmlReadsColumnsThenConnectionAndType()
    {
        var source = new CBindingSource();
        // The reader takes name, table, the column list, then connection and database type.
        source.ReadXml(XmlReader.Create(new StringReader(
            "<CBindingSource><Name>Orders</Name><TableName>orders</TableName>" +
            "<DataSourceColumns><string>Id</string><string>Total</string></DataSourceColumns>" +
            "<ConnectionName>Connection1</ConnectionName><DatabaseType>MySQL</DatabaseType></CBindingSource>")));
        Assert.Equal("Orders", source.Name);
        Assert.Equal("orders", source.TableName);
        Assert.Equal(new[] { "Id", "Total" }, source.DataSourceColumns);
        Assert.True(source.ContainsColumn("Total"));
        Assert.Equal("Connection1", source.ConnectionName);
        Assert.Equal("MySQL", source.DatabaseType);
        // Refresh leaves the table name and columns as read.
        source.Refresh();
        Assert.Equal("orders", source.TableName);
        Assert.Equal(new[] { "Id", "Total" }, source.DataSourceColumns);
        // Refreshing a source with nothing set must not throw.
        new CBindingSource().Refresh();

        var sb = new StringBuilder();
        using (var writer = XmlWriter.Create(sb, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment }))
            source.WriteXml(writer);
        Assert.Contains("<ConnectionName>Connection1</ConnectionName><DatabaseType>MySQL</DatabaseType>", sb.ToString());

        sb.Clear();
        using (var writer = XmlWriter.Create(sb, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment }))
            SerializeHelper.SerializeStringArray(writer, new string[0], "DataSourceColumns");
        var reader = XmlReader.Create(new StringReader(sb + "<Next />"), new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment });
        Assert.Empty(SerializeHelper.DeserializeStringArray(reader));
        Assert.Equal("Next", reader.LocalName);
    }

    [Fact]
    public void ConnectionXmlOfAnOracleSourceKeepsItsConnectionString()
    {
        var connection = new CDataSourceConnection { ConnectionString = "DSN=old;CNType=0" };
        // The Oracle connection string is given as child elements, whose values become DSN and
        // UserId.
        connection.ReadXml(XmlReader.Create(new StringReader(
            "<CDataSourceConnection><Name>Connection1</Name><DatabaseType>Oracle</DatabaseType>" +
            "<ConnectionString><Dsn>orders</Dsn><cntype>0</cntype><uid>scott</uid></ConnectionString></CDataSourceConnection>")));
        Assert.Equal("Oracle", connection.DatabaseType);
        Assert.Equal("orders", connection.DSN);
        Assert.Equal("scott", connection.UserId);
    }

    [Fact]
    public void TypeLocatorFindsAClassByNameBesideADynamicAssembly()
    {
        // A dynamic assembly is loaded before the list is refreshed, and lookup by class name must
        // still succeed.
        AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("Emitted"), AssemblyBuilderAccess.Run).DefineDynamicModule("Emitted");
        CTypeLocator.GetInstance().RefreshAssembliesList();
        Assert.Equal(typeof(CTextLabel), CTypeLocator.GetInstance().GetTypeFromLoadedAssembly("CTextLabel", null));
    }

    class ListControl : CCustomizedUserControl
    {
        public IList Items;
        /// <summary>
        /// Captures whatever list the base class hands over, so the test can check what the binding
        /// sent.
        /// </summary>
        protected override void SetItemsList(IList items) { Items = items; }
    }

    [Fact]
    public void BoundControlReceivesTheRowsOfItsDataSource()
    {
        var table = new DataTable();
        table.Columns.Add("Name");
        table.Rows.Add("Bob");
        table.Rows.Add("Ann");
        var control = new ListControl();
        // Setting DataSource passes the table's two rows.
        control.DataSource = table;
        control.DisplayMember = "Name";
        Assert.NotNull(control.Items);
        Assert.Equal(2, control.Items.Count);
        Assert.Equal("Name", control.DisplayMember);

        var names = new BindingList<string> { "Bob" };
        var other = new ListControl { DataSource = names };
        // A change in a BindingList sends the list again.
        names.Add("Ann");
        Assert.Equal(2, other.Items.Count);
        // After DataSource is cleared, later list changes no longer reach the control.
        other.DataSource = null;
        other.Items = null;
        names.Add("Cy");
        Assert.Null(other.Items);
    }

    [Fact]
    public void ControlTellsItsParentChangeAndItsDesignerOfSizeLimits()
    {
        // A design surface gives the label a designer host and a component change service to
        // report through.
        var surface = new System.ComponentModel.Design.DesignSurface();
        surface.BeginLoad(typeof(System.Windows.Forms.UserControl));
        var host = (System.ComponentModel.Design.IDesignerHost)surface.GetService(typeof(System.ComponentModel.Design.IDesignerHost));
        var label = (CTextLabel)host.CreateComponent(typeof(CTextLabel));
        var changes = new List<string>();
        label.ParentChanged += (s, e) => changes.Add("Parent");
        ((System.ComponentModel.Design.IComponentChangeService)surface.GetService(typeof(System.ComponentModel.Design.IComponentChangeService)))
            .ComponentChanged += (s, e) => changes.Add(e.Member.Name);
        // Adding to a panel raises ParentChanged, and setting MaximumSizeF is then reported under
        // the member name MaximumSize.
        new System.Windows.Forms.Panel().Controls.Add(label);
        label.MaximumSizeF = new SizeF(5, 5);
        Assert.Equal(new[] { "Parent", "MaximumSize" }, changes);
    }
}
