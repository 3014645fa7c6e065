// Stand-in for Softek's SoftekBarcodeNet.BarcodeReader: reads the barcodes of the enabled types from one
// page of an image file (TIFF pages, JPEG, PNG, BMP) or a PDF (page rendered by Debian's pdftoppm) through
// ZXing.Net. LicenseKey only stores the value; the tuning settings that ZXing has no use for are only stored.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using ZXing;

namespace SoftekBarcodeNet
{
    public class BarcodeReader
    {
        public string LicenseKey { get; set; }
        public bool ReadCode128 { get; set; }
        public bool ReadShortCode128 { get; set; }
        public bool ReadCode39 { get; set; }
        public bool ExtendedCode39 { get; set; }
        public bool Code39NeedStartStop { get; set; }
        public bool ReadCode25 { get; set; }
        public bool ReadCode25ni { get; set; }
        public bool ReadEAN13 { get; set; }
        public bool ReadEAN8 { get; set; }
        public bool ReadUPCA { get; set; }
        public bool ReadUPCE { get; set; }
        public bool ReadCodabar { get; set; }
        public bool ReadPDF417 { get; set; }
        public bool ReadDataMatrix { get; set; }
        public bool ReadQRCode { get; set; }
        public bool ReadPatchCodes { get; set; }
        public bool MultipleRead { get; set; } = true;
        public bool AllowDuplicateValues { get; set; } = true;
        public bool BarcodesAtTopOfPage { get; set; }
        public bool Despeckle { get; set; }
        public bool MedianFilter { get; set; }
        public int NoiseReduction { get; set; }
        public int QuietZoneSize { get; set; }
        public int LineJump { get; set; } = 1;
        public int SkewLineJump { get; set; }
        public int SkewTolerance { get; set; }
        public int ColorThreshold { get; set; }
        public int ColorProcessingLevel { get; set; }
        public int GammaCorrection { get; set; }
        public int DatabarOptions { get; set; }
        public int DeskewMode { get; set; }
        /// <summary>1 left to right, 2 right to left, 4 top to bottom, 8 bottom to top.</summary>
        public int ScanDirection { get; set; } = 15;
        public int MinLength { get; set; }
        public int MaxLength { get; set; } = 999;
        public int PageNo { get; set; } = 1;

        class Found { public string Value, Type; public Rectangle Rect; public int Direction, Quality; }
        readonly List<Found> found = new List<Found>();

        /// <summary>Reads page PageNo of the file; returns the number of barcodes found.</summary>
        public int ScanBarCode(string fileName)
        {
            found.Clear();
            var formats = new List<BarcodeFormat>();
            // ReadCode25ni and ReadPatchCodes add no format, so non-interleaved 2 of 5 barcodes
            // and patch codes are never reported here, unlike in Softek's reader, which looks for
            // them when these flags are set; with only those flags set, ScanBarCode returns 0.
            if (ReadCode128 || ReadShortCode128) formats.Add(BarcodeFormat.CODE_128);
            if (ReadCode39) formats.Add(BarcodeFormat.CODE_39);
            if (ReadCode25) formats.Add(BarcodeFormat.ITF);
            if (ReadEAN13) formats.Add(BarcodeFormat.EAN_13);
            if (ReadEAN8) formats.Add(BarcodeFormat.EAN_8);
            if (ReadUPCA) formats.Add(BarcodeFormat.UPC_A);
            if (ReadUPCE) formats.Add(BarcodeFormat.UPC_E);
            if (ReadCodabar) formats.Add(BarcodeFormat.CODABAR);
            if (ReadPDF417) formats.Add(BarcodeFormat.PDF_417);
            if (ReadDataMatrix) formats.Add(BarcodeFormat.DATA_MATRIX);
            if (ReadQRCode) formats.Add(BarcodeFormat.QR_CODE);
            if (formats.Count == 0) return 0;
            using (var page = LoadPage(fileName, Math.Max(1, PageNo)))
            {
                var reader = new ZXing.BarcodeReader();
                reader.Options.TryHarder = true;
                reader.Options.PossibleFormats = formats;
                reader.Options.UseCode39ExtendedMode = ExtendedCode39;
                var lum = new BitmapLuminanceSource(page);
                var results = new List<Result>(Decode(reader, lum));
                // Top-to-bottom and bottom-to-top bars: a pass over the page turned a quarter, points turned back.
                if ((ScanDirection & 12) != 0)
                    foreach (var r in Decode(reader, lum.rotateCounterClockwise()))
                    {
                        var back = new Result(r.Text, r.RawBytes, r.ResultPoints.Select(p => new ResultPoint(lum.Width - 1 - p.Y, p.X)).ToArray(), r.BarcodeFormat);
                        back.putAllMetadata(r.ResultMetadata);
                        results.Add(back);
                    }
                foreach (var r in results)
                {
                    if (r.Text.Length < MinLength || (MaxLength > 0 && r.Text.Length > MaxLength)) continue;
                    var f = Measure(r, lum);
                    if (found.Any(o => o.Value == f.Value && (!AllowDuplicateValues || (o.Type == f.Type && o.Rect.IntersectsWith(f.Rect))))) continue;
                    found.Add(f);
                }
            }
            if (BarcodesAtTopOfPage) found.Sort((a, b) => a.Rect.Top.CompareTo(b.Rect.Top));
            return found.Count;
        }

        public string GetBarString(int index) => Item(index)?.Value ?? "";
        public string GetBarStringType(int index) => Item(index)?.Type ?? "";
        public int GetBarStringDirection(int index) => Item(index)?.Direction ?? 0;
        public Rectangle GetBarStringRect(int index) => Item(index)?.Rect ?? Rectangle.Empty;
        public int GetBarStringQualityScore(int index) => Item(index)?.Quality ?? 0;

        IEnumerable<Result> Decode(ZXing.BarcodeReader reader, LuminanceSource lum) =>
            (MultipleRead ? reader.DecodeMultiple(lum) : new[] { reader.Decode(lum) })?.Where(r => r != null) ?? Enumerable.Empty<Result>();

        Found Item(int index) => index >= 1 && index <= found.Count ? found[index - 1] : null;

        static Bitmap LoadPage(string fileName, int page)
        {
            if (Path.GetExtension(fileName).Equals(".pdf", StringComparison.OrdinalIgnoreCase))
            {
                string prefix = Path.Combine(Path.GetTempPath(), "sbn" + Guid.NewGuid().ToString("N"));
                var psi = new ProcessStartInfo("pdftoppm", $"-r 200 -gray -singlefile -f {page} -l {page} -png \"{fileName}\" \"{prefix}\"") { UseShellExecute = false, RedirectStandardError = true };
                using (var p = Process.Start(psi)) { p.StandardError.ReadToEnd(); p.WaitForExit(); }
                if (!File.Exists(prefix + ".png")) throw new IOException("Cannot render page " + page + " of " + fileName);
                try { using (var img = Image.FromFile(prefix + ".png")) return new Bitmap(img); }
                finally { File.Delete(prefix + ".png"); }
            }
            // Through a FileStream, whose paths Mono maps (MONO_IOMAP) as the program's backslash paths need.
            using (var fs = File.OpenRead(fileName))
            using (var img = Image.FromStream(fs))
            {
                int frames = img.GetFrameCount(FrameDimension.Page);
                if (page > frames) throw new ArgumentOutOfRangeException(nameof(page), "The file has " + frames + " page(s)");
                img.SelectActiveFrame(FrameDimension.Page, page - 1);
                return new Bitmap(img);
            }
        }

        static readonly Dictionary<BarcodeFormat, string> TypeNames = new Dictionary<BarcodeFormat, string>
        {
            [BarcodeFormat.CODE_128] = "CODE128", [BarcodeFormat.CODE_39] = "CODE39", [BarcodeFormat.ITF] = "CODE25",
            [BarcodeFormat.EAN_13] = "EAN13", [BarcodeFormat.EAN_8] = "EAN8", [BarcodeFormat.UPC_A] = "UPCA",
            [BarcodeFormat.UPC_E] = "UPCE", [BarcodeFormat.CODABAR] = "CODABAR", [BarcodeFormat.PDF_417] = "PDF417",
            [BarcodeFormat.DATA_MATRIX] = "DATAMATRIX", [BarcodeFormat.QR_CODE] = "QRCODE",
        };

        // Rectangle, reading direction and quality. 2-D codes: box of the finder points, quality lowered by
        // each corrected error. 1-D codes: ZXing gives the scan line; the bars are followed across it while
        // each line repeats the scan line's bar pattern, and the quality is how closely they repeat it.
        static Found Measure(Result r, LuminanceSource lum)
        {
            var f = new Found { Value = r.Text, Type = TypeNames.TryGetValue(r.BarcodeFormat, out var t) ? t : r.BarcodeFormat.ToString(), Quality = 100 };
            var pts = r.ResultPoints.Where(p => p != null).ToArray();
            if (pts.Length == 0) return f;
            int x0 = (int)pts.Min(p => p.X), x1 = (int)pts.Max(p => p.X), y0 = (int)pts.Min(p => p.Y), y1 = (int)pts.Max(p => p.Y);
            float dx = pts[pts.Length - 1].X - pts[0].X, dy = pts[pts.Length - 1].Y - pts[0].Y;
            if (pts.Length > 2)
            {
                f.Rect = Rectangle.FromLTRB(x0, y0, x1, y1);
                f.Direction = 1;
                if (r.ResultMetadata != null && r.ResultMetadata.TryGetValue(ResultMetadataType.ERRORS_CORRECTED, out var e))
                    f.Quality = Math.Max(0, 100 - 10 * Convert.ToInt32(e));
                return f;
            }
            bool horizontal = Math.Abs(dx) >= Math.Abs(dy);
            f.Direction = horizontal ? (dx >= 0 ? 1 : 2) : (dy >= 0 ? 4 : 8);
            byte[] m = lum.Matrix;
            int w = lum.Width, h = lum.Height;
            int along0 = horizontal ? x0 : y0, along1 = horizontal ? x1 : y1, across = horizontal ? (y0 + y1) / 2 : (x0 + x1) / 2;
            int limit = horizontal ? h : w;
            Func<int, int, byte> at = (a, c) => horizontal ? m[c * w + a] : m[a * w + c];
            int len = along1 - along0 + 1, sum = 0;
            for (int a = along0; a <= along1; a++) sum += at(a, across);
            int threshold = sum / Math.Max(1, len);
            Func<int, double> likeness = c =>
            {
                int same = 0;
                for (int a = along0; a <= along1; a++) if ((at(a, c) < threshold) == (at(a, across) < threshold)) same++;
                return (double)same / len;
            };
            double total = 1;
            int lo = across, hi = across;
            for (double s; lo > 0 && (s = likeness(lo - 1)) >= 0.85; lo--) total += s;
            for (double s; hi < limit - 1 && (s = likeness(hi + 1)) >= 0.85; hi++) total += s;
            f.Quality = (int)Math.Round(100 * total / (hi - lo + 1));
            f.Rect = horizontal ? Rectangle.FromLTRB(along0, lo, along1 + 1, hi + 1) : Rectangle.FromLTRB(lo, along0, hi + 1, along1 + 1);
            return f;
        }
    }
}
