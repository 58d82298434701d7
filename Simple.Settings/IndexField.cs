using System.Collections.ObjectModel;

namespace Simple.Settings
{
    /// <summary>
    /// One index field of a job: its type (a FieldType name), matching template or dictionary,
    /// and its zone on the page in pixels. Number counts from 1.
    /// </summary>
    public class IndexField
    {
        public int Number { get; set; }
        public string Name { get; set; } = string.Empty;
        public string Type { get; set; } = string.Empty;
        public string Template { get; set; } = string.Empty;
        public bool? UsePattern { get; set; } = false;
        public bool? UseDictionary { get; set; } = false;
        /// <summary>The dictionary file, stored with folder keywords.</summary>
        public string DictFile { get; set; } = string.Empty;
        public double DictError { get; set; }
        public ObservableCollection<ReplacePair> OcrReplaceText { get; set; } = new ObservableCollection<ReplacePair>();
        public int OcrPagenum { get; set; }
        public int ZoneX { get; set; }
        public int ZoneY { get; set; }
        public int ZoneW { get; set; }
        public int ZoneH { get; set; }
    }

    /// <summary>Text found in a field's OCR result and what it is replaced with.</summary>
    public class ReplacePair
    {
        public ReplacePair() { }

        public ReplacePair(string find, string replace)
        {
            Find = find;
            Replace = replace;
        }

        public string Find { get; set; }
        public string Replace { get; set; }
    }

    /// <summary>
    /// The field types. The wizard's field-type page offers the first thirteen; the other names
    /// are those the field settings and matching pages test for.
    /// </summary>
    public enum FieldType
    {
        RICH, RICHFIXED, BARCODE, LOOKUP, OPTICALMARK, CODELINE, KEYED, KEYEDFIXED, REPLICATOR, MULTILINE, ICR, OCR, SSN,
        Filename, FixedText, LookupField,
        FIXED, CALCULATED, DATABASE, AUTONUMBER, RESERVED, DATE, LIST, NUMBERS, OMR, UNUSED
    }

    public enum MatchingType { None, Template, Dictionary, Both }
}
