// Stand-in for GdPicture14.GdPictureImaging: images by integer id, loaded, converted, cleaned, rotated,
// cropped and saved (TIFF/PNG/JPEG/BMP/PDF) with System.Drawing; TWAIN is a device: one stand-in source (below).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace GdPicture14
{
    public class GdPictureImaging : IDisposable
    {
        GdPictureStatus stat = GdPictureStatus.OK;
        readonly List<(int id, string tag, float[] sig)> templates = new List<(int, string, float[])>();
        readonly Dictionary<int, double> lastConf = new Dictionary<int, double>();
        double lastConfidence;

        public GdPictureStatus GetStat() => stat;
        /// <summary>
        /// Dispose does nothing in this stub, whereas the real GdPictureImaging releases its native
        /// resources when disposed.
        /// </summary>
        public void Dispose() { }

        GdPictureStatus Do(int id, Action<GdImage> a)
        {
            var g = Img.Get(id);
            if (g == null) return stat = GdPictureStatus.GenericError;
            try { a(g); return stat = GdPictureStatus.OK; } catch { return stat = GdPictureStatus.GenericError; }
        }
        GdPictureStatus Pix(int id, Func<Bitmap, Bitmap> f) => Do(id, g => { var old = g.Bmp; var n = f(old); if (n != null && n != old) { g.Bmp = n; old.Dispose(); } });
        T Val<T>(int id, Func<Bitmap, T> f, T def = default(T))
        {
            var b = Img.Bmp(id);
            if (b == null) { stat = GdPictureStatus.GenericError; return def; }
            stat = GdPictureStatus.OK; return f(b);
        }

        // ---- creation ----
        public int CreateGdPictureImageFromFile(string path, bool directAccess = false)
        {
            try { var p = Img.Load(path); stat = p.Count > 0 ? GdPictureStatus.OK : GdPictureStatus.GenericError; return p.Count > 0 ? Img.Add(p) : 0; }
            catch { stat = GdPictureStatus.GenericError; return 0; }
        }
        public int CreateClonedGdPictureImage(int id) => Val(id, b => Img.Add(Img.Copy(b, Img.Depth(b))));
        public int CreateClonedGdPictureImageArea(int id, int left, int top, int width, int height) =>
            Val(id, b => { var c = Img.Crop(b, new Rectangle(left, top, width, height)); if (c == null) { stat = GdPictureStatus.GenericError; return 0; } return Img.Add(c); });
        public int CreateThumbnailHQ(int id, int width, int height, Color backColor) => Val(id, b =>
        {
            double s = Math.Min((double)width / b.Width, (double)height / b.Height);
            var t = new Bitmap(Math.Max(1, width), Math.Max(1, height), PixelFormat.Format32bppArgb);
            using (var g = Graphics.FromImage(t)) { g.Clear(backColor); int w = (int)(b.Width * s), h = (int)(b.Height * s); g.DrawImage(b, (width - w) / 2, (height - h) / 2, w, h); }
            return Img.Add(t, 24);
        });
        public GdPictureStatus ReleaseGdPictureImage(int id) => stat = Img.Release(id) ? GdPictureStatus.OK : GdPictureStatus.GenericError;

        // ---- information ----
        public int GetWidth(int id) => Val(id, b => b.Width);
        public int GetHeight(int id) => Val(id, b => b.Height);
        public float GetWidthInches(int id) => Val(id, b => b.Width / b.HorizontalResolution);
        public float GetHeightInches(int id) => Val(id, b => b.Height / b.VerticalResolution);
        public float GetHorizontalResolution(int id) => Val(id, b => b.HorizontalResolution);
        public float GetVerticalResolution(int id) => Val(id, b => b.VerticalResolution);
        public int GetBitDepth(int id) => Val(id, b => Img.Depth(b));
        public bool IsBitonal(int id) => Val(id, b => Img.Depth(b) == 1);
        public int GetPageCount(int id) { var g = Img.Get(id); stat = g == null ? GdPictureStatus.GenericError : GdPictureStatus.OK; return g?.Pages.Count ?? 0; }
        public int GetSelectedPage(int id) { var g = Img.Get(id); stat = g == null ? GdPictureStatus.GenericError : GdPictureStatus.OK; return g == null ? 0 : g.Current + 1; }
        public GdPictureStatus SelectPage(int id, int page) => Do(id, g => { if (page < 1 || page > g.Pages.Count) throw new ArgumentOutOfRangeException(); g.Current = page - 1; });
        public long CountColor(int id, Color color) => Val(id, b => { int c = color.ToArgb() & 0xFFFFFF; return (long)Img.Pixels(b).Count(p => (p & 0xFFFFFF) == c); });
        public int CountUniqueColors(int id) => Val(id, b => new HashSet<int>(Img.Pixels(b).Select(p => p & 0xFFFFFF)).Count);

        // ---- colour depth ----
        public GdPictureStatus ConvertTo8BppGrayScale(int id) => Pix(id, b => { Img.StoreGray(b, Img.Gray(b), 8); return b; });
        public GdPictureStatus ConvertTo1Bpp(int id) => Pix(id, b => { Img.Threshold(b, (g, w, h) => g.Select(v => v < 128).ToArray()); return b; });
        // Threshold 0: chosen from the histogram (Otsu); else the grey level (1-255) below which pixels turn black.
        public GdPictureStatus ConvertTo1BppAT(int id, int threshold = 0) => Pix(id, b => { Img.Threshold(b, (g, w, h) => { int t = threshold > 0 ? Math.Min(255, threshold) : Img.Otsu(g); return g.Select(v => v < t).ToArray(); }); return b; });
        public GdPictureStatus ConvertTo1BppBradley(int id, float threshold) => Pix(id, b =>
        {
            double t = threshold > 1 ? threshold / 100.0 : threshold; t = t <= 0 ? 0.15 : Math.Min(0.9, t);   // percent below the local mean
            Img.Threshold(b, (g, w, h) => Img.Local(g, w, h, Math.Max(w, h) / 8, (mean, sd, v) => v < mean * (1 - t))); return b;
        });
        public GdPictureStatus ConvertTo1BppSauvola(int id, double k, int threshold = 0, int kernelSize = 0) => Pix(id, b =>
        {
            int win = kernelSize > 1 ? kernelSize * 2 + 1 : 31;
            double range = threshold > 0 ? Math.Min(255, threshold) : 128;   // Sauvola's dynamic range of the deviation
            Img.Threshold(b, (g, w, h) => Img.Local(g, w, h, win, (mean, sd, v) => v < mean * (1 + k * (sd / range - 1)))); return b;
        });

        // ---- clean-up filters ----
        public GdPictureStatus FxBitonalDespeckleAdvanced(int id, DespeckleType type, int strength) => Pix(id, b => { Img.Despeckle(b, Math.Max(1, strength)); return b; });
        /// <summary>
        /// detectBorders is ignored here, so specks along the page edges are treated like any
        /// others, unlike GdPicture, which can detect and keep borders.
        /// </summary>
        public GdPictureStatus FxBitonalDespeckleMore(int id, bool detectBorders = false) => Pix(id, b => { Img.Despeckle(b, 6); return b; });
        public GdPictureStatus FxBitonalVigorousDespeckle(int id, bool detectBorders = false) => Pix(id, b => { Img.Despeckle(b, 12); return b; });
        public GdPictureStatus FxBitonalRemoveIsolatedDots8(int id) => Pix(id, b => { Img.Despeckle(b, 1); return b; });
        public GdPictureStatus FxBitonalDilate4(int id) => Pix(id, b => { Img.Morph(b, true, false); return b; });
        public GdPictureStatus FxBitonalDilate8(int id) => Pix(id, b => { Img.Morph(b, true, true); return b; });
        public GdPictureStatus FxBitonalErode8(int id) => Pix(id, b => { Img.Morph(b, false, true); return b; });
        public GdPictureStatus FxMedian(int id, int kernelSize) => Pix(id, b => { Img.Median(b, kernelSize); return b; });
        public GdPictureStatus FxEdgeEnhance(int id) => Pix(id, b =>
        {
            int w = b.Width, h = b.Height; var p = Img.Pixels(b); var o = (int[])p.Clone();
            for (int y = 1; y < h - 1; y++) for (int x = 1; x < w - 1; x++)
            {
                int r = 0; for (int s = 0; s < 24; s += 8)
                {
                    int c = 5 * ((p[y * w + x] >> s) & 255) - ((p[y * w + x - 1] >> s) & 255) - ((p[y * w + x + 1] >> s) & 255) - ((p[(y - 1) * w + x] >> s) & 255) - ((p[(y + 1) * w + x] >> s) & 255);
                    r |= Math.Max(0, Math.Min(255, c)) << s;
                }
                o[y * w + x] = unchecked((int)0xFF000000) | r;
            }
            Img.Store(b, o); return b;
        });
        /// <summary>
        /// Only the orientation and minLength are used: orientation 1 removes horizontal lines, 2
        /// removes vertical lines and 3 removes both, while the gap, thickness, intersection and
        /// reconnect arguments that GdPicture applies are ignored here.
        /// </summary>
        public GdPictureStatus RemoveLines(int id, LineRemoveOrientation orientation, int maxInterruption = 0, int minLength = 0, int maxThickness = 0, int minIntersect = 0, bool reconnect = false) =>
            Pix(id, b => { Img.RemoveLines(b, (int)orientation != 2, (int)orientation != 1, minLength * 4); return b; });

        // ---- geometry ----
        public GdPictureStatus Rotate(int id, RotateFlipType rotation) => Pix(id, b => { b.RotateFlip(rotation); return b; });
        public GdPictureStatus AutoDeskew(int id) => Pix(id, b => { double a = Img.Skew(b); return Math.Abs(a) < 0.1 ? b : Img.Rotated(b, -a); });
        public GdPictureStatus Crop(int id, int left, int top, int width, int height) => Pix(id, b => Img.Crop(b, new Rectangle(left, top, width, height)) ?? throw new ArgumentException());
        /// <summary>
        /// skipLinesCount is ignored in both border crops here, unlike GdPicture, which skips that
        /// many edge lines before it measures the border.
        /// </summary>
        public GdPictureStatus CropBlackBorders(int id, int confidence = 75, int skipLinesCount = 0) => Pix(id, b => Img.Crop(b, Img.Trim(b, v => v < 128, confidence)));
        public GdPictureStatus CropWhiteBorders(int id, int confidence = 99, int skipLinesCount = 0) => Pix(id, b => Img.Crop(b, Img.Trim(b, v => v >= 200, confidence)));

        // ---- drawing ----
        public GdPictureStatus DrawRectangle(int id, int left, int top, int width, int height, int penWidth, Color color) =>
            Pix(id, b => { using (var g = Graphics.FromImage(b)) using (var pen = new Pen(color, penWidth)) g.DrawRectangle(pen, left, top, width, height); return b; });
        // libgdiplus lays text out through pango, which crashes when two threads (the batch workers) draw text at once
        static readonly object TextLock = new object();
        public GdPictureStatus DrawText(int id, string text, int x, int y, int fontSize, FontStyle style, Color color, string fontName, bool antiAlias) => Pix(id, b =>
        {
            lock (TextLock) using (var g = Graphics.FromImage(b)) using (var f = new Font(fontName, fontSize, style, GraphicsUnit.Pixel)) using (var br = new SolidBrush(color))
            { g.TextRenderingHint = antiAlias ? System.Drawing.Text.TextRenderingHint.AntiAlias : System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit; g.DrawString(text, f, br, x, y); }
            return b;
        });
        public GdPictureStatus CopyToClipboard(int id) => Do(id, g => global::Clipboard.SetImage(g.Bmp));

        // ---- saving ----
        GdPictureStatus Save(int id, string path, ImageFormat f) => Do(id, g => { using (var c = new Bitmap(g.Bmp)) c.Save(path, f); });
        public GdPictureStatus SaveAsBMP(int id, string path) => Save(id, path, ImageFormat.Bmp);
        public GdPictureStatus SaveAsPNG(int id, string path) => Save(id, path, ImageFormat.Png);
        public GdPictureStatus SaveAsJPEG(int id, string path, int quality = 75) => Do(id, g => Img.SaveJpeg(g.Bmp, path, quality));
        /// <summary>
        /// The compression argument is ignored and the file is written the same way for every
        /// value, unlike GdPicture, which encodes the TIFF with the chosen compression such as
        /// CCITT4 or JPEG.
        /// </summary>
        public GdPictureStatus SaveAsTIFF(int id, string path, TiffCompression compression = TiffCompression.TiffCompressionAUTO) => Do(id, g => Img.SaveTiff(new[] { g.Bmp }, path));
        /// <summary>
        /// pdfa is ignored here, so the output is never marked as PDF/A, whereas GdPicture writes a
        /// PDF/A-conformant file when it is true.
        /// </summary>
        public GdPictureStatus SaveAsPDF(int id, string path, bool pdfa, string title, string author, string subject, string keywords, string creator) =>
            Do(id, g => Pdf.WriteImages(new[] { g.Bmp }, path, title, author, subject, keywords, creator));
        public GdPictureStatus PdfCreateFromMultipageTIFF(int id, string path, bool pdfa, string title, string author, string subject, string keywords, string creator) =>
            Do(id, g => Pdf.WriteImages(g.Pages, path, title, author, subject, keywords, creator));

        // ---- multipage TIFF ----
        public int TiffCreateMultiPageFromFile(string path, bool loadInMemory = false) => CreateGdPictureImageFromFile(path);
        public int TiffCreateMultiPageFromGdPictureImage(int id) => Val(id, b => Img.Add(Img.Copy(b, Img.Depth(b))));
        public bool TiffIsMultiPage(int id) => GetPageCount(id) > 1;
        public GdPictureStatus TiffSelectPage(int id, int page) => SelectPage(id, page);
        public GdPictureStatus TiffAppendPageFromGdPictureImage(int multiId, int id) => Do(multiId, g =>
        {
            var b = Img.Bmp(id) ?? throw new ArgumentException(); g.Pages.Add(Img.Copy(b, Img.Depth(b)));
            if (g.TiffPath != null) Img.SaveTiff(g.Pages, g.TiffPath);
        });
        // Starts a multipage file whose pages are written again as pages are added, until it is closed.
        public GdPictureStatus TiffSaveAsMultiPageFile(int id, string path, TiffCompression compression = TiffCompression.TiffCompressionAUTO) =>
            Do(id, g => { g.TiffPath = path; g.TiffPages = g.Pages.Select(b => Img.Copy(b, Img.Depth(b))).ToList(); Img.SaveTiff(g.TiffPages, path); });
        public GdPictureStatus TiffAddToMultiPageFile(int multiId, int id) => Do(multiId, g =>
        {
            var b = Img.Bmp(id); if (b == null || g.TiffPath == null) throw new ArgumentException();
            g.TiffPages.Add(Img.Copy(b, Img.Depth(b))); Img.SaveTiff(g.TiffPages, g.TiffPath);
        });
        public GdPictureStatus TiffCloseMultiPageFile(int id) => Do(id, g =>
        {
            if (g.TiffPages != null) { Img.SaveTiff(g.TiffPages, g.TiffPath); foreach (var b in g.TiffPages) b.Dispose(); }
            g.TiffPages = null; g.TiffPath = null;
        });

        // ---- document recognition (ADR): templates are page images with tags, matched on a small grey signature ----
        public void ADRStartNewTemplateConfig() { templates.Clear(); lastConf.Clear(); stat = GdPictureStatus.OK; }
        // The config file holds lines "tag|image file" (paths relative to the file).
        public bool ADRLoadTemplateConfig(string path)
        {
            try
            {
                foreach (var line in File.ReadAllLines(path).Where(l => l.Contains("|")))
                {
                    var parts = line.Split('|'); var file = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path)), parts[1].Trim());
                    foreach (var b in Img.Load(file)) using (b) templates.Add((templates.Count + 1, parts[0].Trim(), Signature(b)));
                }
                stat = GdPictureStatus.OK; return true;
            }
            catch { stat = GdPictureStatus.GenericError; return false; }
        }
        static float[] Signature(Bitmap b) { using (var s = Img.Resized(b, 32, 32)) return Img.Gray(s).Select(v => v / 255f).ToArray(); }
        public int ADRGetTemplateCount() => templates.Count;
        public int ADRGetTemplateID(int index) => index >= 1 && index <= templates.Count ? templates[index - 1].id : 0;
        public string ADRGetTemplateTag(int templateId) => templates.FirstOrDefault(t => t.id == templateId).tag ?? "";
        public int ADRGetTemplateImageCount(int templateId) => templates.Any(t => t.id == templateId) ? 1 : 0;
        public double ADRGetLastConfidence() => lastConfidence;
        public double ADRGetLastConfidenceFromTemplate(int templateId) => lastConf.TryGetValue(templateId, out var c) ? c : 0;
        public int ADRGetCloserTemplateForGdPictureImage(int id)
        {
            var b = Img.Bmp(id); lastConf.Clear(); lastConfidence = 0;
            if (b == null || templates.Count == 0) { stat = b == null ? GdPictureStatus.GenericError : GdPictureStatus.OK; return 0; }
            var s = Signature(b); int best = 0;
            foreach (var t in templates)
            {
                double d = Math.Sqrt(s.Zip(t.sig, (x, y) => (double)(x - y) * (x - y)).Sum() / s.Length);
                double c = Math.Round(100 * (1 - d), 2); lastConf[t.id] = c;
                if (c > lastConfidence) { lastConfidence = c; best = t.id; }
            }
            stat = GdPictureStatus.OK; return best;
        }

        // ---- TWAIN: a scanner is a device; the stand-in offers one source whose feeder holds the pages of the
        // image files in the folder that the setting ScannerFeedFolder names (environment variable, else appSetting),
        // else one blank letter page. Pages come back at the set resolution and pixel type (states: 3 closed,
        // 4 open, 5 enabled, 6 pages pending). ----
        public const string TwainSourceName = "SolreDor folder scanner";
        string twainLog; int twainState = 3, twainDpi = 200; TwainPixelType twainType = TwainPixelType.TWPT_BW;
        readonly Queue<Bitmap> feeder = new Queue<Bitmap>();
        bool Twain(string call, bool ok = true) { if (twainLog != null) File.AppendAllText(twainLog, DateTime.Now.ToString("s") + " " + call + (ok ? "" : " failed") + Environment.NewLine); return ok; }
        public bool TwainLogStart(string path) { twainLog = path; return Twain("log start"); }
        public bool TwainLogStop() { Twain("log stop"); twainLog = null; return true; }
        public int TwainGetSourceCount(IntPtr hwnd) => 1;
        public string TwainGetSourceName(IntPtr hwnd, int index) => index == 1 ? TwainSourceName : "";
        public string TwainGetCurrentSourceName(IntPtr hwnd) => twainState >= 4 ? TwainSourceName : "";
        public bool TwainOpenSource(IntPtr hwnd, string source)
        {
            if (source != TwainSourceName) { stat = GdPictureStatus.TwainError; return Twain("open " + source, false); }
            feeder.Clear();
            string folder = Environment.GetEnvironmentVariable("ScannerFeedFolder") ?? System.Configuration.ConfigurationManager.AppSettings["ScannerFeedFolder"];
            if (!string.IsNullOrEmpty(folder) && Directory.Exists(folder))
                foreach (var f in Directory.GetFiles(folder).Where(f => new[] { ".tif", ".tiff", ".png", ".jpg", ".jpeg", ".bmp" }.Contains(Path.GetExtension(f).ToLowerInvariant())).OrderBy(f => f, StringComparer.Ordinal))
                    foreach (var b in Img.Load(f)) feeder.Enqueue(b);
            if (feeder.Count == 0) { var blank = new Bitmap(850, 1100, PixelFormat.Format32bppArgb); blank.SetResolution(100, 100); using (var g = Graphics.FromImage(blank)) g.Clear(Color.White); feeder.Enqueue(blank); }
            twainState = 4; stat = GdPictureStatus.OK; return Twain("open " + source + ", " + feeder.Count + " page(s)");
        }
        public bool TwainCloseSource() { while (feeder.Count > 0) feeder.Dequeue().Dispose(); twainState = 3; return Twain("close"); }
        public TwainStatus TwainGetState() => (TwainStatus)twainState;
        public bool TwainIsDeviceOnline() => twainState >= 4;
        public bool TwainIsFeederLoaded() => twainState >= 4 && feeder.Count > 0;
        // The next page of the feeder, scaled from its own resolution to the set one, in the set pixel type.
        public int TwainAcquireToGdPictureImage(IntPtr hwnd)
        {
            if (twainState < 4 || feeder.Count == 0) { stat = GdPictureStatus.TwainError; Twain("acquire", false); return 0; }
            using (var src = feeder.Dequeue())
            {
                var b = Img.Resized(src, (int)Math.Round(src.Width * twainDpi / src.HorizontalResolution), (int)Math.Round(src.Height * twainDpi / src.VerticalResolution));
                b.SetResolution(twainDpi, twainDpi);
                if (twainType == TwainPixelType.TWPT_BW) Img.Threshold(b, (g, w, h) => g.Select(v => v < 128).ToArray());
                else if (twainType == TwainPixelType.TWPT_GRAY) Img.StoreGray(b, Img.Gray(b), 8);
                else Img.Tag(b, 24);
                twainState = feeder.Count > 0 ? 6 : 5; stat = GdPictureStatus.OK; Twain("acquire page");
                return Img.Add(b);
            }
        }
        /// <summary>
        /// Duplex, auto feed, auto scan, hide UI and indicators are only logged and always report
        /// success, while GdPicture sets the matching capability on the real source and can fail.
        /// </summary>
        public bool TwainEnableDuplex(bool enable) => Twain("duplex " + enable);
        public bool TwainSetAutoFeed(bool enable) => Twain("auto feed " + enable);
        public bool TwainSetAutoScan(bool enable) => Twain("auto scan " + enable);
        /// <summary>
        /// The requested depth is only checked against the pixel type and logged; the depth of
        /// acquired pages comes from the pixel type alone.
        /// </summary>
        public bool TwainSetBitDepth(int depth) => Twain("bit depth " + depth, twainType == TwainPixelType.TWPT_BW ? depth == 1 : depth == 8);
        public bool TwainSetHideUI(bool hide) => Twain("hide UI " + hide);
        public bool TwainSetIndicators(bool show) => Twain("indicators " + show);
        public bool TwainSetPixelType(TwainPixelType type) { twainType = type; return Twain("pixel type " + type); }
        public bool TwainSetResolution(int dpi) { if (dpi > 0) twainDpi = dpi; return Twain("resolution " + dpi, dpi > 0); }
    }
}
