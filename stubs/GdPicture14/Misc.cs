// Stand-in for GdPicture14: LicenseManager (records RegisterKEY calls, accepts no key), the document converter
// (PDF, TIFF and DOCX text to PDF with PDFsharp), the image release utility, the annotation objects shown by
// GdViewer, and BookmarksTree (a TreeView of the displayed PDF's bookmarks).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace GdPicture14
{
    public class LicenseManager
    {
        internal static int RegisterKeyCalls;
        // Accepts no key: the call is only counted.
        public bool RegisterKEY(string key) { RegisterKeyCalls++; return false; }
    }

    public static class GdPictureDocumentUtilities
    {
        public static void ReleaseAllGdPictureImages() => Img.ReleaseAll();
    }

    public class GdPictureDocumentConverter : IDisposable
    {
        readonly GdPicturePDF pdf = new GdPicturePDF();
        public void Dispose() => pdf.Dispose();

        public GdPictureStatus LoadFromFile(string path, DocumentFormat format)
        {
            try
            {
                if (format == DocumentFormat.DocumentFormatPDF) return pdf.LoadFromFile(path);
                // Any format other than PDF and TIFF is read as a DOCX zip package in this stub,
                // whereas GdPicture's converter accepts many other input formats; an input that is
                // not a zip with word/document.xml falls into the catch and gives GenericError.
                pdf.NewPDF();
                if (format == DocumentFormat.DocumentFormatTIFF) { foreach (var b in Img.Load(path)) using (b) Pdf.AddImagePage(pdf.doc, b); return GdPictureStatus.OK; }
                // DOCX: the paragraphs' text, laid out on A4 pages.
                string xml; using (var z = ZipFile.OpenRead(path)) using (var r = new StreamReader(z.GetEntry("word/document.xml").Open())) xml = r.ReadToEnd();
                // Only the text of the w:t runs is kept, joined per paragraph and wrapped at 80
                // characters in an 11-point font; fonts, styles, tables and images are dropped,
                // while GdPicture renders the document's layout.
                var paras = Regex.Matches(xml, "<w:p[ >].*?</w:p>", RegexOptions.Singleline).Cast<Match>()
                    .Select(p => System.Net.WebUtility.HtmlDecode(string.Concat(Regex.Matches(p.Value, "<w:t(?: [^>]*)?>([^<]*)</w:t>").Cast<Match>().Select(t => t.Groups[1].Value)))).ToList();
                var font = new XFont("Arial", 11); XGraphics g = null; double y = 0;
                foreach (var para in paras)
                    foreach (var line in Wrap(para, 80))
                    {
                        if (g == null || y > 800) { g?.Dispose(); var pg = pdf.doc.AddPage(); pg.Width = XUnit.FromPoint(595); pg.Height = XUnit.FromPoint(842); g = XGraphics.FromPdfPage(pg); y = 60; }
                        g.DrawString(line, font, XBrushes.Black, 50, y); y += 15;
                    }
                g?.Dispose();
                if (pdf.doc.PageCount == 0) pdf.doc.AddPage();
                return GdPictureStatus.OK;
            }
            catch { return GdPictureStatus.GenericError; }
        }
        static IEnumerable<string> Wrap(string s, int n)
        {
            var line = "";
            foreach (var w in s.Split(' ')) { if (line.Length + w.Length + 1 > n && line.Length > 0) { yield return line; line = ""; } line = line.Length == 0 ? w : line + " " + w; }
            yield return line;
        }
        public GdPictureStatus SaveAsPDF(string path, PdfConformance conformance = PdfConformance.PDF)
        {
            // Every conformance other than plain PDF gets the same SetPdfA call, so the PDF/A
            // level asked for is not told apart as it is in GdPicture; an exception there is
            // swallowed and the file is still saved.
            if (conformance != PdfConformance.PDF && pdf.doc != null) try { pdf.doc.SetPdfA(); } catch { }
            return pdf.SaveToFile(path);
        }
    }

    public class BookmarksTree : TreeView
    {
        public GdPictureStatus LoadFromGdViewer(GdViewer viewer)
        {
            Nodes.Clear();
            var d = viewer?.Pdf?.doc; if (d == null) return GdPictureStatus.GenericError;
            void Add(TreeNodeCollection nodes, PdfOutlineCollection c) { foreach (PdfOutline o in c) { var n = nodes.Add(o.Title); n.Tag = o.DestinationPage == null ? 0 : d.Pages.Cast<PdfPage>().ToList().IndexOf(o.DestinationPage) + 1; Add(n.Nodes, o.Outlines); } }
            Add(Nodes, d.Outlines); ExpandAll();
            return GdPictureStatus.OK;
        }
    }
}

namespace GdPicture14.Annotations
{
    // Annotations drawn on a GdViewer page; positions and sizes in document inches.
    public class Annotation
    {
        public enum GdPictureAnnotationType { AnnotationTypeRectangle = 1, AnnotationTypeEllipse, AnnotationTypeLine, AnnotationTypeLineArrow, AnnotationTypeFreeHand, AnnotationTypeText, AnnotationTypeEmbeddedImage, AnnotationTypeRectangleHighlighter, AnnotationTypeStickyNote }
        internal GdPictureAnnotationType type;
        internal int page;
        internal Color stroke = Color.Red, fill = Color.Transparent;
        internal float border = 1, opacity = 1;
        internal List<PointF> points = new List<PointF>();   // free hand, in inches
        internal Image image;
        public object Tag { get; set; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public GdPictureAnnotationType GetAnnotationType() => type;

        internal void Draw(Graphics g, float sx, float sy)
        {
            var r = new RectangleF(Left * sx, Top * sy, Width * sx, Height * sy);
            using (var pen = new Pen(Color.FromArgb((int)(255 * opacity), stroke), Math.Max(1, border)))
            switch (type)
            {
                case GdPictureAnnotationType.AnnotationTypeRectangle:
                case GdPictureAnnotationType.AnnotationTypeRectangleHighlighter:
                    if (fill.A > 0) using (var b = new SolidBrush(Color.FromArgb((int)(fill.A * opacity), fill))) g.FillRectangle(b, r);
                    if (border > 0) g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height); break;
                case GdPictureAnnotationType.AnnotationTypeEllipse:
                    if (fill.A > 0) using (var b = new SolidBrush(fill)) g.FillEllipse(b, r);
                    g.DrawEllipse(pen, r); break;
                case GdPictureAnnotationType.AnnotationTypeLine:
                case GdPictureAnnotationType.AnnotationTypeLineArrow:
                    if (type == GdPictureAnnotationType.AnnotationTypeLineArrow) pen.CustomEndCap = new System.Drawing.Drawing2D.AdjustableArrowCap(4, 4);
                    g.DrawLine(pen, r.Left, r.Top, r.Right, r.Bottom); break;
                case GdPictureAnnotationType.AnnotationTypeFreeHand:
                    if (points.Count > 1) g.DrawLines(pen, points.Select(p => new PointF(p.X * sx, p.Y * sy)).ToArray()); break;
                case GdPictureAnnotationType.AnnotationTypeEmbeddedImage:
                    if (image != null) g.DrawImage(image, r); break;
                default:
                    var t = this as AnnotationText;
                    using (var f = new Font(t?.FontName ?? "Arial", Math.Max(1, (t?.FontSize ?? 12) * sy / 72f), t?.FontStyle ?? FontStyle.Regular, GraphicsUnit.Pixel))
                    using (var b = new SolidBrush(Color.FromArgb((int)(255 * opacity), t?.ForeColor ?? stroke)))
                        g.DrawString(t?.text ?? "", f, b, r);
                    break;
            }
        }
    }
    public class AnnotationRectangle : Annotation
    {
        public Color StrokeColor { get => stroke; set => stroke = value; }
        public Color FillColor { get => fill; set => fill = value; }
        public float BorderWidth { get => border; set => border = value; }
    }
    public class AnnotationEllipse : Annotation
    {
        public Color StrokeColor { get => stroke; set => stroke = value; }
        public float BorderWidth { get => border; set => border = value; }
    }
    public class AnnotationLine : Annotation
    {
        public Color StrokeColor { get => stroke; set => stroke = value; }
        public float BorderWidth { get => border; set => border = value; }
    }
    public class AnnotationLineArrow : Annotation
    {
        public Color StrokeColor { get => stroke; set => stroke = value; }
        public float BorderWidth { get => border; set => border = value; }
    }
    public class AnnotationFreeHand : Annotation
    {
        public Color StrokeColor { get => stroke; set => stroke = value; }
        public float BorderWidth { get => border; set => border = value; }
    }
    public class AnnotationEmbeddedImage : Annotation
    {
        public float Opacity { get => opacity; set => opacity = value; }
    }
    public class AnnotationText : Annotation
    {
        internal string text = "";
        public float Opacity { get => opacity; set => opacity = value; }
        public Color ForeColor { get; set; } = Color.Black;
        public string FontName { get; set; } = "Arial";
        public float FontSize { get; set; } = 12;
        public FontStyle FontStyle { get; set; }
    }
}
