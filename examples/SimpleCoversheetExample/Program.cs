// Example caller of SimpleCoversheet: lays out a text label and a picture on a page of the
// chosen paper size, connects to an ODBC data source name, loads a table with this program's
// own /filter: and /param: switches, binds a label to a column, writes the layout to XML and
// reads it back, then tries a data source name that does not exist.
// Usage: SimpleCoversheetExample <dsn> <table> <col1,col2,...> <paper> <layout.xml> [/filter:..] [/param:..] [/hide]
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoverSheetShared;

class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        string[] columns = args[2].Split(',');
        Form form = new Form { Text = "Coversheet", Size = new Size(900, 700) };
        CDesignSurfaceControl surface = new CDesignSurfaceControl { Dock = DockStyle.Fill };
        form.Controls.Add(surface);

        // Paper sizes: list the ISO A and American ones, take the one named on the command line.
        CPaperSizeCollection papers = new CPaperSizeCollection(GraphicsUnit.Millimeter,
            new CPaperSizesFilter(EPaperSizes.epsISO216_A | EPaperSizes.epsAmerican));
        foreach (CPaperSize size in papers)
            Console.WriteLine("Paper: " + size);
        CPaperSize paper = papers[args[3]];
        Console.WriteLine("Chosen paper: " + paper + " = " + paper.GetName(GraphicsUnit.Inch));

        Panel page = new Panel { BackColor = Color.White };
        using (Graphics g = form.CreateGraphics())
            page.Size = new Size((int)CUtils.Convert(GraphicsUnit.Inch, GraphicsUnit.Pixel, paper.Width / 100f, g.DpiX),
                (int)CUtils.Convert(GraphicsUnit.Inch, GraphicsUnit.Pixel, paper.Height / 100f, g.DpiY));
        surface.DesignPanel = page;
        surface.MeasureUnits = GraphicsUnit.Millimeter;
        surface.VisibleRulers = EVisibleRulers.scsVisibleBoth;

        // A text label placed and sized in millimetres, a picture in inches, a label in pixels.
        CTextLabel title = new CTextLabel { Name = "Title", Text = "Cover sheet", AutoSize = false };
        page.Controls.Add(title);
        title.MeasureUnits = GraphicsUnit.Millimeter;
        title.Position = new PointF(20, 15);
        title.SizeF = new SizeF(60, 10);
        Print(title);
        CCustomizedPictureBox picture = new CCustomizedPictureBox { Name = "Logo" };
        page.Controls.Add(picture);
        picture.MeasureUnits = GraphicsUnit.Inch;
        picture.Image = new Bitmap(96, 48);
        picture.Position = new PointF(1, 1.5f);
        picture.SizeF = new SizeF(1, 0.5f);
        Print(picture);
        CTextLabel field = new CTextLabel { Name = "Field", AutoSize = false };
        page.Controls.Add(field);
        field.MeasureUnits = GraphicsUnit.Pixel;
        field.Position = new PointF(80, 260);
        field.SizeF = new SizeF(200, 20);
        Print(field);

        // The data source name, tested, and a binding source loading the table with the
        // command line's filters and parameters; the field shows the first row's first column.
        CDataSourceConnection connection = new CDataSourceConnection { Name = "Connection1" };
        connection.ConnectionString = "DSN=" + args[0] + ";CNType=0;UID=coversheet;PWD=secret";
        Console.WriteLine("TestConnection(" + connection.DSN + ")=" + connection.TestConnection());
        CBindingSource source = new CBindingSource { Name = "BindingSource1" };
        source.SetDataSourceConfiguration(connection, args[1], columns);
        Console.WriteLine("Rows=" + (source.BindingSource == null ? "none" : source.BindingSource.Rows.Count.ToString()));
        field.DataBindings.Add("Text", source, columns[0]);
        form.Show();
        Application.DoEvents();
        Console.WriteLine("Field shows: " + field.Text);

        // The layout written to XML and read back.
        object[] components = { connection, source, title };
        using (XmlWriter writer = XmlWriter.Create(args[4], new XmlWriterSettings { Indent = true }))
        {
            writer.WriteStartElement("Layout");
            foreach (object component in components)
                new XmlSerializer(component.GetType()).Serialize(writer, component);
            writer.WriteEndElement();
        }
        Console.WriteLine(File.ReadAllText(args[4]));
        using (XmlReader reader = XmlReader.Create(args[4], new XmlReaderSettings { IgnoreWhitespace = true }))
        {
            reader.ReadStartElement("Layout");
            CDataSourceConnection connection2 = (CDataSourceConnection)new XmlSerializer(typeof(CDataSourceConnection)).Deserialize(reader);
            CBindingSource source2 = (CBindingSource)new XmlSerializer(typeof(CBindingSource)).Deserialize(reader);
            CTextLabel title2 = (CTextLabel)new XmlSerializer(typeof(CTextLabel)).Deserialize(reader);
            Console.WriteLine("Read back: " + connection2.Name + " DSN=" + connection2.DSN + " Password=" + connection2.Password);
            Console.WriteLine("Read back: " + source2.Name + " " + source2.TableName + " [" + string.Join(",", source2.DataSourceColumns) + "] on " + source2.ConnectionName);
            Print(title2);
        }

        // A data source name that does not exist: the test fails and loading reports the error
        // (to the log only with /hide).
        CDataSourceConnection wrong = new CDataSourceConnection { Name = "Wrong" };
        wrong.ConnectionString = "DSN=no-such-dsn;CNType=0";
        Console.WriteLine("TestConnection(no-such-dsn)=" + wrong.TestConnection());
        CBindingSource wrongSource = new CBindingSource();
        wrongSource.SetDataSourceConfiguration(wrong, args[1], columns);
        Console.WriteLine("Rows=" + (wrongSource.BindingSource == null ? "none" : wrongSource.BindingSource.Rows.Count.ToString()));

        if (!CommandLine.Instance.HideGUI)
            Application.Run(form);
    }

    static void Print(CCustomizedUserControl control)
    {
        Console.WriteLine(control.Name + ": " + control.Text + " at " + control.Position + " size " + control.SizeF + " " +
            control.MeasureUnits + " = pixels " + control.Location + " " + control.Size);
    }
}
