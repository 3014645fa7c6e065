// Stand-in for GdPicture14.GdPicturePDF: PDF documents created, loaded, edited and saved with PDFsharp;
// pages rendered with pdftoppm, text read with pdftotext, images listed/extracted with pdfimages/pdftohtml,
// OCR text layers made by tesseract; barcodes drawn with ZXing.Net.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace GdPicture14
{
    // Fonts for PDFsharp from the machine's TrueType files (any family maps to a sans face).
    internal class FontFiles : IFontResolver
    {
        static string Find(bool bold)
        {
            var all = Directory.Exists("/usr/share/fonts") ? Directory.GetFiles("/usr/share/fonts", "*.ttf", SearchOption.AllDirectories) : new string[0];
            string want = bold ? "DejaVuSans-Bold.ttf" : "DejaVuSans.ttf";
            return all.FirstOrDefault(f => Path.GetFileName(f) == want) ?? all.FirstOrDefault(f => f.Contains("Sans") && f.Contains("Bold") == bold) ?? all.FirstOrDefault()
                ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), bold ? "arialbd.ttf" : "arial.ttf");
        }
        public FontResolverInfo ResolveTypeface(string family, bool bold, bool italic) => new FontResolverInfo(bold ? "sans-bold" : "sans", false, italic);
        public byte[] GetFont(string face) => File.ReadAllBytes(Find(face == "sans-bold"));
        static bool done;
        public static void Init() { lock (typeof(FontFiles)) { if (!done && GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = new FontFiles(); done = true; } }
    }

    internal static class Pdf
    {
        public static XImage ToXImage(Bitmap b)
        {
            var ms = new MemoryStream();
            using (var c = new Bitmap(b)) c.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
            ms.Position = 0; return XImage.FromStream(ms);
        }
        // Adds a page sized to the image at its resolution and draws the image on it.
        public static PdfPage AddImagePage(PdfDocument d, Bitmap b)
        {
            var p = d.AddPage(); p.Width = XUnit.FromPoint(b.Width * 72.0 / b.HorizontalResolution); p.Height = XUnit.FromPoint(b.Height * 72.0 / b.VerticalResolution);
            using (var g = XGraphics.FromPdfPage(p)) g.DrawImage(ToXImage(b), 0, 0, p.Width.Point, p.Height.Point);
            return p;
        }
        public static void WriteImages(IEnumerable<Bitmap> pages, string path, string title, string author, string subject, string keywords, string creator)
        {
            FontFiles.Init();
            using (var d = new PdfDocument())
            {
                foreach (var b in pages) AddImagePage(d, b);
                d.Info.Title = title ?? ""; d.Info.Author = author ?? ""; d.Info.Subject = subject ?? ""; d.Info.Keywords = keywords ?? ""; d.Info.Creator = creator ?? "";
                d.Save(path);
            }
        }
    }

    public delegate void BeforePageOcrEventHandler(int PageNo, ref bool Cancel);
    public delegate void OcrPagesProgressEventHandler(GdPictureStatus Status, int PageNo, int Processed, int Count, ref bool Cancel);
    public delegate void OcrPagesDoneEventHandler(GdPictureStatus Status);

    public class GdPicturePDF : IDisposable
    {
        internal PdfDocument doc;
        byte[] locked;
        int cur;
        string snapshot; int version, snapVersion = -1;
        GdPictureStatus stat = GdPictureStatus.OK;
        PdfMeasurementUnit unit = PdfMeasurementUnit.PdfMeasurementUnitPoint;
        bool topLeft;
        double textSize = 12, lineWidth = 1;
        Color fill = Color.Black, line = Color.Black; int fillAlpha = 255, lineAlpha = 255;
        readonly List<int[]> marks = new List<int[]>();    // bookmark ids: paths of child indexes in the outline tree
        readonly List<object[]> actions = new List<object[]>();   // {type, ...}: 0 GoTo {0, destType, page, a, b, c, d, e}; 3 Launch; 5 URI

        public event BeforePageOcrEventHandler BeforePageOcr;
        public event OcrPagesProgressEventHandler OcrPagesProgress;
        public event OcrPagesDoneEventHandler OcrPagesDone;

        public GdPicturePDF() { FontFiles.Init(); }
        internal void Changed() => version++;
        internal int Version => version;
        // Resolution at which a page fills a width x height thumbnail.
        internal float ThumbDpi(int pageNo, int width, int height)
        {
            var p = doc.Pages[Math.Max(1, Math.Min(pageNo, doc.PageCount)) - 1];
            return (float)Math.Max(10, Math.Min(width / (p.Width.Point / 72), height / (p.Height.Point / 72)));
        }
        public GdPictureStatus GetStat() => stat;
        public void Dispose() { CloseDocument(); }
        ~GdPicturePDF() { try { if (snapshot != null) File.Delete(snapshot); } catch { } }

        GdPictureStatus Do(Action a, bool changes = true)
        {
            if (doc == null) return stat = GdPictureStatus.GenericError;
            try { a(); if (changes) version++; return stat = GdPictureStatus.OK; } catch { return stat = GdPictureStatus.GenericError; }
        }
        T Get<T>(Func<T> f, T def = default(T))
        {
            if (doc == null) { stat = GdPictureStatus.GenericError; return def; }
            try { var r = f(); stat = GdPictureStatus.OK; return r; } catch { stat = GdPictureStatus.GenericError; return def; }
        }
        PdfPage Page => doc.Pages[cur - 1];
        double PointsPerUnit => unit == PdfMeasurementUnit.PdfMeasurementUnitInch ? 72 : unit == PdfMeasurementUnit.PdfMeasurementUnitCentimeter ? 72 / 2.54 : 1;
        // Rectangle in the current unit/origin to top-left points.
        XRect ToPageRect(double x, double y, double w, double h) { double f = PointsPerUnit; return new XRect(x * f, topLeft ? y * f : Page.Height.Point - y * f - h * f, w * f, h * f); }
        XPoint ToPagePoint(double x, double y) { double f = PointsPerUnit; return new XPoint(x * f, topLeft ? y * f : Page.Height.Point - y * f); }
        XGraphics PageGraphics() => XGraphics.FromPdfPage(Page, XGraphicsPdfPageOptions.Append);
        static XColor ToXColor(Color c, int alpha) => XColor.FromArgb(Math.Max(0, Math.Min(255, alpha)), c.R, c.G, c.B);

        // The document as a file for the poppler programs (written again after each change).
        internal string SnapshotFile()
        {
            if (snapshot != null && snapVersion == version && File.Exists(snapshot)) return snapshot;
            if (snapshot == null) snapshot = Path.Combine(Path.GetTempPath(), "gdpic-" + Guid.NewGuid().ToString("N") + ".pdf");
            using (var fs = new FileStream(snapshot, FileMode.Create)) doc.Save(fs, false);
            // PDFsharp saves a document once: work goes on with the saved file read back.
            var ms = new MemoryStream(File.ReadAllBytes(snapshot));
            doc = PdfReader.Open(ms, PdfDocumentOpenMode.Modify);
            snapVersion = version; return snapshot;
        }
        // The saved document opened for importing its pages (kept while the document is unchanged).
        PdfDocument importDoc; int importVersion = -1;
        PdfDocument ImportDoc()
        {
            var f = SnapshotFile(); if (importDoc != null && importVersion == version) return importDoc;
            importDoc = PdfReader.Open(new MemoryStream(File.ReadAllBytes(f)), PdfDocumentOpenMode.Import); importVersion = version; return importDoc;
        }
        void Reset(PdfDocument d) { doc?.Dispose(); doc = d; cur = d.PageCount > 0 ? 1 : 0; version++; marks.Clear(); actions.Clear(); unit = PdfMeasurementUnit.PdfMeasurementUnitPoint; topLeft = false; }

        // ---- document ----
        public GdPictureStatus NewPDF(PdfConformance conformance = PdfConformance.PDF)
        {
            var d = new PdfDocument(); if (conformance != PdfConformance.PDF) try { d.SetPdfA(); } catch { }
            Reset(d); return stat = GdPictureStatus.OK;
        }
        // An encrypted file is loaded locked (IsEncrypted) until SetPassword gives its password.
        public GdPictureStatus LoadFromFile(string path, bool loadInMemory = false)
        {
            try
            {
                var bytes = File.ReadAllBytes(path);
                try { Reset(PdfReader.Open(new MemoryStream(bytes), PdfDocumentOpenMode.Modify)); locked = null; }
                catch (Exception) when (Encoding.ASCII.GetString(bytes).Contains("/Encrypt")) { CloseDocument(); locked = bytes; }
                return stat = GdPictureStatus.OK;
            }
            catch { return stat = GdPictureStatus.GenericError; }
        }
        public GdPictureStatus CloseDocument()
        {
            doc?.Dispose(); doc = null; cur = 0; locked = null; importDoc = null;
            if (snapshot != null) try { File.Delete(snapshot); } catch { }
            snapshot = null; return stat = GdPictureStatus.OK;
        }
        public GdPictureStatus SetPassword(string pw)
        {
            if (locked == null) return stat = GdPictureStatus.OK;
            try
            {
                PdfDocument d;
                try { d = PdfReader.Open(new MemoryStream(locked), pw ?? "", PdfDocumentOpenMode.Modify); }
                catch (PdfReaderException)
                {   // the user password opens the file for reading: its pages go into a new document
                    using (var src = PdfReader.Open(new MemoryStream(locked), pw ?? "", PdfDocumentOpenMode.Import))
                    { d = new PdfDocument(); foreach (PdfPage p in src.Pages) d.AddPage(p); d.Info.Title = src.Info.Title; d.Info.Author = src.Info.Author; }
                }
                Reset(d); doc.SecurityHandler.SetEncryptionToNoneAndResetPasswords(); locked = null; return stat = GdPictureStatus.OK;
            }
            catch { return stat = GdPictureStatus.GenericError; }
        }
        public bool IsEncrypted() { stat = GdPictureStatus.OK; return locked != null; }
        /// <summary>
        /// In this stub includeHistory is ignored and the document is always written as a complete
        /// new file, whereas GdPicture can append the changes as an incremental update when it is
        /// set.
        /// </summary>
        public GdPictureStatus SaveToFile(string path, bool includeHistory = false) => Do(() => { File.Copy(SnapshotFile(), path, true); }, false);
        public GdPictureStatus SaveToFile(string path, PdfEncryption encryption, string userPassword, string ownerPassword, bool canPrint, bool canCopy, bool canModify,
            bool canAddNotes, bool canFillFields, bool canCopyAccess, bool canAssemble, bool canPrintFull) => Do(() =>
        {
            if (encryption == PdfEncryption.PdfEncryptionNone) { File.Copy(SnapshotFile(), path, true); return; }
            using (var o = new PdfDocument())
            {
                foreach (PdfPage p in ImportDoc().Pages) o.AddPage(p);
                o.Info.Title = doc.Info.Title; o.Info.Author = doc.Info.Author; o.Info.Elements.SetString("/Producer", doc.Info.Elements.GetString("/Producer"));
                var s = o.SecuritySettings; s.UserPassword = userPassword ?? ""; s.OwnerPassword = string.IsNullOrEmpty(ownerPassword) ? Guid.NewGuid().ToString("N") : ownerPassword;
                // canCopyAccess is never applied in this stub, so the saved file gets no separate
                // setting for extraction for accessibility, whereas GdPicture writes that
                // permission from this argument.
                s.PermitPrint = canPrint; s.PermitExtractContent = canCopy; s.PermitModifyDocument = canModify; s.PermitAnnotations = canAddNotes;
                s.PermitFormsFill = canFillFields; s.PermitAssembleDocument = canAssemble; s.PermitFullQualityPrint = canPrintFull;
                var h = o.SecurityHandler;
                if (encryption == PdfEncryption.PdfEncryption40BitRC4) h.SetEncryptionToV1();
                else if (encryption == PdfEncryption.PdfEncryption128BitRC4) h.SetEncryptionToV2With128Bits();
                else if (encryption == PdfEncryption.PdfEncryption128BitAES) h.SetEncryptionToV4UsingAES(true);
                else h.SetEncryptionToV5(true);
                o.Save(path);
            }
        }, false);
        public GdPictureStatus Merge2Documents(string file1, string file2, string output) => MergeDocuments(new[] { file1, file2 }, output);
        public GdPictureStatus MergeDocuments(string[] files, string output)
        {
            try
            {
                using (var o = new PdfDocument())
                {
                    foreach (var f in files) using (var d = PdfReader.Open(new MemoryStream(File.ReadAllBytes(f)), PdfDocumentOpenMode.Import)) foreach (PdfPage p in d.Pages) o.AddPage(p);
                    o.Save(output);
                }
                return stat = GdPictureStatus.OK;
            }
            catch { return stat = GdPictureStatus.GenericError; }
        }
        public GdPictureStatus SetAuthor(string s) => Do(() => doc.Info.Author = s ?? "");
        public GdPictureStatus SetTitle(string s) => Do(() => doc.Info.Title = s ?? "");
        public GdPictureStatus SetProducer(string s) => Do(() => doc.Info.Elements.SetString("/Producer", s ?? ""));
        public string GetAuthor() => Get(() => doc.Info.Author, "");
        public string GetProducer() => Get(() => doc.Info.Elements.GetString("/Producer"), "");
        public GdPictureStatus EnableCompression(bool on) => Do(() => doc.Options.CompressContentStreams = on, false);
        /// <summary>
        /// These three calls only report OK in this stub and change nothing, whereas GdPicture
        /// keeps the chosen image compression for images added later and frees its cached
        /// resources.
        /// </summary>
        public GdPictureStatus SetCompressionForBitonalImage(PdfCompression c) => stat = GdPictureStatus.OK;
        public GdPictureStatus SetCompressionForColorImage(PdfCompression c) => stat = GdPictureStatus.OK;
        public GdPictureStatus ClearCachedResources() => stat = GdPictureStatus.OK;
        public int GetEmbeddedFileCount() => Get(() =>
        {
            var names = doc.Internals.Catalog.Elements.GetDictionary("/Names")?.Elements.GetDictionary("/EmbeddedFiles");
            return (names?.Elements.GetArray("/Names")?.Elements.Count ?? 0) / 2;
        });
        public GdPictureStatus PrintDialog() => Do(() =>
        {
            using (var dlg = new System.Windows.Forms.PrintDialog()) if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                Tools.Run("lp", "-d " + Tools.Quote(dlg.PrinterSettings.PrinterName) + " " + Tools.Quote(SnapshotFile()), out _);
        }, false);

        // ---- pages ----
        public int GetPageCount() => Get(() => doc.PageCount);
        public int GetCurrentPage() => cur;
        public GdPictureStatus SelectPage(int page) => Do(() => { if (page < 1 || page > doc.PageCount) throw new ArgumentOutOfRangeException(); cur = page; }, false);
        public GdPictureStatus NewPage(float width, float height) => Do(() => { var p = doc.AddPage(); p.Width = XUnit.FromPoint(width * PointsPerUnit); p.Height = XUnit.FromPoint(height * PointsPerUnit); cur = doc.PageCount; });
        public GdPictureStatus DeletePage(int page) => Do(() => { doc.Pages.RemoveAt(page - 1); cur = Math.Min(Math.Max(cur, 1), doc.PageCount); });
        public GdPictureStatus MovePage(int page, int destination) => Do(() => doc.Pages.MovePage(page - 1, destination - 1));
        public GdPictureStatus SwapPages(int page1, int page2) => Do(() =>
        {
            int a = Math.Min(page1, page2) - 1, b = Math.Max(page1, page2) - 1; if (a == b) return;
            doc.Pages.MovePage(b, a); doc.Pages.MovePage(a + 1, b);
        });
        public GdPictureStatus RotatePage(int angle) => Do(() => Page.Rotate = ((Page.Rotate + angle) % 360 + 360) % 360);
        public GdPictureStatus ClonePage(GdPicturePDF source, int page) => Do(() =>
        {
            doc.AddPage(source.ImportDoc().Pages[page - 1]);
            cur = doc.PageCount;
        });
        public float GetPageWidth() => Get(() => (float)(Page.Width.Point / PointsPerUnit));
        public float GetPageHeight() => Get(() => (float)(Page.Height.Point / PointsPerUnit));
        public GdPictureStatus SetMeasurementUnit(PdfMeasurementUnit u) { unit = u; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetOrigin(PdfOrigin o) { topLeft = o == PdfOrigin.PdfOriginTopLeft; return stat = GdPictureStatus.OK; }
        // Private tags live in the page's dictionary, so they follow the page when it is moved or cloned.
        PdfDictionary Tags(PdfPage p)
        {
            var t = p.Elements.GetDictionary("/GdPictureTags");
            if (t == null) { t = new PdfDictionary(doc); p.Elements["/GdPictureTags"] = t; }
            return t;
        }
        public GdPictureStatus SetPagePrivateTag(string name, string value) => Do(() => Tags(Page).Elements.SetString("/" + name, value ?? ""));
        public string GetPagePrivateTag(string name) => Get(() => Page.Elements.GetDictionary("/GdPictureTags")?.Elements.GetString("/" + name) ?? "", "");

        // ---- drawing ----
        public GdPictureStatus SetTextSize(float size) { textSize = size; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetFillColor(Color c) { fill = c; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetFillColor(int r, int g, int b) => SetFillColor(Color.FromArgb(r, g, b));
        public GdPictureStatus SetFillAlpha(int a) { fillAlpha = a; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetLineColor(Color c) { line = c; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetLineWidth(float w) { lineWidth = w; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetLineAlpha(int a) { lineAlpha = a; return stat = GdPictureStatus.OK; }
        /// <summary>
        /// The font argument is ignored in this stub: every call returns the same name, and
        /// DrawText makes bold text from that name, whereas GdPicture adds the standard font that
        /// was asked for.
        /// </summary>
        public string AddStandardFont(PdfStandardFont font) { stat = GdPictureStatus.OK; return "HelveticaBold"; }
        public GdPictureStatus DrawText(string fontName, float x, float y, string text) => Do(() =>
        {
            using (var g = PageGraphics()) g.DrawString(text ?? "", new XFont(fontName ?? "Arial", textSize, (fontName ?? "").Contains("Bold") ? XFontStyleEx.Bold : XFontStyleEx.Regular), new XSolidBrush(ToXColor(fill, fillAlpha)), ToPagePoint(x, y));
        });
        public GdPictureStatus DrawLine(float x1, float y1, float x2, float y2) => Do(() => { using (var g = PageGraphics()) g.DrawLine(new XPen(ToXColor(line, lineAlpha), lineWidth * PointsPerUnit), ToPagePoint(x1, y1), ToPagePoint(x2, y2)); });
        public GdPictureStatus DrawRectangle(float left, float top, float width, float height, bool fillIt, bool stroke) => Do(() =>
        {
            var r = ToPageRect(left, top, width, height);
            using (var g = PageGraphics())
            {
                if (fillIt) g.DrawRectangle(new XSolidBrush(ToXColor(fill, fillAlpha)), r);
                if (stroke) g.DrawRectangle(new XPen(ToXColor(line, lineAlpha), lineWidth * PointsPerUnit), r);
            }
        });
        // Adds a new page sized to the image and draws it.
        public GdPictureStatus AddImageFromGdPictureImage(int imageId, bool imageMask, bool autoPageSize) => AddImage(imageId);
        public GdPictureStatus AddImageFromGdPictureImage(int imageId, PdfAdvancedImageCompression compression) => AddImage(imageId);
        GdPictureStatus AddImage(int imageId)
        {
            var b = Img.Bmp(imageId); if (b == null) return stat = GdPictureStatus.GenericError;
            return Do(() => { Pdf.AddImagePage(doc, b); cur = doc.PageCount; });
        }
        public GdPictureStatus DrawBarcode1D(Barcode1DWriterType type, string data, float left, float top, float width, float height, Color color) => Do(() =>
        {
            var fmt = (int)type == 10 ? ZXing.BarcodeFormat.CODE_39 : ZXing.BarcodeFormat.CODE_128;
            var w = new ZXing.BarcodeWriter { Format = fmt, Options = new ZXing.Common.EncodingOptions { Width = 600, Height = 150, Margin = 4, PureBarcode = true } };
            DrawBarcode(w.Write(data), color, ToPageRect(left, top, width, height));
        });
        // The module size is in the current unit (0: 2 points).
        public GdPictureStatus DrawBarcodeQrCode(string data, BarcodeQREncodingMode mode, BarcodeQRErrorCorrectionLevel level, int version, int moduleSize, float left, float top, Color color) => Do(() =>
        {
            // The encoding mode is ignored in this stub, and every error-correction level other
            // than H becomes M, whereas GdPicture encodes with the mode and level it is given.
            var opt = new ZXing.QrCode.QrCodeEncodingOptions { Margin = 4, Width = 1, Height = 1, ErrorCorrection = level == BarcodeQRErrorCorrectionLevel.BarcodeQRErrorCorrectionLevelH ? ZXing.QrCode.Internal.ErrorCorrectionLevel.H : ZXing.QrCode.Internal.ErrorCorrectionLevel.M };
            if (version > 0) opt.QrVersion = version;
            var m = new ZXing.MultiFormatWriter().encode(data, ZXing.BarcodeFormat.QR_CODE, 0, 0, opt.Hints);
            var bmp = new ZXing.BarcodeWriter { Format = ZXing.BarcodeFormat.QR_CODE, Options = opt }.Write(m);
            double size = m.Width * (moduleSize > 0 ? moduleSize : 2 / PointsPerUnit);
            DrawBarcode(bmp, color, ToPageRect(left, top, size, size));
        });
        void DrawBarcode(Bitmap code, Color color, XRect r)
        {
            using (code)
            {
                var p = Img.Pixels(code); int c = color.ToArgb();
                for (int i = 0; i < p.Length; i++) if ((p[i] & 0xFF) < 128) p[i] = c;
                Img.Store(code, p);
                using (var g = PageGraphics()) { g.SmoothingMode = XSmoothingMode.None; g.DrawImage(Pdf.ToXImage(code), r); }
            }
        }
        public GdPictureStatus AddRedactionRegion(float left, float top, float width, float height, int r, int g, int b) => Do(() =>
        {
            var t = Tags(Page); var rect = ToPageRect(left, top, width, height); var v = t.Elements.GetString("/GdRedact");
            t.Elements.SetString("/GdRedact", (v.Length > 0 ? v + ";" : "") + string.Join(",", new[] { rect.X, rect.Y, rect.Width, rect.Height, r, g, b }.Select(n => n.ToString(CultureInfo.InvariantCulture))));
        });
        // Redaction: each page with regions is replaced by its rendered image with the regions painted over,
        // so the text under them is gone; a page that had text gets its text back by OCR of that image.
        public GdPictureStatus ApplyRedaction() => Do(() =>
        {
            for (int i = 1; i <= doc.PageCount; i++)
            {
                var regs = doc.Pages[i - 1].Elements.GetDictionary("/GdPictureTags")?.Elements.GetString("/GdRedact") ?? "";
                if (regs.Length == 0) continue;
                Tags(doc.Pages[i - 1]).Elements.Remove("/GdRedact");
                Flatten(i, (g, dpi) =>
                {
                    double s = dpi / 72.0;
                    foreach (var reg in regs.Split(';'))
                    {
                        var n = reg.Split(',').Select(x => double.Parse(x, CultureInfo.InvariantCulture)).ToArray();
                        using (var br = new SolidBrush(Color.FromArgb((int)n[4], (int)n[5], (int)n[6]))) g.FillRectangle(br, (float)(n[0] * s), (float)(n[1] * s), (float)(n[2] * s), (float)(n[3] * s));
                    }
                });
            }
        });
        // The page is replaced by its rendered image with paint(graphics, dpi) drawn on it, so what is painted over
        // is gone from the page; a page that had text gets its text back by OCR of that image.
        internal void Flatten(int i, Action<Graphics, float> paint)
        {
            var img = Tools.RenderPdf(SnapshotFile(), i, 200)[0]; bool hadText = !string.IsNullOrWhiteSpace(Text(i, null));
            var page = doc.Pages[i - 1]; var t = Tags(page);
            using (var g = Graphics.FromImage(img)) paint(g, 200);
            doc.Pages.RemoveAt(i - 1);
            var np = doc.InsertPage(i - 1); np.Width = page.Width; np.Height = page.Height;
            using (var g = XGraphics.FromPdfPage(np)) g.DrawImage(Pdf.ToXImage(img), 0, 0, np.Width.Point, np.Height.Point);
            np.Elements["/GdPictureTags"] = t.Clone(); version++;
            if (hadText) { var d = Tools.TempDir(); try { TextLayer(img, i, Ocr.TessArgs("eng", null), d); } finally { Directory.Delete(d, true); } }
            img.Dispose();
        }
        PdfSharp.Pdf.Annotations.PdfAnnotation Annot(string subtype, double l, double t, double w, double h, string title, string contents, int alpha, int r, int g, int b)
        {
            var a = new PdfSharp.Pdf.Annotations.PdfTextAnnotation();
            a.Elements.SetName("/Subtype", subtype);
            var rc = ToPageRect(l, t, w, h);
            a.Elements.SetRectangle("/Rect", new PdfRectangle(new XPoint(rc.X, Page.Height.Point - rc.Y - rc.Height), new XPoint(rc.X + rc.Width, Page.Height.Point - rc.Y)));
            a.Title = title ?? ""; a.Contents = contents ?? ""; a.Color = XColor.FromArgb(alpha > 1 ? alpha : 255, r, g, b);
            Page.Annotations.Add(a); return a;
        }
        /// <summary>
        /// This stub ignores border width, border style, dash and fill alpha, so the square gets
        /// only its rectangle, texts and colour, whereas GdPicture applies all of them.
        /// </summary>
        public GdPictureStatus AddSquareAnnotation(float left, float top, double width, double height, string title, string contents, int borderWidth, PdfAnnotationBorderStyle style,
            int dash, int alpha, int r, int g, int b, int fillAlpha_) => Do(() => Annot("/Square", left, top, width, height, title, contents, alpha, r, g, b));
        public GdPictureStatus AddLineAnnotation(float x1, float y1, float x2, float y2, string title, string contents, PdfAnnotationLineEndingStyle startStyle, PdfAnnotationLineEndingStyle endStyle,
            bool caption, float borderWidth, PdfAnnotationBorderStyle style, int dash, int a1, int alpha, int r, int g, int b) => Do(() =>
        {
            // Line-ending styles, caption, border width, border style and dash are ignored in this
            // stub, whereas GdPicture draws the line annotation with them.
            var an = Annot("/Line", Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1), title, contents, alpha, r, g, b);
            var p1 = ToPagePoint(x1, y1); var p2 = ToPagePoint(x2, y2);
            var l = new PdfArray(doc); foreach (var v in new[] { p1.X, Page.Height.Point - p1.Y, p2.X, Page.Height.Point - p2.Y }) l.Elements.Add(new PdfReal(v));
            an.Elements["/L"] = l;
        });
        /// <summary>
        /// The icon argument is ignored in this stub, so every stamp gets the Draft name, whereas
        /// GdPicture uses the icon that was passed.
        /// </summary>
        public GdPictureStatus AddStampAnnotation(float left, float top, float width, float height, string title, string contents, PdfRubberStampAnnotationIcon icon, int alpha, int r, int g, int b) =>
            Do(() => Annot("/Stamp", left, top, width, height, title, contents, alpha, r, g, b).Elements.SetName("/Name", "/Draft"));

        // ---- rendering and images ----
        public int RenderPageToGdPictureImage(int dpi, bool renderFormFields = false, int pageRotation = 0)
        {
            try
            {
                var b = Tools.RenderPdf(SnapshotFile(), cur, dpi).FirstOrDefault();
                if (b == null) { stat = GdPictureStatus.GenericError; return 0; }
                if (pageRotation != 0) b.RotateFlip(pageRotation == 90 ? RotateFlipType.Rotate90FlipNone : pageRotation == 180 ? RotateFlipType.Rotate180FlipNone : RotateFlipType.Rotate270FlipNone);
                stat = GdPictureStatus.OK; return Img.Add(b, 24);
            }
            catch { stat = GdPictureStatus.GenericError; return 0; }
        }
        public int CreateThumbnailHQ(int width, int height, Color backColor)
        {
            if (doc == null || cur < 1) { stat = GdPictureStatus.GenericError; return 0; }
            int id = RenderPageToGdPictureImage((int)Math.Ceiling(ThumbDpi(cur, width, height)), false); if (id == 0) return 0;
            int t = new GdPictureImaging().CreateThumbnailHQ(id, width, height, backColor); Img.Release(id); return t;
        }
        // pdfimages -list rows of the current page: {width, height, x-ppi, y-ppi}.
        List<double[]> ImageList()
        {
            var o = Tools.Run("pdfimages", $"-f {cur} -l {cur} -list {Tools.Quote(SnapshotFile())}", out _);
            return o.Split('\n').Skip(2).Select(l => l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)).Where(c => c.Length > 13 && c[2] == "image")
                .Select(c => new[] { double.Parse(c[3], CultureInfo.InvariantCulture), double.Parse(c[4], CultureInfo.InvariantCulture), double.Parse(c[12], CultureInfo.InvariantCulture), double.Parse(c[13], CultureInfo.InvariantCulture) }).ToList();
        }
        public int GetPageImageCount() => Get(() => ImageList().Count);
        public bool IsPageImage() => Get(() => ImageList().Count > 0 && string.IsNullOrWhiteSpace(Text(cur, null)));
        public GdPictureStatus GetPageImageResolution(int index, ref float x, ref float y)
        {
            var l = Get(() => ImageList()); var i = Math.Max(0, index - 1);
            if (l == null || i >= l.Count) return stat = GdPictureStatus.GenericError;
            x = (float)l[i][2]; y = (float)l[i][3]; return stat;
        }
        public GdPictureStatus GetPageImageSize(int index, ref float width, ref float height)
        {
            var l = Get(() => ImageList()); if (l == null || index < 0 || index >= l.Count) return stat = GdPictureStatus.GenericError;
            width = (float)(l[index][0] * 72 / l[index][2] / PointsPerUnit); height = (float)(l[index][1] * 72 / l[index][3] / PointsPerUnit); return stat;
        }
        // Placement of an image on the page from pdftohtml's XML (points, top-left), in the current unit.
        public GdPictureStatus GetPageImageCoordinates(int index, ref float top, ref float left, ref float width, ref float height, ref float rotation, ref float skew)
        {
            var d = Tools.TempDir();
            try
            {
                var o = Tools.Run("pdftohtml", $"-f {cur} -l {cur} -xml -zoom 1 -q {Tools.Quote(SnapshotFile())} {Tools.Quote(Path.Combine(d, "x"))}", out _);
                var xml = File.ReadAllText(Directory.GetFiles(d, "*.xml")[0]);
                var m = Regex.Matches(xml, "<image top=\"([-\\d.]+)\" left=\"([-\\d.]+)\" width=\"([-\\d.]+)\" height=\"([-\\d.]+)\"");
                if (index < 0 || index >= m.Count) return stat = GdPictureStatus.GenericError;
                Func<int, float> v = k => (float)(double.Parse(m[index].Groups[k].Value, CultureInfo.InvariantCulture) / PointsPerUnit);
                // Rotation and skew are always reported as 0 in this stub, even for images placed
                // rotated or skewed, whereas GdPicture measures them from the image's placement.
                top = v(1); left = v(2); width = v(3); height = v(4); rotation = 0; skew = 0;
                if (!topLeft) top = GetPageHeight() - top - height;
                return stat = GdPictureStatus.OK;
            }
            catch { return stat = GdPictureStatus.GenericError; }
            finally { try { Directory.Delete(d, true); } catch { } }
        }
        public int ExtractPageImage(int index)
        {
            var d = Tools.TempDir();
            try
            {
                var l = ImageList();
                Tools.Run("pdfimages", $"-f {cur} -l {cur} -png {Tools.Quote(SnapshotFile())} {Tools.Quote(Path.Combine(d, "i"))}", out _);
                var files = Directory.GetFiles(d, "*.png").OrderBy(f => f, StringComparer.Ordinal).ToList();
                if (index < 1 || index > files.Count) { stat = GdPictureStatus.GenericError; return 0; }
                var pages = Img.Load(files[index - 1]);
                if (index <= l.Count && l[index - 1][2] > 0) pages[0].SetResolution((float)l[index - 1][2], (float)l[index - 1][3]);
                stat = GdPictureStatus.OK; return Img.Add(pages);
            }
            catch { stat = GdPictureStatus.GenericError; return 0; }
            finally { try { Directory.Delete(d, true); } catch { } }
        }

        // ---- text ----
        internal string Text(int page, XRect? area)
        {
            string a = area == null ? "" : string.Format(CultureInfo.InvariantCulture, "-r 72 -x {0:0} -y {1:0} -W {2:0} -H {3:0} ", area.Value.X, area.Value.Y, Math.Ceiling(area.Value.Width), Math.Ceiling(area.Value.Height));
            return Tools.Run("pdftotext", $"-f {page} -l {page} {a}-enc UTF-8 -layout {Tools.Quote(SnapshotFile())} -", out _).TrimEnd('\f', '\n', ' ');
        }
        public string GetPageText() => Get(() => Text(cur, null), "");
        public bool PageHasText() => Get(() => !string.IsNullOrWhiteSpace(Text(cur, null)));
        public string GetPageTextArea(float left, float top, float width, float height) => Get(() => Text(cur, ToPageRect(left, top, width, height)), "");
        // Words of the current page with their boxes (points, top-left) from pdftotext -bbox.
        internal List<(string w, double x0, double y0, double x1, double y1)> Words(int page)
        {
            var o = Tools.Run("pdftotext", $"-f {page} -l {page} -bbox -enc UTF-8 {Tools.Quote(SnapshotFile())} -", out _);
            return Regex.Matches(o, "<word xMin=\"([\\d.]+)\" yMin=\"([\\d.]+)\" xMax=\"([\\d.]+)\" yMax=\"([\\d.]+)\">([^<]*)</word>").Cast<Match>()
                .Select(m => (System.Net.WebUtility.HtmlDecode(m.Groups[5].Value), GroupNumber(m, 1), GroupNumber(m, 2), GroupNumber(m, 3), GroupNumber(m, 4))).ToList();
        }
        static double GroupNumber(Match m, int g) => double.Parse(m.Groups[g].Value, CultureInfo.InvariantCulture);
        // Finds the n-th occurrence (1-based) of a run of words; box in points, top-left.
        internal static XRect? Find(List<(string w, double x0, double y0, double x1, double y1)> words, string text, int occurrence, bool caseSensitive, bool wholeWords)
        {
            var parts = (text ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries); if (parts.Length == 0) return null;
            var cmp = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase; int n = 0;
            for (int i = 0; i + parts.Length <= words.Count; i++)
            {
                bool ok = true;
                for (int k = 0; k < parts.Length && ok; k++)
                    ok = wholeWords || parts.Length > 1 ? string.Equals(words[i + k].w, parts[k], cmp) || (!wholeWords && words[i + k].w.IndexOf(parts[k], cmp) >= 0) : words[i].w.IndexOf(parts[0], cmp) >= 0;
                if (ok && ++n == Math.Max(1, occurrence))
                {
                    var ws = words.Skip(i).Take(parts.Length).ToList();
                    return new XRect(new XPoint(ws.Min(w => w.x0), ws.Min(w => w.y0)), new XPoint(ws.Max(w => w.x1), ws.Max(w => w.y1)));
                }
            }
            return null;
        }
        bool Search(string text, int occurrence, bool caseSensitive, bool wholeWords, ref float left, ref float top, ref float width, ref float height)
        {
            if (doc == null || cur < 1) { stat = GdPictureStatus.GenericError; return false; }
            var r = Find(Words(cur), text, occurrence, caseSensitive, wholeWords); stat = GdPictureStatus.OK;
            if (r == null) return false;
            double f = PointsPerUnit; left = (float)(r.Value.X / f); width = (float)(r.Value.Width / f); height = (float)(r.Value.Height / f);
            top = (float)((topLeft ? r.Value.Y : Page.Height.Point - r.Value.Bottom) / f); return true;
        }
        /// <summary>
        /// The regex flag is ignored in this stub, so the text is always matched as plain words,
        /// whereas GdPicture treats it as a regular expression when the flag is set.
        /// </summary>
        public bool SearchText(string text, int occurrence, bool caseSensitive, bool wholeWords, bool regex, ref float left, ref float top, ref float width, ref float height) =>
            Search(text, occurrence, caseSensitive, wholeWords, ref left, ref top, ref width, ref height);
        public bool SearchText(string text, int occurrence, bool caseSensitive, bool wholeWords, ref float left, ref float top, ref float width, ref float height) =>
            Search(text, occurrence, caseSensitive, wholeWords, ref left, ref top, ref width, ref height);

        // ---- OCR: tesseract makes a text-only PDF of each rendered page, laid over the page ----
        public GdPictureStatus OcrPages(string pages, int threadCount, string language, string resourceFolder, string whitelist, float dpi)
        {
            // threadCount and whitelist are ignored in this stub: pages are read one after
            // another, with no limit on the characters tesseract may return, whereas GdPicture
            // uses both arguments.
            if (doc == null) return stat = GdPictureStatus.GenericError;
            var list = pages == "*" || string.IsNullOrEmpty(pages) ? Enumerable.Range(1, doc.PageCount).ToList()
                : pages.Split(',', ';').SelectMany(s => { var a = s.Split('-'); int x = int.Parse(a[0]), y = a.Length > 1 ? int.Parse(a[1]) : x; return Enumerable.Range(x, y - x + 1); }).ToList();
            var result = GdPictureStatus.OK; int done = 0; var d = Tools.TempDir(); SnapshotFile();
            try
            {
                foreach (int pg in list)
                {
                    bool cancel = false; BeforePageOcr?.Invoke(pg, ref cancel); if (cancel) break;
                    var st = GdPictureStatus.OK;
                    try
                    {
                        using (var b = Tools.RenderPdf(SnapshotFile(), pg, dpi > 0 ? dpi : 200)[0]) TextLayer(b, pg, Ocr.TessArgs(language, resourceFolder), d);
                    }
                    catch { st = result = GdPictureStatus.GenericError; }
                    done++; OcrPagesProgress?.Invoke(st, pg, done, list.Count, ref cancel); if (cancel) break;
                }
            }
            finally { try { Directory.Delete(d, true); } catch { } }
            stat = result; OcrPagesDone?.Invoke(result); return result;
        }

        // Lays tesseract's invisible text of the page image b over page pg.
        void TextLayer(Bitmap b, int pg, string tessArgs, string dir)
        {
            var png = Path.Combine(dir, "p.png"); b.Save(png, System.Drawing.Imaging.ImageFormat.Png);
            var t = Path.Combine(dir, "t" + Guid.NewGuid().ToString("N")); Tools.Run("tesseract", $"{Tools.Quote(png)} {Tools.Quote(t)} {tessArgs} -c textonly_pdf=1 pdf", out int code);
            if (code != 0 || !File.Exists(t + ".pdf")) throw new IOException("tesseract failed");
            // tesseract stretches each word and its trailing space over the word's box, in a font of the line's height that ends at the
            // baseline (Descent -1): the space goes, so the word spans its box, and the font descends a quarter below the baseline,
            // so a word's text box holds the whole word at the line's font height, as a text PDF's does.
            using (var td = PdfReader.Open(new MemoryStream(File.ReadAllBytes(t + ".pdf")), PdfDocumentOpenMode.Modify))
            {
                var c = td.Pages[0].Contents.Elements.GetDictionary(0); var s = Encoding.ASCII.GetString(c.Stream.UnfilteredValue); c.Elements.Remove("/Filter");
                c.Stream.Value = Encoding.ASCII.GetBytes(Regex.Replace(s, @"([\d.]+) Tz \[ <((?:[0-9A-F]{4})+?)0020> \]", m =>
                    (double.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture) * (m.Groups[2].Length / 4 + 1) / (m.Groups[2].Length / 4)).ToString(CultureInfo.InvariantCulture) + " Tz [ <" + m.Groups[2].Value + "> ]"));
                foreach (var f in td.Internals.GetAllObjects().OfType<PdfDictionary>().Where(o => o.Elements.GetName("/Type") == "/FontDescriptor")) f.Elements.SetInteger("/Descent", -250);
                td.Save(t + ".pdf");
            }
            var page = doc.Pages[pg - 1];
            using (var form = XPdfForm.FromFile(t + ".pdf"))
            using (var g = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)) g.DrawImage(form, 0, 0, page.Width.Point, page.Height.Point);
            version++;
        }

        // ---- bookmarks and actions (ids are 1-based indexes into lists) ----
        int BookmarkId(PdfOutline o)
        {
            var path = new List<int>();
            for (var x = o; x != null; x = x.Parent) { var sib = x.Parent != null ? x.Parent.Outlines : doc.Outlines; for (int k = 0; k < sib.Count; k++) if (sib[k] == x) path.Insert(0, k); }
            int i = marks.FindIndex(m => m.SequenceEqual(path)); if (i < 0) { marks.Add(path.ToArray()); i = marks.Count - 1; } return i + 1;
        }
        PdfOutline OutlineById(int id)
        {
            if (id < 1 || id > marks.Count) return null; PdfOutline o = null; var c = doc.Outlines;
            foreach (int k in marks[id - 1]) { if (k >= c.Count) return null; o = c[k]; c = o.Outlines; }
            return o;
        }
        GdPictureStatus BmStat(bool ok) => stat = ok ? GdPictureStatus.OK : GdPictureStatus.InvalidBookmarkId;
        public int GetBookmarkCount() => Get(() => { int n = 0; void C(PdfOutlineCollection c) { foreach (PdfOutline o in c) { n++; C(o.Outlines); } } C(doc.Outlines); return n; });
        public int GetBookmarkRootID() => Get(() => doc.Outlines.Count > 0 ? BookmarkId(doc.Outlines[0]) : 0);
        public int GetBookmarkFirstChildID(int id) { var o = OutlineById(id); BmStat(o != null && o.Outlines.Count > 0); return o != null && o.Outlines.Count > 0 ? BookmarkId(o.Outlines[0]) : 0; }
        public int GetBookmarkChildCount(int id) { var o = OutlineById(id); BmStat(o != null); return o?.Outlines.Count ?? 0; }
        public int GetBookmarkNextID(int id)
        {
            var o = OutlineById(id); if (o == null) { BmStat(false); return 0; }
            var sib = o.Parent != null ? o.Parent.Outlines : doc.Outlines; int i = -1; for (int k = 0; k < sib.Count; k++) if (sib[k] == o) i = k;
            BmStat(i >= 0 && i + 1 < sib.Count); return i >= 0 && i + 1 < sib.Count ? BookmarkId(sib[i + 1]) : 0;
        }
        public string GetBookmarkTitle(int id) { var o = OutlineById(id); BmStat(o != null); return o?.Title ?? ""; }
        public int GetBookmarkActionID(int id)
        {
            var o = OutlineById(id); if (o == null) { BmStat(false); return 0; }
            stat = GdPictureStatus.OK;
            if (o.Elements.GetDictionary("/A") is PdfDictionary a)
            {
                if (a.Elements.GetName("/S") == "/URI") return AddAction(5, a.Elements.GetString("/URI"));
                if (a.Elements.GetName("/S") == "/Launch") { var f = a.Elements.GetDictionary("/F"); return AddAction(3, "", f?.Elements.GetString("/F") ?? a.Elements.GetString("/F"), "", 0, false); }
            }
            int page = o.DestinationPage == null ? 0 : doc.Pages.Cast<PdfPage>().ToList().IndexOf(o.DestinationPage) + 1;
            return AddAction(0, o.Left.HasValue || o.Top.HasValue ? PdfDestinationType.PdfDestinationTypeXYZ : PdfDestinationType.PdfDestinationTypeFit, page, (float)(o.Left ?? 0), (float)(o.Top ?? 0), (float)(o.Zoom ?? 0), 0f, 0f);
        }
        int AddAction(params object[] a) { actions.Add(a); return actions.Count; }
        object[] ActionById(int id) => id >= 1 && id <= actions.Count ? actions[id - 1] : null;
        public PdfActionType GetActionType(int actionId) => (PdfActionType)((int?)ActionById(actionId)?[0] ?? -1);
        public GdPictureStatus GetActionPageDestination(int actionId, ref PdfDestinationType type, ref int page, ref float a, ref float b, ref float c, ref float d, ref float e)
        {
            var x = ActionById(actionId); if (x == null || (int)x[0] != 0) return stat = GdPictureStatus.GenericError;
            type = (PdfDestinationType)x[1]; page = (int)x[2]; a = (float)x[3]; b = (float)x[4]; c = (float)x[5]; d = (float)x[6]; e = (float)x[7]; return stat = GdPictureStatus.OK;
        }
        public GdPictureStatus GetActionLaunchDestination(int actionId, ref string app, ref string file, ref string dir, ref PdfActionLaunchOperation op, ref bool newWindow)
        {
            var x = ActionById(actionId); if (x == null || (int)x[0] != 3) return stat = GdPictureStatus.GenericError;
            app = (string)x[1]; file = (string)x[2]; dir = (string)x[3]; op = (PdfActionLaunchOperation)(int)x[4]; newWindow = (bool)x[5]; return stat = GdPictureStatus.OK;
        }
        public int NewActionGoTo(PdfDestinationType type, int page, float a, float b, float c, float d, float e) { stat = GdPictureStatus.OK; return AddAction(0, type, page, a, b, c, d, e); }
        public int NewActionLaunch(string app, string file, string dir, PdfActionLaunchOperation op, bool newWindow) { stat = GdPictureStatus.OK; return AddAction(3, app, file, dir, (int)op, newWindow); }
        public int NewActionURI(string uri, bool isMap) { stat = GdPictureStatus.OK; return AddAction(5, uri); }
        public int NewBookmark(int parentId, string title) => Get(() =>
        {
            var parent = OutlineById(parentId); var o = new PdfOutline { Title = title ?? "" };
            (parent != null ? parent.Outlines : doc.Outlines).Add(o); version++; return BookmarkId(o);
        });
        public GdPictureStatus SetBookmarkAction(int bookmarkId, int actionId)
        {
            var o = OutlineById(bookmarkId); var x = ActionById(actionId); if (o == null || x == null) return stat = GdPictureStatus.InvalidBookmarkId;
            return Do(() =>
            {
                if ((int)x[0] == 0)
                {
                    int page = Math.Max(1, Math.Min(doc.PageCount, (int)x[2])); o.DestinationPage = doc.Pages[page - 1];
                    if ((PdfDestinationType)x[1] == PdfDestinationType.PdfDestinationTypeFit) o.PageDestinationType = PdfPageDestinationType.Fit;
                }
                else
                {
                    var a = new PdfDictionary(doc); a.Elements.SetName("/Type", "/Action");
                    if ((int)x[0] == 5) { a.Elements.SetName("/S", "/URI"); a.Elements.SetString("/URI", (string)x[1]); }
                    else { a.Elements.SetName("/S", "/Launch"); a.Elements.SetString("/F", (string)x[2]); }
                    o.Elements["/A"] = a;
                }
            });
        }
        public GdPictureStatus RemoveBookmarks() => Do(() => { doc.Outlines.Clear(); marks.Clear(); });
    }
}
