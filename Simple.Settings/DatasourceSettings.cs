namespace Simple.Settings
{
    /// <summary>What the data source wizard chose: the kind of source, the source and its table.</summary>
    public class DatasourceSettings
    {
        /// <summary>Offer "Default Settings" among the source types.</summary>
        public bool ShowDefault { get; set; }
        public DatasourceType SourceType { get; set; }
        public string Source { get; set; } = string.Empty;
        public string Table { get; set; } = string.Empty;
    }

    public enum DatasourceType { SQLDatabase, FileDatabase, ODBCDatabase, DefaultSettings }
}

namespace Simple.Settings.Scan
{
    /// <summary>The engines a job's Barcode.BarcodeEngine may name.</summary>
    public enum BarcodeEngine { Dtk, Morovia }
}
