/*
 * Wraps two barcode engines, Atalasoft and the Accusoft BarcodeXpress reader, behind one set of
 * properties, and normalizes both engines' results into BarcodeStats records. Callers first set
 * Image (which loads an AtalaImage and builds an Atalasoft reader), then set the type list, count
 * and analysis level, and then call RecognizeBarcodes. The shared ReadOpts object gathers the
 * Atalasoft settings, while _bxTypes holds the Accusoft type list. EnableBarX chooses which engine
 * runs. GetResultString and GetFirstBarcode read the stored results afterwards.
 */
using System.IO;
using System.Linq;
using Accusoft.BarcodeXpressSdk;
using Atalasoft.Barcoding.Reading;
using Atalasoft.Imaging;
using Atalasoft.Barcoding;

using System;
using System.Drawing;

namespace Simple.BarcodeEditor
{
    /// <summary>
    /// Keeps one image, one engine choice and the last recognition results, so one instance serves
    /// one scan at a time.
    /// </summary>
    public class BarcodeFunctions
    {
        #region Public
        /// <summary>
        /// An empty path skips loading, so the object can be built first and given an image later
        /// through Image or GetFirstBarcode.
        /// </summary>
        public BarcodeFunctions(String ImageFile = "")
        {
            //settings defaults
            if (ImageFile.Length > 0)
            {
                Image = ImageFile;
            }
            // Runs after the BarcodeOptions field initializer, so it sets the fast defaults (Blue
            // quality, interval 5, horizontal only) on an options object that already exists.
            this.EnhancedAnalysis = false;
        }
        /// <summary>
        /// A path is stored only when it differs from the current one and the file exists.
        /// Otherwise the old path and image stay, and the call gives no error. Callers detect a
        /// rejected path by reading the property back.
        /// </summary>
        public String Image
        {
            set
            {
                if (value != _Image)
                {
                    if (System.IO.File.Exists(value))
                    {
                        _Image = value;
                        // Goes through the ataImage setter, which also builds a fresh
                        // BarCodeReader for the new image.
                        this.ataImage = new Atalasoft.Imaging.AtalaImage(_Image);
                    }
                }
            }
            get { return _Image; }
        }

        /// <summary>
        /// The backing field starts at 1, but ReadOpts only gets a count once this setter runs.
        /// </summary>
        public int BarcodeCount
        {
            set
            {
                _BarcodeCount = value;
                // Keeps the Atalasoft options in step with the stored count. The Accusoft path
                // does not read this value.
                BarcodeOptions.ScanBarsToRead = _BarcodeCount;
            }
            get
            {
                return _BarcodeCount;
            }
        }

        /// <summary>
        /// Enabling creates the Accusoft engine only once and licenses it right away. Disabling
        /// disposes it, so a later enable builds and licenses a new instance.
        /// </summary>
        public Boolean EnableBarX
        {
            set
            {
                _EnableBarX = value;
                // The null check stops a second enable from replacing an engine that is still
                // live.
                if ((_EnableBarX) && (_barX == null))
                {
                    _barX = new BarcodeXpress();
                    _barX.Licensing.SetSolutionName("YOUR_SOLUTION_NAME");
                    _barX.Licensing.SetSolutionKey(0L, 0L, 0L, 0L);
                    _barX.Licensing.SetOEMLicenseKey("YOUR_OEM_LICENSE_KEY");
                }
                else if (!_EnableBarX)
                {
                    // Nulling after Dispose lets the enable branch see that a new engine is
                    // needed.
                    if (_barX != null)
                    {
                        _barX.Dispose();
                        _barX = null;
                    }
                }
            }
            get { return _EnableBarX; }
        }

        /// <summary>
        /// Takes a '|'-separated list of display names and feeds both engines from it. Each name
        /// ORs a flag into the Atalasoft symbology and/or writes an Accusoft type. Flags are only
        /// ORed, never cleared, so names from earlier assignments stay selected for Atalasoft.
        /// Names not listed in the switch are ignored.
        /// </summary>
        public String BarcodeTypes
        {
            set
            {
                // Example: "Code 128|QR Code" gives two names, sets both flags and fills both
                // slots of _bxTypes.
                _BarcodeTypes = value.Split('|');
                // Sized by the number of names. x advances only for names that map to an Accusoft
                // type.
                _bxTypes = new BarcodeType[_BarcodeTypes.Length];
                int x = 0;
                foreach (String t in _BarcodeTypes)
                {
                    // Matching is exact and case-sensitive on the display text.
                    switch(t)
                    {
                        case "Unknown or all":
                            BarcodeOptions.Symbology |= Symbologies.Any;
                            _bxTypes.SetValue(BarcodeType.UNKNOWN, x++);
                        break;
                        case "Australian Post 4 State":
                            BarcodeOptions.Symbology |= Symbologies.AustralianPost;
                            _bxTypes.SetValue(BarcodeType.Australian4State, x++);
                            break;
                        case "Codabar":
                            BarcodeOptions.Symbology |= Symbologies.Codabar;
                            _bxTypes.SetValue(BarcodeType.Codabar, x++);
                        break;                   
                        // Code 11, Micro QRCode, Planet, RSS14, RSSLimited and Telepen only set
                        // Atalasoft flags and write no Accusoft slot.
                        case "Code 11":
                            BarcodeOptions.Symbology |= Symbologies.Code11;
                        break;
                        case "Code 128":  
                            BarcodeOptions.Symbology |= Symbologies.Code128;
                            _bxTypes.SetValue(BarcodeType.Code128, x++);
                        break;
                        case "Code 32":  
                            BarcodeOptions.Symbology |= Symbologies.Code32;
                            _bxTypes.SetValue(BarcodeType.Code32, x++);
                        break;
                        case "Code 39":
                            BarcodeOptions.Symbology |= Symbologies.Code39;
                            _bxTypes.SetValue(BarcodeType.Code39, x++);
                        break;
                        case "Code 39 (3 of 9)":
                            BarcodeOptions.Symbology |= Symbologies.Code39;
                            _bxTypes.SetValue(BarcodeType.Code39, x++);
                        break;
                        case "Code 39 Extended":
                            BarcodeOptions.Symbology |= Symbologies.Code39;
                            _bxTypes.SetValue(BarcodeType.Code39Extended, x++);
                        break;
                        case "Code 93":
                            BarcodeOptions.Symbology |= Symbologies.Code93;
                            _bxTypes.SetValue(BarcodeType.Code93, x++);
                        break;
                        case "Code 93 Extended":
                            BarcodeOptions.Symbology |= Symbologies.Code93;
                            _bxTypes.SetValue(BarcodeType.Code93Extended, x++);
                        break;
                        case "DataMatrix":
                            BarcodeOptions.Symbology |= Symbologies.DataMatrix;
                            _bxTypes.SetValue(BarcodeType.DataMatrix, x++);
                        break;
                        case "EAN 13":
                            BarcodeOptions.Symbology |= Symbologies.Ean13;
                            _bxTypes.SetValue(BarcodeType.Ean13, x++);
                        break;
                        case "EAN 8":
                            BarcodeOptions.Symbology |= Symbologies.Ean8;
                            _bxTypes.SetValue(BarcodeType.Ean8, x++);
                        break;
                        // This entry and the names from INVERT 2 of 5 through Aztec only write
                        // Accusoft types, so they have no effect when the Atalasoft engine runs.
                        case "EAN 128/UCC 128":
                            _bxTypes.SetValue(BarcodeType.EAN128, x++);
                        break;
                        case "Industry 2 of 5":
                            BarcodeOptions.Symbology |= Symbologies.Industrial2of5;
                            _bxTypes.SetValue(BarcodeType.Industrial2of5, x++);
                        break;
                        case "IntelligentMail":
                            BarcodeOptions.Symbology |= Symbologies.IntelligentMail;
                            _bxTypes.SetValue(BarcodeType.IntelligentMail, x++);
                            break;
                        case "Interleaved 2 of 5":
                            BarcodeOptions.Symbology |= Symbologies.Interleaved2of5;
                            _bxTypes.SetValue(BarcodeType.Interleaved2of5, x++);
                        break;
                        case "INVERT 2 of 5":
                            _bxTypes.SetValue(BarcodeType.InverseOfInterleaved2of5, x++);
                            break;
                        case "Micro QRCode":
                            BarcodeOptions.Symbology |= Symbologies.MicroQR;
                            break;
                        case "Patch Code":
                            BarcodeOptions.Symbology |= Symbologies.PatchCode;
                            _bxTypes.SetValue(BarcodeType.PatchCode, x++);
                            break;
                        case "PDF417":
                            BarcodeOptions.Symbology |= Symbologies.PDF417;
                            _bxTypes.SetValue(BarcodeType.Pdf417, x++);
                            break;
                        case "Planet":
                            BarcodeOptions.Symbology |= Symbologies.Planet;
                            break;
                        case "Add 2":
                            BarcodeOptions.Symbology |= Symbologies.UPCE2;
                            _bxTypes.SetValue(BarcodeType.UPCE2, x++);
                            break;
                        case "Add 5":
                            BarcodeOptions.Symbology |= Symbologies.UPCE5;
                            _bxTypes.SetValue(BarcodeType.UPCE5, x++);
                            break;
                        case "PostNet":
                            BarcodeOptions.Symbology |= Symbologies.PostNet;
                            _bxTypes.SetValue(BarcodeType.Postnet, x++);
                        break;
                        case "QR Code":
                            BarcodeOptions.Symbology |= Symbologies.QR;
                            _bxTypes.SetValue(BarcodeType.QRCode, x++);
                            break;
                        case "Royal Post 4 State":
                            BarcodeOptions.Symbology |= Symbologies.RoyalPost;
                            _bxTypes.SetValue(BarcodeType.RoyalPost, x++);
                            break;
                        case "RSS14":
                            BarcodeOptions.Symbology |= Symbologies.RSS14;
                            break;
                        case "RSSLimited":
                            BarcodeOptions.Symbology |= Symbologies.RssLimited;
                            break;
                        case "Telepen":
                            BarcodeOptions.Symbology |= Symbologies.Telepen;
                            break;
                        case "UPC-A":
                            BarcodeOptions.Symbology |= Symbologies.UpcA;
                            _bxTypes.SetValue(BarcodeType.UPCA, x++);
                            break;
                        case "UPC-E":
                            BarcodeOptions.Symbology |= Symbologies.UpcE;
                            _bxTypes.SetValue(BarcodeType.UPCE, x++);
                            break;
                        case "IATA 2 of 5":
                            _bxTypes.SetValue(BarcodeType.Iata2of5, x++);
                            break;
                        case "Datalogic 2 of 5":
                            _bxTypes.SetValue(BarcodeType.Datalogic2of5, x++);
                            break;
                        case "BCD Matrix":
                            _bxTypes.SetValue(BarcodeType.BCDMatrix, x++);
                            break;
                        case "Matrix 2 of 5":
                            _bxTypes.SetValue(BarcodeType.Matrix2of5, x++);
                            break;
                        case "Aztec":
                            _bxTypes.SetValue(BarcodeType.Aztec, x++);
                            break;
                    }
                }
            }
            // Rebuilds the list from the names as given, including any that matched no case.
            get { return String.Join("|", _BarcodeTypes); }
        }

        /// <summary>
        /// Assigning a non-null image replaces Reader. Assigning null keeps the previous Reader.
        /// </summary>
        public AtalaImage ataImage
        {
            set
            {
                _ataImage = value;
                if (_ataImage != null)
                {
                    // The Atalasoft reader is bound to one image, so each new image needs its own
                    // reader.
                    this.Reader = new BarCodeReader(_ataImage);                    
                }
            }
            get { return _ataImage; }
        }

        /// <summary>
        /// Trades speed for thoroughness in the Atalasoft options. It is set to false in the
        /// constructor and to true in GetFirstBarcode.
        /// </summary>
        public Boolean EnhancedAnalysis
        {
            set
            {
                _EnhancedAnalysis = value;
                if (_EnhancedAnalysis)
                {
                    // A denser scan interval and all directions widen the search for rotated or
                    // faint codes.
                    BarcodeOptions.ReadingQuality = ReadingQuality.RedNBlue; //Expensive
                    BarcodeOptions.ScanInterval = 2;
                    BarcodeOptions.Direction = Directions.Any;        //Do all four directions
                }
                else
                {
                    // Faster settings: sparser scanning, horizontal only.
                    BarcodeOptions.ReadingQuality = ReadingQuality.Blue;
                    BarcodeOptions.ScanInterval = 5;
                    BarcodeOptions.Direction = Directions.Horizontal;
                }
            }
            get { return _EnhancedAnalysis; }
        }

        /// <summary>
        /// Joins the values of the last results with '|'. Example: values "A" and "B" build "|A|B",
        /// and Substring(1) drops the leading bar to give "A|B".
        /// </summary>
        public String GetResultString()
        {
            String sResults = String.Empty;
            foreach (BarcodeStats b in BarcodeResults)
            {
                sResults += "|" + b.Value;
            }
            // With no results, the string is empty and Substring(1) would throw, so this returns
            // early.
            if (sResults.Length == 0) return String.Empty;
            return sResults.Substring(1);
        }
        
        #endregion

        private BarcodeXpress _barX;
        private Boolean _EnableBarX;
        /// <summary>
        /// Typed as Array and filled via SetValue. RecognizeBarcodes casts it back to
        /// BarcodeType[].
        /// </summary>
        private Array _bxTypes;
        private string[] _BarcodeTypes;
        private String _Image = String.Empty;
        private int _BarcodeCount = 1;
        private AtalaImage _ataImage;
        /// <summary>
        /// Public so callers can read the per-barcode details that the last RecognizeBarcodes call
        /// produced.
        /// </summary>
        public BarcodeStats[] BarcodeResults;
        /// <summary>
        /// Raw Atalasoft results. GetFirstBarcode reads these directly.
        /// </summary>
        private BarCode[] ataResult = null;
        private Result[] bxResult = null;
        /// <summary>
        /// Created at construction, so every property setter that writes to it has an object ready.
        /// </summary>
        private ReadOpts BarcodeOptions = new ReadOpts();
        BarCodeReader Reader;
        private Boolean _EnhancedAnalysis;


        /// <summary>
        /// Runs whichever engine EnableBarX selects and replaces BarcodeResults with one
        /// BarcodeStats per barcode found, numbered from 0 in the engine's order.
        /// </summary>
        public void RecognizeBarcodes()
        {
            if (_EnableBarX)
            {
                // With no type list assigned, the Accusoft engine is asked for UNKNOWN.
                if (_bxTypes == null)
                {
                    _bxTypes = new BarcodeType[1];
                    _bxTypes.SetValue(BarcodeType.UNKNOWN, 0);
                }
                // Assumes _barX exists, which holds only while EnableBarX stays true.
                _barX.reader.BarcodeTypes = (BarcodeType[])_bxTypes;
                _barX.reader.Area = new Rectangle(0, 0, 0, 0);
                // Any failure, including a missing image, becomes an empty result set instead of
                // an exception.
                try
                {
                    bxResult = _barX.reader.Analyze(_ataImage.ToBitmap());
                }
                catch
                {
                    bxResult = new Result[0];
                }
                // The Accusoft confidence and checksum flag are copied as the engine reports them.
                BarcodeResults = new BarcodeStats[bxResult.Length];
                int x = 0;
                foreach (Result r in bxResult)
                {
                    BarcodeStats B = new BarcodeStats();
                    B.Sequence = x;
                    B.Value = r.BarcodeValue;
                    B.BarcodeType = r.BarcodeType.ToString();
                    B.CheckSumOK = r.ValidCheckSum;
                    B.Confidence = r.Confidence;
                    B.Engine = "Accusoft";
                    B.x = r.Area.X;
                    B.y = r.Area.Y;
                    B.w = r.Area.Width;
                    B.h = r.Area.Height;
                    BarcodeResults[x] = B;
                    x++;
                }
            }
            else
            {
                // With no symbology selected, or no image loaded, this returns without touching
                // BarcodeResults, so the previous results remain.
                if (BarcodeOptions.Symbology == Atalasoft.Barcoding.Reading.Symbologies.None) return;
                if (Reader == null) return;

                // Cleared first so a failed read never leaves the previous image's results behind.
                ataResult = null;
                try
                {
                    ataResult = Reader.ReadBars(BarcodeOptions);
                }
                catch
                {
                    ataResult = new BarCode[0];
                }

                BarcodeResults = new BarcodeStats[ataResult.Length];
                int x = 0;
                foreach (BarCode r in ataResult)
                {
                    BarcodeStats B = new BarcodeStats();
                    B.Sequence = x;
                    B.Value = r.DataString;
                    B.BarcodeType = r.Symbology.ToString();

                    // Atalasoft gives no confidence score here, so one is derived: a check
                    // character position of 0 or more counts as a valid checksum and scores 99.
                    // Otherwise the score is 0.
                    B.CheckSumOK = r.CheckCharPos >= 0; //should be -1 when there is no check character
                    if (B.CheckSumOK) B.Confidence = 99;
                    else B.Confidence = 0;
                    B.Engine = "Atalasoft";
                    B.x = r.BoundingRect.X;
                    B.y = r.BoundingRect.Y;
                    B.h = r.BoundingRect.Height;
                    B.w = r.BoundingRect.Width;
                    BarcodeResults[x] = B;
                    x++;
                }
            }
        }

    /// <summary>
    /// Loads the file, switches to enhanced analysis with the Barcodes symbology group, and returns
    /// the first decoded value, or an empty string.
    /// </summary>
    public String GetFirstBarcode(string ImageFile)
    {
        this.Image = ImageFile;
        // A read-back mismatch means the setter rejected the path because the file does not exist.
        if (this.Image != ImageFile) return String.Empty;
        this.EnhancedAnalysis = true;
        // Assigns the symbology outright, replacing any flags set through BarcodeTypes.
        this.BarcodeOptions.Symbology = Atalasoft.Barcoding.Reading.Symbologies.Barcodes;
        this.RecognizeBarcodes();
        // Reads only the Atalasoft results. When the Accusoft engine is enabled, RecognizeBarcodes
        // does not write ataResult.
        if (ataResult != null && ataResult.Length > 0)
        {
            return ataResult[0].DataString;
        }
        return String.Empty;
    }
    }

    /// <summary>
    /// One engine-neutral record per barcode. Engine names the source; x, y, w and h copy the
    /// bounding rectangle; Sequence is the position in the result list.
    /// </summary>
    public class BarcodeStats
    {
        public int Sequence = 0;
        public string Value = String.Empty;
        public string BarcodeType = String.Empty;
        public int Confidence = 0;
        public Boolean CheckSumOK = false;
        public string Engine = String.Empty;
        public int x = 0;
        public int y = 0;
        public int w = 0;
        public int h = 0;

    }

}
