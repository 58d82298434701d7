// Stand-in for Atalasoft's barcode reader (not served), doing the reading with ZXing.Net.
// Symbologies ZXing lacks (postal codes, Patch, Code 11/32, IATA and industrial 2 of 5,
// Telepen, Micro QR, composite) read nothing. ZXing gives no confidence: every decoded read has
// confidence 1. CheckCharPos is the position of a check character found in DataString (EAN/UPC
// always, Code 39 when its last character is the mod 43 check of the others), else -1.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Atalasoft.Imaging;
using ZXing;

namespace Atalasoft.Barcoding.Reading
{
    public enum Symbologies : long
    {
        None = 0, NoSymbology = 0,
        Code39 = 1 << 0, Code128 = 1 << 1, Code93 = 1 << 2, Codabar = 1 << 3, Interleaved2of5 = 1 << 4,
        EAN13 = 1 << 5, Ean13 = EAN13, EAN8 = 1 << 6, Ean8 = EAN8, UPCA = 1 << 7, UpcA = UPCA,
        UPCE = 1 << 8, UpcE = UPCE, UPCE2 = 1 << 9, Postnet2 = UPCE2, UPCE5 = 1 << 10, Postnet5 = UPCE5,
        RSS14 = 1 << 11, RSSLimited = 1 << 12, RssLimited = RSSLimited, Code11 = 1 << 13, Code32 = 1 << 14,
        IATA2of5 = 1 << 15, Industrial2of5 = 1 << 16, Telepen = 1 << 17, PatchCode = 1 << 18,
        PostNet = 1 << 19, Planet = 1 << 20, AustraliaPost = 1 << 21, AustralianPost = AustraliaPost,
        RoyalMail = 1 << 22, RoyalPost = RoyalMail, IntelligentMail = 1 << 23,
        Barcodes = (1 << 24) - 1,
        QRCode = 1 << 24, QR = QRCode, MicroQRCode = 1 << 25, MicroQR = MicroQRCode,
        DataMatrix = 1 << 26, PDF417 = 1 << 27, Composite = 1 << 28,
        Any = (1 << 29) - 1,
    }

    public enum Directions { LeftRight, Horizontal, All, Any = All }

    public enum ReadingQuality { FastButLessReliable, Blue, High, RedNBlue }

    public class ReadOpts
    {
        public Symbologies Symbology;
        public Directions Direction;
        public ReadingQuality ReadingQuality;
        public int ScanBarsToRead = 1;
        /// <summary>
        /// ScanInterval is never read here, and ZXing picks its own rows, whereas the real reader
        /// spaces its scan lines by ScanInterval pixels.
        /// </summary>
        public int ScanInterval = 5;
    }

    public class BarCode
    {
        public string DataString;
        public Symbologies Symbology;
        public int CheckCharPos = -1;
        public double Confidence;
        public Rectangle BoundingRect;
    }

    public class BarCodeReader
    {
        private static readonly Dictionary<Symbologies, BarcodeFormat> Formats = new Dictionary<Symbologies, BarcodeFormat>
        {
            { Symbologies.Code39, BarcodeFormat.CODE_39 }, { Symbologies.Code128, BarcodeFormat.CODE_128 },
            { Symbologies.Code93, BarcodeFormat.CODE_93 }, { Symbologies.Codabar, BarcodeFormat.CODABAR },
            { Symbologies.Interleaved2of5, BarcodeFormat.ITF }, { Symbologies.EAN13, BarcodeFormat.EAN_13 },
            { Symbologies.EAN8, BarcodeFormat.EAN_8 }, { Symbologies.UPCA, BarcodeFormat.UPC_A },
            { Symbologies.UPCE, BarcodeFormat.UPC_E }, { Symbologies.UPCE2, BarcodeFormat.UPC_EAN_EXTENSION },
            { Symbologies.UPCE5, BarcodeFormat.UPC_EAN_EXTENSION }, { Symbologies.RSS14, BarcodeFormat.RSS_14 },
            { Symbologies.IntelligentMail, BarcodeFormat.IMB }, { Symbologies.QRCode, BarcodeFormat.QR_CODE },
            { Symbologies.DataMatrix, BarcodeFormat.DATA_MATRIX }, { Symbologies.PDF417, BarcodeFormat.PDF_417 },
        };

        private const string Code39Chars = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%";
        private readonly AtalaImage _image;

        public BarCodeReader(AtalaImage image) : this(image, false) { }

        public BarCodeReader(AtalaImage image, bool cacheImage)
        {
            _image = image;
        }

        /// <summary>The barcodes of the chosen symbologies, top to bottom, at most ScanBarsToRead.</summary>
        public BarCode[] ReadBars(ReadOpts options)
        {
            var formats = Formats.Where(f => (options.Symbology & f.Key) != 0).Select(f => f.Value).Distinct().ToList();
            if (formats.Count == 0)
                return new BarCode[0];
            var reader = new BarcodeReader { AutoRotate = options.Direction == Directions.All };
            reader.Options.PossibleFormats = formats;
            reader.Options.TryHarder = options.ReadingQuality == ReadingQuality.High || options.ReadingQuality == ReadingQuality.RedNBlue;
            Result[] results;
            using (Bitmap bmp = _image.ToBitmap())
                results = reader.DecodeMultiple(bmp) ?? new Result[0];
            return results.Select(ToBarCode).OrderBy(b => b.BoundingRect.Y).ThenBy(b => b.BoundingRect.X)
                .Take(Math.Max(options.ScanBarsToRead, 1)).ToArray();
        }

        private static BarCode ToBarCode(Result r)
        {
            var pts = r.ResultPoints.Where(p => p != null).ToArray();
            int x = (int)pts.Min(p => p.X), y = (int)pts.Min(p => p.Y);
            var bc = new BarCode
            {
                DataString = r.Text,
                Symbology = Formats.First(f => f.Value == r.BarcodeFormat).Key,
                Confidence = 1,
                BoundingRect = new Rectangle(x, y, (int)pts.Max(p => p.X) - x, (int)pts.Max(p => p.Y) - y),
            };
            switch (r.BarcodeFormat)
            {
                case BarcodeFormat.EAN_13: case BarcodeFormat.EAN_8: case BarcodeFormat.UPC_A: case BarcodeFormat.UPC_E:
                    bc.CheckCharPos = r.Text.Length - 1;
                    break;
                case BarcodeFormat.CODE_39:
                    int sum = 0;
                    for (int i = 0; i < r.Text.Length - 1; i++)
                        sum += Code39Chars.IndexOf(r.Text[i]);
                    if (r.Text.Length > 1 && Code39Chars[sum % 43] == r.Text[r.Text.Length - 1])
                        bc.CheckCharPos = r.Text.Length - 1;
                    break;
            }
            return bc;
        }
    }
}
