// Stand-in for Accusoft BarcodeXpress (not served), reading with ZXing.Net. Types ZXing lacks
// read nothing; ZXing gives no confidence, so a decoded read has 100; the checksum counts as
// valid for the types whose check ZXing verifies (not Code 39, Codabar, 2 of 5). The
// licensing calls do nothing and grant nothing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using ZXing;

namespace Accusoft.BarcodeXpressSdk
{
    public enum BarcodeType
    {
        UNKNOWN, Australian4State, Aztec, BCDMatrix, Codabar, Code128, Code32, Code39, Code39Extended,
        Code93, Code93Extended, DataMatrix, Datalogic2of5, EAN128, Ean13, Ean8, Iata2of5, Industrial2of5,
        IntelligentMail, Interleaved2of5, InverseOfInterleaved2of5, Matrix2of5, PatchCode, Pdf417, Postnet,
        QRCode, RoyalPost, UPCA, UPCE, UPCE2, UPCE5,
    }

    public class Result
    {
        public string BarcodeValue;
        public BarcodeType BarcodeType;
        public bool ValidCheckSum;
        public int Confidence;
        public Rectangle Area;
    }

    public class Licensing
    {
        public void SetSolutionName(string name) { }
        public void SetSolutionKey(long key1, long key2, long key3, long key4) { }
        public void SetOEMLicenseKey(string key) { }
    }

    public class Reader
    {
        private static readonly Dictionary<BarcodeType, BarcodeFormat> Formats = new Dictionary<BarcodeType, BarcodeFormat>
        {
            { BarcodeType.Aztec, BarcodeFormat.AZTEC }, { BarcodeType.Codabar, BarcodeFormat.CODABAR },
            { BarcodeType.Code128, BarcodeFormat.CODE_128 }, { BarcodeType.EAN128, BarcodeFormat.CODE_128 },
            { BarcodeType.Code39, BarcodeFormat.CODE_39 }, { BarcodeType.Code39Extended, BarcodeFormat.CODE_39 },
            { BarcodeType.Code93, BarcodeFormat.CODE_93 }, { BarcodeType.Code93Extended, BarcodeFormat.CODE_93 },
            { BarcodeType.DataMatrix, BarcodeFormat.DATA_MATRIX }, { BarcodeType.Ean13, BarcodeFormat.EAN_13 },
            { BarcodeType.Ean8, BarcodeFormat.EAN_8 }, { BarcodeType.IntelligentMail, BarcodeFormat.IMB },
            { BarcodeType.Interleaved2of5, BarcodeFormat.ITF }, { BarcodeType.Pdf417, BarcodeFormat.PDF_417 },
            { BarcodeType.QRCode, BarcodeFormat.QR_CODE }, { BarcodeType.UPCA, BarcodeFormat.UPC_A },
            { BarcodeType.UPCE, BarcodeFormat.UPC_E }, { BarcodeType.UPCE2, BarcodeFormat.UPC_EAN_EXTENSION },
            { BarcodeType.UPCE5, BarcodeFormat.UPC_EAN_EXTENSION },
        };

        public BarcodeType[] BarcodeTypes = { BarcodeType.UNKNOWN };

        /// <summary>An empty area means the whole image.</summary>
        public Rectangle Area;

        public Result[] Analyze(Bitmap bitmap)
        {
            bool any = BarcodeTypes.Contains(BarcodeType.UNKNOWN);
            var wanted = Formats.Where(f => any || BarcodeTypes.Contains(f.Key)).ToList();
            var reader = new BarcodeReader { AutoRotate = true };
            reader.Options.TryHarder = true;
            reader.Options.PossibleFormats = wanted.Select(f => f.Value).Distinct().ToList();
            reader.Options.UseCode39ExtendedMode = wanted.Any(f => f.Key == BarcodeType.Code39Extended);
            Bitmap area = Area.IsEmpty ? bitmap : bitmap.Clone(Area, bitmap.PixelFormat);
            var results = reader.DecodeMultiple(area) ?? new ZXing.Result[0];
            return results.Select(r =>
            {
                var pts = r.ResultPoints.Where(p => p != null).ToArray();
                int x = (int)pts.Min(p => p.X), y = (int)pts.Min(p => p.Y);
                return new Result
                {
                    BarcodeValue = r.Text,
                    BarcodeType = wanted.First(f => f.Value == r.BarcodeFormat).Key,
                    ValidCheckSum = r.BarcodeFormat != BarcodeFormat.CODE_39 && r.BarcodeFormat != BarcodeFormat.CODABAR && r.BarcodeFormat != BarcodeFormat.ITF,
                    Confidence = 100,
                    Area = new Rectangle(Area.X + x, Area.Y + y, (int)pts.Max(p => p.X) - x, (int)pts.Max(p => p.Y) - y),
                };
            }).OrderBy(r => r.Area.Y).ThenBy(r => r.Area.X).ToArray();
        }
    }

    public class BarcodeXpress : IDisposable
    {
        public Licensing Licensing = new Licensing();
        public Reader reader = new Reader();

        /// <summary>
        /// Dispose releases nothing here, whereas the real component frees its reading engine.
        /// </summary>
        public void Dispose() { }
    }
}
