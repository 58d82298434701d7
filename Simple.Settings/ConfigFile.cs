using System.Collections.Generic;

namespace Simple.Settings
{
    /// <summary>
    /// The job file (.sic) as it is written: one Job with its groups of settings. Paths in it may
    /// hold the folder keywords of Simple.FileFunctions (%CONFIGFILEFOLDER% and the rest).
    /// </summary>
    public class ConfigFile
    {
        public Job Job { get; set; } = new Job();
    }

    public class Job
    {
        /// <summary>0 scanner, 1 folder, 2 both (the WizardType of the first wizard page).</summary>
        public int ConfigType { get; set; }
        public Batch Batch { get; set; } = new Batch();
        public Log Log { get; set; } = new Log();
        public Database Database { get; set; } = new Database();
        public Autofill Autofill { get; set; } = new Autofill();
        public Index Index { get; set; } = new Index();
        public Advanced Advanced { get; set; } = new Advanced();
        public Barcode Barcode { get; set; } = new Barcode();
        public Ocr Ocr { get; set; } = new Ocr();
    }

    public class Batch
    {
        public bool ScanInput { get; set; }
        /// <summary>The input folder.</summary>
        public string Input { get; set; } = string.Empty;
    }

    public class Log
    {
        /// <summary>The transform (.xsl) the index log is written through.</summary>
        public string TransformLog { get; set; } = string.Empty;
        public string BatchLogTable { get; set; } = string.Empty;
    }

    public class Database
    {
        /// <summary>0 no database; the index fields use it from 1 on (editing in 2, filtering in 2 and 3).</summary>
        public int DatabaseMode { get; set; }
        /// <summary>A connection string, or the path of a .dsn or Access file.</summary>
        public string DataSource { get; set; } = string.Empty;
        public string DataTable { get; set; } = string.Empty;
    }

    public class Autofill
    {
        public string MatchSource { get; set; } = string.Empty;
        public string MatchTable { get; set; } = string.Empty;
    }

    public class Index
    {
        public List<IndexField> FieldList { get; set; } = new List<IndexField>();
    }

    public class Advanced
    {
        /// <summary>The resolution PDF pages are read at.</summary>
        public int PdfX { get; set; } = 300;
        /// <summary>Bit flags of the space trim dialog.</summary>
        public int SpaceTrimType { get; set; }
    }

    public class Barcode
    {
        /// <summary>A Simple.Settings.Scan.BarcodeEngine value.</summary>
        public int BarcodeEngine { get; set; }
        /// <summary>Barcode type names separated by '|', e.g. "Code 39|QR Code".</summary>
        public string BarcodeType { get; set; } = string.Empty;
        public bool BarcodeEnhanced { get; set; }
        public bool BarcodeChecksum { get; set; }
        public bool BarcodeChecksumDelete { get; set; }
        /// <summary>"Use barcode value", "Do nothing", or the text a read below BarcodeConfidence becomes.</summary>
        public string BadBarcodes { get; set; } = "Use barcode value";
        public int BarcodeConfidence { get; set; }
    }

    public class Ocr
    {
        public string OcrDictSeparator { get; set; } = string.Empty;
        public string OcrFieldLength { get; set; } = string.Empty;
    }
}
