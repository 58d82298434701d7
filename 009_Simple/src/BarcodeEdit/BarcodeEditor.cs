/*
 * Reads barcodes from an image file with the Atalasoft reader, turns each hit into a BarcodeStats
 * record, and maps those records onto index fields from the job settings. One shared ReadOpts
 * object collects options from several property setters (symbology flags, barcode count, quality),
 * and setting the image builds the reader. So the image and options must be in place before
 * RecognizeBarcodes runs. After a read, BarcodeResults feeds GetResultString and GetMatchingField,
 * which marks records as matched so that repeated values land in different fields. GetFirstBarcode
 * is a one-call path that forces a broad, thorough scan.
 */
namespace Simple.BarcodeEdit
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using Simple.FileEditor;
    using Atalasoft.Barcoding.Reading;
    using Atalasoft.Imaging;
    using Simple.Settings;


    /// <summary>
    /// Holds one image, one reader bound to it and one set of read options, all reused across
    /// calls, so options changed by one method stay in effect for later reads.
    /// </summary>
    public class BarcodeEditor : FileBase
    {
        /// <summary>
        /// Stays null when the constructor gets no settings, and the post-read handling in
        /// RecognizeBarcodes is then skipped; GetMatchingField needs it and returns -1 without it.
        /// </summary>
        private UserSettings JobSettings;
        private Simple.Settings.Barcode BarcodeSettings;
        /// <summary>
        /// Keeps the names exactly as split from the setter input, including names that add no
        /// symbology flag.
        /// </summary>
        private string[] _BarcodeTypes;
        private AtalaImage _ataImage;
        private string _Image = string.Empty;
        /// <summary>
        /// The initial 1 is not copied into BarcodeOptions.ScanBarsToRead; only the BarcodeCount
        /// setter does that.
        /// </summary>
        private int _BarcodeCount = 1;
        public List<BarcodeStats> BarcodeResults;
        /// <summary>
        /// Raw results of the last ReadBars call, kept so GetFirstBarcode can return the
        /// unprocessed first value.
        /// </summary>
        BarCode[] ataResult;
        BarCodeReader Reader;
        /// <summary>
        /// Shared by the BarcodeTypes, BarcodeCount and EnhancedAnalysis setters and passed as-is
        /// to ReadBars.
        /// </summary>
        ReadOpts BarcodeOptions = new ReadOpts();
        private bool _EnhancedAnalysis;

        public BarcodeEditor(string ImageFile = "", UserSettings Settings = null)
        {
            // The setter ignores paths that do not exist, so a bad path leaves no image and no
            // reader, and RecognizeBarcodes then returns at once.
            if (ImageFile.Length > 0)
            {
                this.Image = ImageFile;
            }

            // Sets the fast scan options first, so a missing settings object still leaves
            // BarcodeOptions filled in.
            this.EnhancedAnalysis = false;

            if (Settings != null)
            {
                this.JobSettings = Settings;
                this.BarcodeSettings = this.JobSettings.ConfigFile.Job.Barcode;
                this.EnhancedAnalysis = (this.BarcodeSettings.BarcodeEnhanced);
                this.BarcodeTypes = this.BarcodeSettings.BarcodeType;

                // Expects one barcode per index field, so a job with 3 fields asks the reader for
                // up to 3 barcodes.
                this.BarcodeCount = this.JobSettings.ConfigFile.Job.Index.FieldList.Count;

            }
        }

        public string Image
        {
            get
            {
                return this._Image;
            }

            set
            {
                // Assigning the current path again is a no-op, so the image is not reloaded and
                // the reader is not rebuilt.
                if (value != this._Image)
                {
                    // A missing file is silently ignored and the old path stays, which
                    // GetFirstBarcode detects by reading the property back.
                    if (File.Exists(value))
                    {
                        this._Image = value;
                        this.ataImage = new AtalaImage(this._Image);
                    }
                }
            }
        }

        public int BarcodeCount
        {
            get { return this._BarcodeCount; }
            set
            {
                this._BarcodeCount = value;
                // Kept in step with the options so the next read uses the new count.
                this.BarcodeOptions.ScanBarsToRead = this._BarcodeCount;
            }
        }

        public string BarcodeTypes
        {
            // Returns the stored names, not the active flags, so unmapped names such as "Aztec"
            // still appear here.
            get { return string.Join("|", this._BarcodeTypes); }
            set
            {
                // Flags are only ORed into the existing Symbology and never cleared, so setting
                // this twice reads the union of both lists. For example, "Code 128|QR Code"
                // followed by "EAN 8" enables all three.
                this._BarcodeTypes = value.Split('|');

                foreach (string s in this._BarcodeTypes)
                {
                    // Names are matched exactly and case-sensitively; any name that is not listed
                    // falls to default and adds nothing.
                    switch (s)
                    {
                        // These five names are accepted but add no symbology flag, so on their own
                        // they leave Symbology empty and RecognizeBarcodes does nothing.
                        case @"IATA 2 of 5":
                            break;

                        case @"Datalogic 2 of 5":
                            break;

                        case @"BCD Matrix":
                            break;

                        case @"Matrix 2 of 5":
                            break;

                        case @"Aztec":
                            break;

                        case @"Unknown or all":
                            // Adds the same full set that GetFirstBarcode assigns, Composite
                            // included.
                            this.BarcodeOptions.Symbology |= Symbologies.AustraliaPost |
                                                             Symbologies.Codabar |
                                                             Symbologies.Code11 |
                                                             Symbologies.Code128 |
                                                             Symbologies.Code32 |
                                                             Symbologies.Code39 |
                                                             Symbologies.Code93 |
                                                             Symbologies.DataMatrix |
                                                             Symbologies.EAN13 |
                                                             Symbologies.EAN8 |
                                                             Symbologies.IATA2of5 |
                                                             Symbologies.IntelligentMail |
                                                             Symbologies.Interleaved2of5 |
                                                             Symbologies.MicroQRCode |
                                                             Symbologies.PatchCode |
                                                             Symbologies.PDF417 |
                                                             Symbologies.Planet |
                                                             Symbologies.Postnet2 |
                                                             Symbologies.Postnet5 |
                                                             Symbologies.PostNet |
                                                             Symbologies.QRCode |
                                                             Symbologies.RoyalMail |
                                                             Symbologies.RSS14 |
                                                             Symbologies.RSSLimited |
                                                             Symbologies.Telepen |
                                                             Symbologies.UPCA |
                                                             Symbologies.UPCE |
                                                             Symbologies.Composite;
                            break;

                        case @"Australian Post 4 State":
                            this.BarcodeOptions.Symbology |= Symbologies.AustraliaPost;
                            break;

                        case @"Codabar":
                            this.BarcodeOptions.Symbology |= Symbologies.Codabar;
                            break;

                        case @"Code 11":
                            this.BarcodeOptions.Symbology |= Symbologies.Code11;
                            break;

                        case @"Code 128":
                            this.BarcodeOptions.Symbology |= Symbologies.Code128;
                            break;

                        case @"Code 32":
                            this.BarcodeOptions.Symbology |= Symbologies.Code32;
                            break;

                        case @"Code 39":
                            this.BarcodeOptions.Symbology |= Symbologies.Code39;
                            break;

                        // All three Code 39 names enable the one Code39 flag, and the two Code 93
                        // names below likewise share Code93.
                        case @"Code 39 (3 of 9)":
                            this.BarcodeOptions.Symbology |= Symbologies.Code39;
                            break;

                        case @"Code 39 Extended":
                            this.BarcodeOptions.Symbology |= Symbologies.Code39;
                            break;

                        case @"Code 93":
                            this.BarcodeOptions.Symbology |= Symbologies.Code93;
                            break;

                        case @"Code 93 Extended":
                            this.BarcodeOptions.Symbology |= Symbologies.Code93;
                            break;

                        case @"DataMatrix":
                            this.BarcodeOptions.Symbology |= Symbologies.DataMatrix;
                            break;

                        case @"EAN 13":
                            this.BarcodeOptions.Symbology |= Symbologies.EAN13;
                            break;

                        case @"EAN 8":
                            this.BarcodeOptions.Symbology |= Symbologies.EAN8;
                            break;

                        // This name maps to the IATA2of5 flag.
                        case @"Industry 2 of 5":
                            this.BarcodeOptions.Symbology |= Symbologies.IATA2of5;
                            break;

                        case @"IntelligentMail":
                            this.BarcodeOptions.Symbology |= Symbologies.IntelligentMail;
                            break;

                        case @"Interleaved 2 of 5":
                            this.BarcodeOptions.Symbology |= Symbologies.Interleaved2of5;
                            break;

                        case @"Micro QRCode":
                            this.BarcodeOptions.Symbology |= Symbologies.MicroQRCode;
                            break;

                        case @"Patch Code":
                            this.BarcodeOptions.Symbology |= Symbologies.PatchCode;
                            break;

                        case @"PDF417":
                            this.BarcodeOptions.Symbology |= Symbologies.PDF417;
                            break;

                        case @"Planet":
                            this.BarcodeOptions.Symbology |= Symbologies.Planet;
                            break;

                        // The add-on names map to the Postnet2 and Postnet5 flags.
                        case @"Add 2":
                            this.BarcodeOptions.Symbology |= Symbologies.Postnet2;
                            break;

                        case @"Add 5":
                            this.BarcodeOptions.Symbology |= Symbologies.Postnet5;
                            break;

                        case @"PostNet":
                            this.BarcodeOptions.Symbology |= Symbologies.PostNet;
                            break;

                        case @"QR Code":
                            this.BarcodeOptions.Symbology |= Symbologies.QRCode;
                            break;

                        case @"Royal Post 4 State":
                            this.BarcodeOptions.Symbology |= Symbologies.RoyalMail;
                            break;

                        case @"RSS14":
                            this.BarcodeOptions.Symbology |= Symbologies.RSS14;
                            break;

                        case @"RSSLimited":
                            this.BarcodeOptions.Symbology |= Symbologies.RSSLimited;
                            break;

                        case @"Telepen":
                            this.BarcodeOptions.Symbology |= Symbologies.Telepen;
                            break;

                        case @"UPC-A":
                            this.BarcodeOptions.Symbology |= Symbologies.UPCA;
                            break;

                        case @"UPC-E":
                            this.BarcodeOptions.Symbology |= Symbologies.UPCE;
                            break;

                        default:
                            break;
                    }
                }
            }
        }

        public AtalaImage ataImage
        {
            get
            {
                return this._ataImage;
            }

            set
            {
                this._ataImage = value;
                // A new reader is built for each image. Assigning null leaves the previous reader
                // in place.
                if (this._ataImage != null)
                {
                    this.Reader = new BarCodeReader(this._ataImage, true);
                }
            }
        }

        public bool EnhancedAnalysis
        {
            get
            {
                return this._EnhancedAnalysis;
            }

            set
            {
                this._EnhancedAnalysis = value;
                // Enhanced mode trades speed for recall: high quality, a scan line every 2 pixels
                // and all directions, against fast quality, every 5 pixels, left to right only.
                if (this._EnhancedAnalysis)
                {
                    this.BarcodeOptions.ReadingQuality = ReadingQuality.High;
                    this.BarcodeOptions.ScanInterval = 2;
                    this.BarcodeOptions.Direction = Directions.All;
                }
                else
                {
                    this.BarcodeOptions.ReadingQuality = ReadingQuality.FastButLessReliable;
                    this.BarcodeOptions.ScanInterval = 5;
                    this.BarcodeOptions.Direction = Directions.LeftRight;
                }
            }
        }

        public string GetResultString()
        {
            // Builds "|v1|v2…" and then drops the leading bar. For values "A" and "B" that gives
            // "|A|B", returned as "A|B".
            string result = string.Empty;
            if (this.BarcodeResults != null)
            {
                foreach (BarcodeStats entry in this.BarcodeResults)
                {
                    result += "|" + entry.Value;
                }
            }

            // Null or empty results give "", and a single empty value gives "|", which trims to
            // "".
            if (string.IsNullOrEmpty(result))
            { 
                return string.Empty;
            }
            else
            {
                return result.Substring(1);
            }
        }
        
        public void RecognizeBarcodes()
        {
            // Both early returns leave BarcodeResults and ataResult from the previous read
            // untouched.
            if (this.BarcodeOptions.Symbology == Symbologies.NoSymbology)
            {
                return;
            }

            if (this.Reader == null)
            {
                return;
            }

            ataResult = null;
            // A reader exception is swallowed and treated as no barcodes found, which leaves an
            // empty result list.
            try
            {
                ataResult = this.Reader.ReadBars(this.BarcodeOptions);
            }
            catch
            {
            }

            // A fresh list replaces earlier results, including their Matched flags.
            this.BarcodeResults = new List<BarcodeStats>();
            if (ataResult == null)
            {
                return;
            }

            int sequence = 0;
            foreach (BarCode entry in ataResult)
            {
                var barStat = new BarcodeStats();
                // Zero-based position in the reader's output order.
                barStat.Sequence = sequence;
                barStat.Value = entry.DataString;
                barStat.BarcodeType = entry.Symbology.ToString();
                // A negative CheckCharPos means no check character was located.
                barStat.CheckSumOK = entry.CheckCharPos >= 0;
                // Scales the reader's 0–1 confidence to a whole percentage, truncating, so 0.876
                // becomes 87.
                barStat.Confidence = (int)(entry.Confidence * 100);

                // This branch runs only when a check character was found and checksum handling is
                // on. Every other read, including one without a check character or any read while
                // checksum handling is off, goes to the poor-read handling below. Without job
                // settings the value is kept as read.
                if (barStat.CheckSumOK && this.BarcodeSettings != null && this.BarcodeSettings.BarcodeChecksum)
                {
                    if (this.BarcodeSettings.BarcodeChecksumDelete)
                    {
                        if (entry.CheckCharPos > 0)
                        {
                            // Cuts out only the check character. For "12345" with CheckCharPos 4
                            // the result is "1234".
                            barStat.Value = barStat.Value.Substring(0, entry.CheckCharPos) + barStat.Value.Substring(entry.CheckCharPos+1);
                        }
                        else if (entry.CheckCharPos == 0)
                        {
                            barStat.Value = barStat.Value.Substring(1);
                        }
                    }
                }
                else if (this.BarcodeSettings != null)
                {
                    // The mode text is compared case-insensitively. A read below the confidence
                    // threshold, say 75 against 80, is replaced with the mode text itself unless
                    // the mode is "use barcode value" (keep it) or "do nothing" (blank it).
                    if (this.BarcodeSettings.BadBarcodes.ToUpper() != "USE BARCODE VALUE" &&
                        barStat.Confidence < this.BarcodeSettings.BarcodeConfidence)
                    {
                        if (this.BarcodeSettings.BadBarcodes.ToUpper() != "DO NOTHING")
                        {
                            barStat.Value = this.BarcodeSettings.BadBarcodes;
                        }
                        else
                        {
                            barStat.Value = "";
                        }
                    }
                }

                barStat.Engine = "Atalasoft";

                // Bounds are kept so GetMatchingField can test whether a barcode lies inside a
                // field's zone.
                barStat.BoundsX = entry.BoundingRect.X;
                barStat.BoundsY = entry.BoundingRect.Y;
                barStat.BoundsHeight = entry.BoundingRect.Height;
                barStat.BoundsWidth = entry.BoundingRect.Width;

                this.BarcodeResults.Add(barStat);
                sequence++;
            }
        }

        public string GetFirstBarcode(string ImageFile)
        {
            // If the file does not exist the setter leaves the old path, so the mismatch check
            // below returns "" instead of reading the wrong image.
            this.Image = ImageFile;
            if (this.Image != ImageFile) return string.Empty;
            // Forces the thorough scan options, and these stay in effect for later reads on this
            // instance.
            this.EnhancedAnalysis = true;
            // Plain assignment replaces any symbologies chosen earlier rather than adding to them.
            this.BarcodeOptions.Symbology = Symbologies.AustraliaPost |
                                            Symbologies.Codabar |
                                            Symbologies.Code11 |
                                            Symbologies.Code128 |
                                            Symbologies.Code32 |
                                            Symbologies.Code39 |
                                            Symbologies.Code93 |
                                            Symbologies.DataMatrix |
                                            Symbologies.EAN13 |
                                            Symbologies.EAN8 |
                                            Symbologies.IATA2of5 |
                                            Symbologies.IntelligentMail |
                                            Symbologies.Interleaved2of5 |
                                            Symbologies.MicroQRCode |
                                            Symbologies.PatchCode |
                                            Symbologies.PDF417 |
                                            Symbologies.Planet |
                                            Symbologies.Postnet2 |
                                            Symbologies.Postnet5 |
                                            Symbologies.PostNet |
                                            Symbologies.QRCode |
                                            Symbologies.RoyalMail |
                                            Symbologies.RSS14 |
                                            Symbologies.RSSLimited |
                                            Symbologies.Telepen |
                                            Symbologies.UPCA |
                                            Symbologies.UPCE |
                                            Symbologies.Composite;

            this.RecognizeBarcodes();

            // Returns the raw DataString of the first hit, not the processed Value in
            // BarcodeResults, so check-character removal and bad-read replacement do not apply
            // here.
            if (ataResult != null && ataResult.Length > 0)
            {
                return ataResult[0].DataString;
            }
            else
            {
                return string.Empty;
            }
                        
        }

        public int GetMatchingField(string value)
        {
            try
            {
                // Takes results in reading order and uses the first unmatched one with an equal
                // value. With two "X" barcodes, the first call claims the first one and the next
                // call the second.
                foreach (var barcode in this.BarcodeResults)
                {
                    if (barcode.Value == value && !barcode.Matched)
                    {
                        foreach (IndexField field in this.JobSettings.ConfigFile.Job.Index.FieldList)
                        {
                            // Only barcode fields (case-insensitive type) without a dictionary or
                            // template can take a value directly.
                            if (field.Type.ToUpper() == "BARCODE")
                            {
                                if (!field.UseDictionary.Value && string.IsNullOrEmpty(field.Template))
                                {
                                    // A zone with zero width and height accepts a barcode anywhere
                                    // on the page, with no checksum condition.
                                    if (field.ZoneH == 0 && field.ZoneW == 0)
                                    {
                                        barcode.Matched = true;
                                        return field.Number - 1;
                                    }
                                    else if (field.ZoneX <= barcode.BoundsX && field.ZoneY <= barcode.BoundsY &&
                                            field.ZoneX + field.ZoneW >= barcode.BoundsX + barcode.BoundsWidth &&
                                            field.ZoneY + field.ZoneH >= barcode.BoundsY + barcode.BoundsHeight)
                                    {
                                        // Accepts the read when its check character was found or
                                        // when checksum handling is off.
                                        if ((barcode.CheckSumOK) || ((! barcode.CheckSumOK) && (! this.BarcodeSettings.BarcodeChecksum)))
                                        {
                                            // Marking the record matched keeps later calls from
                                            // assigning the same barcode again.
                                            barcode.Matched = true;
                                            // Field numbers are one-based, while the returned
                                            // index is zero-based.
                                            return field.Number - 1;
                                        }

                                    }
                                }
                            }
                        }
                    }
                }

                // Also reached when the value exists but no eligible field accepts it.
                return -1;
            }
            catch (Exception)
            {
                // Any exception, such as one raised when no read has run yet or no job settings
                // were given, is reported as no match.
                return -1;
            }
        }

    }

    /// <summary>
    /// Per-barcode record built by RecognizeBarcodes; its Value may differ from the raw read after
    /// checksum or bad-read handling.
    /// </summary>
    public class BarcodeStats
    {
        public int Sequence;
        /// <summary>
        /// Percentage from 0 to 100, compared against the job's confidence threshold.
        /// </summary>
        public int Confidence;
        public bool CheckSumOK;
        public string Value = string.Empty;
        public string BarcodeType = string.Empty;
        public string Engine = string.Empty;
        /// <summary>
        /// Pixel bounds of the barcode taken from the reader's bounding rectangle.
        /// </summary>
        public int BoundsX;
        public int BoundsY;
        public int BoundsWidth;
        public int BoundsHeight;
        /// <summary>
        /// Set by GetMatchingField once the record has been assigned to a field.
        /// </summary>
        public bool Matched;
    }
}
