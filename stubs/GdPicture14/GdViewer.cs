// Stand-in for GdPicture14.GdViewer: a WinForms panel that shows the current page of an image or PDF
// (PDF pages rendered by pdftoppm), zooms and scrolls, keeps CurrentPage/PageCount, lets the user draw an
// area, regions and annotations with the mouse, and raises the viewer events the program handles.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GdPicture14.Annotations;
using PdfSharp.Drawing;

namespace GdPicture14
{
    /// <summary>
    /// DocumentType has no named members in this stub, unlike GdPicture's enum, which names the
    /// kinds of document; GetDocumentType here returns bare casts of 0, 1 or 3.
    /// </summary>
    public enum DocumentType { }

    public class GdViewer : Panel
    {
        const float PdfDpi = 150;
        internal GdPicturePDF Pdf;
        int imageId; bool ownImage, ownPdf;
        Bitmap page;                 // current page in document pixels
        double zoom = 1; int shownVersion = -1;
        GdPictureStatus stat = GdPictureStatus.OK;
        string lastError = "";
        class Zone { public int Id; public string Name; public RectangleF R; public Color Color, Border = Color.Black, SelColor = Color.Blue; public bool Editable = true, Selected; public int BorderWidth = 1; }
        readonly List<Zone> regions = new List<Zone>();
        readonly List<Annotation> annots = new List<Annotation>(); int selectedAnnot = -1;
        Annotation pending;          // annotation waiting to be drawn by the user
        Rectangle? rect;             // area drawn by the user, document pixels
        Point down; bool dragging; Zone dragRegion; Annotation dragAnnot; bool resizing; RectangleF dragStart;

        public event Action PageChanged, AfterZoomChange, ScrollViewer;
        public event Action<int> AnnotationAddedByUser, AnnotationMoved, AnnotationResized, AnnotationSelected;
        public event Action<int> RegionMovedByUser, RegionResizedByUser, RegionSelectedByUser;

        public GdViewer() { DoubleBuffered = true; AutoScroll = true; BackColor = Color.Gray; }

        // ---- settings kept as given ----
        public bool AllowDropFile { get; set; }
        /// <summary>
        /// Many of these settings are only stored in this stub: nothing else in the class reads
        /// AllowDropFile, AnimateGIF, ContinuousViewMode, DisplayQuality, DocumentAlignment,
        /// EnableMenu, MouseWheelMode, the magnifier, page border and PDF link or password options,
        /// or ScrollLargeChange and ScrollSmallChange. In GdPicture these settings change how the
        /// viewer shows the document and handles input.
        /// </summary>
        public bool AnimateGIF { get; set; }
        public bool AnnotationDropShadow { get; set; }
        public Color AnnotationResizeRotateHandlesColor { get; set; }
        public float AnnotationResizeRotateHandlesScale { get; set; } = 1;
        public Color AnnotationSelectionLineColor { get; set; } = Color.Red;
        public bool ContinuousViewMode { get; set; }
        public DisplayQuality DisplayQuality { get; set; }
        public bool DisplayQualityAuto { get; set; }
        public ViewerDocumentAlignment DocumentAlignment { get; set; }
        public ViewerDocumentPosition DocumentPosition { get; set; }
        public bool DrawPageBorders { get; set; }
        public bool EnableDeferredPainting { get; set; }
        public bool EnabledProgressBar { get; set; }
        public bool EnableICM { get; set; }
        public bool EnableMenu { get; set; }
        public bool EnableMouseWheel { get; set; } = true;
        public bool EnableTextSelection { get; set; }
        public bool ForceScrollBars { get; set; }
        public bool ForceTemporaryMode { get; set; }
        public float Gamma { get; set; } = 1;
        public bool HQAnnotationRendering { get; set; }
        public bool IgnoreDocumentResolution { get; set; }
        public bool KeepDocumentPosition { get; set; }
        public bool LockViewer { get; set; }
        public int MagnifierHeight { get; set; }
        public int MagnifierWidth { get; set; }
        public float MagnifierZoomX { get; set; }
        public float MagnifierZoomY { get; set; }
        public MouseButton MouseButtonForMouseMode { get; set; }
        public ViewerMouseMode MouseMode { get; set; }
        public ViewerMouseWheelMode MouseWheelMode { get; set; }
        public Color PageBordersColor { get; set; }
        public int PageBordersPenSize { get; set; }
        public PageDisplayMode PageDisplayMode { get; set; }
        public bool PdfDisplayFormField { get; set; }
        public bool PdfEnableFileLinks { get; set; }
        public bool PdfEnableLinks { get; set; }
        public bool PdfIncreaseTextContrast { get; set; }
        public bool PdfShowDialogForPassword { get; set; }
        public bool PdfShowOpenFileDialogForDecryption { get; set; }
        public bool PdfVerifyDigitalCertificates { get; set; }
        public Color RectBorderColor { get; set; } = Color.Black;
        public int RectBorderSize { get; set; } = 1;
        public bool RectIsEditable { get; set; } = true;
        public bool RegionsAreEditable { get; set; } = true;
        public bool RenderGdPictureAnnots { get; set; } = true;
        public bool ScrollBars { get => AutoScroll; set => AutoScroll = value; }
        public short ScrollLargeChange { get; set; } = 50;
        public short ScrollSmallChange { get; set; } = 1;
        public bool SilentMode { get; set; }
        public bool ZoomCenterAtMousePosition { get; set; }
        public int ZoomStep { get; set; } = 25;
        RotateFlipType viewRotation;
        public RotateFlipType ViewRotation { get => viewRotation; set { viewRotation = value; Invalidate(); } }
        ViewerZoomMode zoomMode;
        public ViewerZoomMode ZoomMode { get => zoomMode; set { zoomMode = value; FitZoom(); } }
        public double Zoom { get => zoom; set { zoom = Math.Max(0.01, value); zoomMode = 0; Layout_(); AfterZoomChange?.Invoke(); } }
        /// <summary>
        /// Has an empty body here, so every menu item stays; GdPicture removes the given item from
        /// the viewer's context menu.
        /// </summary>
        public void RemoveItemMenu(int item) { }

        // ---- document ----
        public int CurrentPage { get; private set; }
        public int PageCount { get; private set; }
        public int PageWidth => page?.Width ?? 0;
        public int PageHeight => page?.Height ?? 0;
        float DpiX => Pdf != null ? PdfDpi : page?.HorizontalResolution ?? 96;
        float DpiY => Pdf != null ? PdfDpi : page?.VerticalResolution ?? 96;
        public GdPictureStatus GetStat() => stat;
        public string GetLastTransferError() => lastError;
        public DocumentType GetDocumentType() => (DocumentType)(Pdf != null ? 1 : imageId != 0 ? 3 : 0);

        void Release()
        {
            if (ownImage && imageId != 0) Img.Release(imageId);
            if (ownPdf) Pdf?.Dispose();
            Pdf = null; imageId = 0; ownImage = ownPdf = false; page?.Dispose(); page = null; CurrentPage = PageCount = 0;
            annots.Clear(); rect = null; selectedAnnot = -1;   // regions stay until removed
        }
        GdPictureStatus Open(Func<bool> f)
        {
            try { if (!f()) return stat = GdPictureStatus.GenericError; return DisplayPage(1); }
            catch (Exception e) { lastError = e.Message; return stat = GdPictureStatus.GenericError; }
        }
        public GdPictureStatus DisplayFromGdPictureImage(int id) => Open(() => { var g = Img.Get(id); if (g == null) return false; Release(); imageId = id; PageCount = g.Pages.Count; return true; });
        public GdPictureStatus DisplayFromGdPicturePDF(GdPicturePDF pdf) => Open(() => { if (pdf?.doc == null) return false; Release(); Pdf = pdf; PageCount = pdf.GetPageCount(); return true; });
        public GdPictureStatus DisplayFromFile(string path) => Open(() =>
        {
            if (Path.GetExtension(path).ToLowerInvariant() == ".pdf")
            {
                var p = new GdPicturePDF(); if (p.LoadFromFile(path) != GdPictureStatus.OK) return false;
                Release(); Pdf = p; ownPdf = true; PageCount = p.GetPageCount(); return true;
            }
            var pages = Img.Load(path); if (pages.Count == 0) return false;
            Release(); imageId = Img.Add(pages); ownImage = true; PageCount = pages.Count; return true;
        });
        public GdPictureStatus DisplayFromHTTP(string url, string user, string password)
        {
            try
            {
                var tmp = Path.Combine(Path.GetTempPath(), "gdpic-" + Guid.NewGuid().ToString("N") + Path.GetExtension(new Uri(url).AbsolutePath));
                using (var wc = new System.Net.WebClient()) { if (!string.IsNullOrEmpty(user)) wc.Credentials = new System.Net.NetworkCredential(user, password); wc.DownloadFile(url, tmp); }
                return DisplayFromFile(tmp);
            }
            catch (Exception e) { lastError = e.Message; return stat = GdPictureStatus.GenericError; }
        }
        public GdPictureStatus DisplayFromHTTP(string host, string path, int port) => DisplayFromHTTP((port == 443 ? "https://" : "http://") + host + ":" + port + "/" + (path ?? "").TrimStart('/'), "", "");
        // Shows page n; with a PDF it also becomes the PDF's current page.
        public GdPictureStatus DisplayPage(int n)
        {
            if (n < 1 || n > PageCount) return stat = GdPictureStatus.GenericError;
            Bitmap b = null;
            if (Pdf != null) { Pdf.SelectPage(n); b = Tools.RenderPdf(Pdf.SnapshotFile(), n, PdfDpi).FirstOrDefault(); shownVersion = Pdf.Version; }
            else if (Img.Get(imageId) is GdImage g) { g.Current = n - 1; b = Img.Copy(g.Bmp, Img.Depth(g.Bmp)); }
            if (b == null) return stat = GdPictureStatus.GenericError;
            page?.Dispose(); page = b; bool changed = CurrentPage != n; CurrentPage = n;
            FitZoom(); Invalidate();
            if (changed) PageChanged?.Invoke();
            return stat = GdPictureStatus.OK;
        }
        internal void Reload() { if (CurrentPage > 0) { PageCount = Pdf != null ? Pdf.GetPageCount() : Img.Get(imageId)?.Pages.Count ?? 0; DisplayPage(Math.Min(CurrentPage, PageCount)); } }
        // Shows the document again when it was changed since it was drawn (an image drawn on, a PDF edited).
        public override void Refresh() { if (Pdf == null || Pdf.Version != shownVersion) Reload(); base.Refresh(); }
        public GdPictureStatus DisplayFirstPage() => DisplayPage(1);
        public GdPictureStatus DisplayNextPage() => DisplayPage(CurrentPage + 1);
        public GdPictureStatus DisplayPreviousPage() => DisplayPage(CurrentPage - 1);
        public GdPictureStatus CloseDocument() { Release(); Layout_(); Invalidate(); return stat = GdPictureStatus.OK; }
        public GdPictureStatus Clear() => CloseDocument();

        // Rotates the document page itself.
        public GdPictureStatus Rotate(RotateFlipType r)
        {
            if (Pdf != null) { int a = r == RotateFlipType.Rotate90FlipNone ? 90 : r == RotateFlipType.Rotate180FlipNone ? 180 : r == RotateFlipType.Rotate270FlipNone ? 270 : 0; Pdf.RotatePage(a); }
            else if (Img.Get(imageId) is GdImage g) g.Bmp.RotateFlip(r);
            else return stat = GdPictureStatus.GenericError;
            return DisplayPage(CurrentPage);
        }
        public GdPictureStatus RotateView(RotateFlipType r) { ViewRotation = r; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SaveDocumentToJPEG(string path, int quality) { if (page == null) return stat = GdPictureStatus.GenericError; Img.SaveJpeg(page, path, quality); return stat = GdPictureStatus.OK; }
        public int GetPageThumbnail(int width, int height, int pageNo, Color back)
        {
            Bitmap b = Pdf != null ? Tools.RenderPdf(Pdf.SnapshotFile(), pageNo, Pdf.ThumbDpi(pageNo, width, height)).FirstOrDefault() : Img.Get(imageId) is GdImage g && pageNo >= 1 && pageNo <= g.Pages.Count ? g.Pages[pageNo - 1] : null;
            if (b == null) { stat = GdPictureStatus.GenericError; return 0; }
            int id = Img.Add(Img.Copy(b, 24)); int t = new GdPictureImaging().CreateThumbnailHQ(id, width, height, back); Img.Release(id); return t;
        }
        public GdPictureStatus PrintDialog()
        {
            if (page == null) return stat = GdPictureStatus.GenericError;
            using (var doc = new System.Drawing.Printing.PrintDocument())
            using (var dlg = new System.Windows.Forms.PrintDialog { Document = doc })
            {
                doc.PrintPage += (s, e) => e.Graphics.DrawImage(page, e.MarginBounds);
                if (dlg.ShowDialog() == DialogResult.OK) doc.Print();
            }
            return stat = GdPictureStatus.OK;
        }

        // ---- text of PDF pages ----
        public string GetPageText() => Pdf?.GetPageText() ?? "";
        public string GetPageTextArea(int pageNo, float left, float top, float width, float height)
        {
            if (Pdf == null || pageNo < 1 || pageNo > PageCount) return "";
            return Pdf.Text(pageNo, new XRect(left * 72, top * 72, width * 72, height * 72));
        }
        public string GetSelectedText()
        {
            if (Pdf == null || rect == null) return ""; var r = rect.Value;
            return GetPageTextArea(CurrentPage, r.X / DpiX, r.Y / DpiY, r.Width / DpiX, r.Height / DpiY);
        }
        // Finds the n-th occurrence on a page; the box is in inches.
        public bool SearchText(int pageNo, string text, int occurrence, bool caseSensitive, bool wholeWords, ref float left, ref float top, ref float width, ref float height)
        {
            if (Pdf == null || pageNo < 1 || pageNo > PageCount) return false;
            var r = GdPicturePDF.Find(Pdf.Words(pageNo), text, occurrence, caseSensitive, wholeWords); if (r == null) return false;
            left = (float)(r.Value.X / 72); top = (float)(r.Value.Y / 72); width = (float)(r.Value.Width / 72); height = (float)(r.Value.Height / 72); return true;
        }
        public int GetTextOccurrenceCount(int pageNo, string text, bool caseSensitive, bool wholeWords)
        {
            if (Pdf == null || pageNo < 1 || pageNo > PageCount) return 0;
            var w = Pdf.Words(pageNo); int n = 0; while (GdPicturePDF.Find(w, text, n + 1, caseSensitive, wholeWords) != null) n++; return n;
        }

        // ---- zoom and scrolling ----
        Size Scaled => page == null ? Size.Empty : new Size((int)(page.Width * zoom), (int)(page.Height * zoom));
        void Layout_() { AutoScrollMinSize = Scaled; Invalidate(); }
        void FitZoom()
        {
            if (page == null) return;
            if ((int)zoomMode == 2) zoom = Math.Max(0.01, (ClientSize.Width - 20.0) / page.Width);
            else if ((int)zoomMode == 3) zoom = Math.Max(0.01, (ClientSize.Height - 4.0) / page.Height);
            else if ((int)zoomMode == 1) zoom = Math.Max(0.01, Math.Min((ClientSize.Width - 4.0) / page.Width, (ClientSize.Height - 4.0) / page.Height));
            Layout_();
        }
        void SetMode(int m) { zoomMode = (ViewerZoomMode)m; FitZoom(); AfterZoomChange?.Invoke(); }
        public void SetZoomFitViewer() => SetMode(1);
        public void SetZoomWidthViewer() => SetMode(2);
        public void SetZoomHeightViewer() => SetMode(3);
        public void ZoomIN() => Zoom = zoom * (1 + ZoomStep / 100.0);
        public void ZoomOUT() => Zoom = zoom / (1 + ZoomStep / 100.0);
        public GdPictureStatus ZoomArea(int left, int top, int width, int height)
        {
            if (page == null || width <= 0 || height <= 0) return stat = GdPictureStatus.GenericError;
            Zoom = Math.Min((double)ClientSize.Width / width, (double)ClientSize.Height / height);
            AutoScrollPosition = new Point((int)(left * zoom), (int)(top * zoom)); return stat = GdPictureStatus.OK;
        }
        public void SetVScrollBarPosition(int pos) { AutoScrollPosition = new Point(-AutoScrollPosition.X, pos); ScrollViewer?.Invoke(); }
        // Visible part of the page in document pixels.
        public void GetDisplayedArea(ref int left, ref int top, ref int width, ref int height)
        {
            var o = Origin(); left = (int)Math.Max(0, -o.X / zoom); top = (int)Math.Max(0, -o.Y / zoom);
            width = (int)Math.Min(PageWidth - left, ClientSize.Width / zoom); height = (int)Math.Min(PageHeight - top, ClientSize.Height / zoom);
        }
        protected override void OnScroll(ScrollEventArgs se) { base.OnScroll(se); Invalidate(); ScrollViewer?.Invoke(); }
        protected override void OnResize(EventArgs e) { base.OnResize(e); FitZoom(); }
        /// <summary>
        /// The wheel only reaches the base panel's scrolling here, and MouseWheelMode is never
        /// consulted, so the wheel never zooms; GdPicture chooses between scrolling and zooming by
        /// MouseWheelMode.
        /// </summary>
        protected override void OnMouseWheel(MouseEventArgs e) { if (EnableMouseWheel) base.OnMouseWheel(e); Invalidate(); }

        // ---- coordinates ----
        Point Origin()
        {
            var s = Scaled; int x = s.Width < ClientSize.Width ? (ClientSize.Width - s.Width) / 2 : AutoScrollPosition.X;
            int y = s.Height < ClientSize.Height ? (ClientSize.Height - s.Height) / 2 : AutoScrollPosition.Y; return new Point(x, y);
        }
        public int GetDocumentLeft() => Origin().X;
        public int GetDocumentTop() => Origin().Y;
        PointF ToDoc(Point p) { var o = Origin(); return new PointF((float)((p.X - o.X) / zoom), (float)((p.Y - o.Y) / zoom)); }
        public void CoordViewerToDocument(int x, int y, ref int docX, ref int docY) { var d = ToDoc(new Point(x, y)); docX = (int)d.X; docY = (int)d.Y; }
        public void CoordDocumentInchToViewerPixel(float xInch, float yInch, ref int x, ref int y) { var o = Origin(); x = (int)(o.X + xInch * DpiX * zoom); y = (int)(o.Y + yInch * DpiY * zoom); }

        // ---- area selected with the mouse ----
        public bool IsRect() => rect != null;
        public void ClearRect() { rect = null; Invalidate(); }
        public void GetRectCoordinatesOnDocument(ref float left, ref float top, ref float width, ref float height)
        { var r = rect ?? Rectangle.Empty; left = r.X; top = r.Y; width = r.Width; height = r.Height; }
        public void GetRectCoordinatesOnDocumentInches(ref float left, ref float top, ref float width, ref float height)
        { var r = rect ?? Rectangle.Empty; left = r.X / DpiX; top = r.Y / DpiY; width = r.Width / DpiX; height = r.Height / DpiY; }
        public GdPictureStatus CopyRegionToClipboard(int left, int top, int width, int height)
        {
            if (page == null) return stat = GdPictureStatus.GenericError;
            using (var c = Img.Crop(page, new Rectangle(left, top, width, height))) if (c != null) global::Clipboard.SetImage(c);
            return stat = GdPictureStatus.OK;
        }

        // ---- regions (ids from 1, in the order added, again from 1 after all are removed; boxes kept in inches) ----
        Zone Reg(int id) => regions.FirstOrDefault(r => r.Id == id);
        int NewRegion(string name, RectangleF inches, Color color) { var r = new Zone { Id = regions.Count == 0 ? 1 : regions.Max(x => x.Id) + 1, Name = name, R = inches, Color = color }; regions.Add(r); Invalidate(); stat = GdPictureStatus.OK; return r.Id; }
        /// <summary>
        /// The mix mode argument is ignored in this stub: every region is filled with its colour at
        /// alpha 70 in OnPaint, whereas GdPicture uses the mode when it draws the region.
        /// </summary>
        public int AddRegion(string name, int left, int top, int width, int height, ForegroundMixMode mode, Color color) => NewRegion(name, new RectangleF(left / DpiX, top / DpiY, width / DpiX, height / DpiY), color);
        public int AddRegionInches(string name, float left, float top, float width, float height, ForegroundMixMode mode, Color color) => NewRegion(name, new RectangleF(left, top, width, height), color);
        public int RegionCount() => regions.Count;
        public int GetRegionID(int index) => index >= 1 && index <= regions.Count ? regions[index - 1].Id : 0;
        public string GetRegionName(int id) => Reg(id)?.Name ?? "";
        public bool GetRegionSelected(int id) => Reg(id)?.Selected ?? false;
        public float GetRegionLeft(int id) => Reg(id)?.R.Left ?? 0;
        public float GetRegionTop(int id) => Reg(id)?.R.Top ?? 0;
        public float GetRegionWidth(int id) => Reg(id)?.R.Width ?? 0;
        public float GetRegionHeight(int id) => Reg(id)?.R.Height ?? 0;
        public int GetRegionLeftPixels(int id) => (int)Math.Round(GetRegionLeft(id) * DpiX);
        public int GetRegionTopPixels(int id) => (int)Math.Round(GetRegionTop(id) * DpiY);
        public int GetRegionWidthPixels(int id) => (int)Math.Round(GetRegionWidth(id) * DpiX);
        public int GetRegionHeightPixels(int id) => (int)Math.Round(GetRegionHeight(id) * DpiY);
        GdPictureStatus SetReg(int id, Action<Zone> a) { var r = Reg(id); if (r == null) return stat = GdPictureStatus.GenericError; a(r); Invalidate(); return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetRegionName(int id, string name) => SetReg(id, r => r.Name = name);
        public GdPictureStatus SetRegionEditable(int id, bool editable) => SetReg(id, r => r.Editable = editable);
        public GdPictureStatus SetRegionSelected(int id, bool selected) => SetReg(id, r => r.Selected = selected);
        public GdPictureStatus SetRegionBorderColor(int id, Color c) => SetReg(id, r => r.Border = c);
        public GdPictureStatus SetRegionBorderWidth(int id, int w) => SetReg(id, r => r.BorderWidth = w);
        public GdPictureStatus SetRegionColorSelection(int id, Color c) => SetReg(id, r => r.SelColor = c);
        public GdPictureStatus RemoveRegionByID(int id) => SetReg(id, r => regions.Remove(r));
        public void RemoveAllRegions() { regions.Clear(); Invalidate(); }
        public GdPictureStatus EnsureRegionVisibility(int id) => SetReg(id, r => AutoScrollPosition = new Point((int)(r.R.X * DpiX * zoom), (int)(r.R.Y * DpiY * zoom)));

        // ---- annotations ----
        public int GetAnnotationCount() => annots.Count(a => a.page == CurrentPage);
        List<Annotation> Shown => annots.Where(a => a.page == CurrentPage).ToList();
        public Annotation GetAnnotationFromIdx(int idx) { var s = Shown; return idx >= 0 && idx < s.Count ? s[idx] : null; }
        public int GetSelectedAnnotationIdx() => selectedAnnot;
        public GdPictureStatus SelectAnnotation(int idx) { selectedAnnot = idx; Invalidate(); AnnotationSelected?.Invoke(idx); return stat = GdPictureStatus.OK; }
        public GdPictureStatus DeleteAnnotation(int idx) { var a = GetAnnotationFromIdx(idx); if (a == null) return stat = GdPictureStatus.GenericError; annots.Remove(a); selectedAnnot = -1; Invalidate(); return stat = GdPictureStatus.OK; }
        public void CancelLastAnnotInteractiveAdd() { pending = null; Cursor = Cursors.Default; }
        T Pend<T>(T a, Annotation.GdPictureAnnotationType type, Color stroke, float border, float opacity) where T : Annotation
        { a.type = type; a.stroke = stroke; a.border = border * DpiX / 10; a.opacity = opacity; pending = a; Cursor = Cursors.Cross; stat = GdPictureStatus.OK; return a; }
        // As the callers pass them: fill first, then border (a filled box: True, False, fill colour, border colour).
        public GdPictureStatus AddRectangleAnnotInteractive(bool fillIt, bool border, Color backColor, Color borderColor, float borderWidth, float opacity)
        { var a = Pend(new AnnotationRectangle(), Annotation.GdPictureAnnotationType.AnnotationTypeRectangle, borderColor, border ? borderWidth : 0, opacity); if (fillIt) a.fill = backColor; return stat; }
        public GdPictureStatus AddEllipseAnnotInteractive(bool fillIt, bool border, Color backColor, Color borderColor, float borderWidth, float opacity)
        { var a = Pend(new AnnotationEllipse(), Annotation.GdPictureAnnotationType.AnnotationTypeEllipse, borderColor, border ? borderWidth : 0, opacity); if (fillIt) a.fill = backColor; return stat; }
        /// <summary>
        /// The start and end line caps are ignored in this stub; GdPicture applies them to the line
        /// it draws.
        /// </summary>
        public GdPictureStatus AddLineAnnotInteractive(Color color, float width, System.Drawing.Drawing2D.LineCap start, System.Drawing.Drawing2D.LineCap end, float opacity)
        { Pend(new AnnotationLine(), Annotation.GdPictureAnnotationType.AnnotationTypeLine, color, width, opacity); return stat; }
        /// <summary>
        /// The arrow width, arrow height and filled arguments are ignored in this stub; GdPicture
        /// uses them to shape the arrow head.
        /// </summary>
        public GdPictureStatus AddLineArrowAnnotInteractive(Color color, float width, float arrowWidth, float arrowHeight, bool filled, float opacity)
        { Pend(new AnnotationLineArrow(), Annotation.GdPictureAnnotationType.AnnotationTypeLineArrow, color, width, opacity); return stat; }
        /// <summary>
        /// The start and end line caps are ignored in this stub, as they are for the straight line
        /// above.
        /// </summary>
        public GdPictureStatus AddFreeHandAnnotInteractive(Color color, float width, System.Drawing.Drawing2D.LineCap start, System.Drawing.Drawing2D.LineCap end, float opacity)
        { Pend(new AnnotationFreeHand(), Annotation.GdPictureAnnotationType.AnnotationTypeFreeHand, color, width, opacity); return stat; }
        public GdPictureStatus AddEmbeddedImageAnnotInteractive(string file, bool border, Color borderColor, double borderWidth, float opacity)
        {
            try { var a = Pend(new AnnotationEmbeddedImage(), Annotation.GdPictureAnnotationType.AnnotationTypeEmbeddedImage, borderColor, border ? (float)borderWidth : 0, opacity); a.image = Img.Load(file)[0]; return stat; }
            catch { pending = null; return stat = GdPictureStatus.GenericError; }
        }
        /// <summary>
        /// The background colour and alignment arguments are ignored in this stub, and opacity is
        /// always 1; GdPicture applies them to the text box it creates.
        /// </summary>
        public GdPictureStatus AddTextAnnotationInteractive(string text, Color foreColor, string fontName, FontStyle style, float fontSize, bool border, Color borderColor, Color backColor, float borderWidth, int alignment)
        {
            var a = Pend(new AnnotationText(), Annotation.GdPictureAnnotationType.AnnotationTypeText, borderColor, border ? borderWidth : 0, 1);
            a.text = text; a.ForeColor = foreColor; a.FontName = fontName; a.FontStyle = style; a.FontSize = fontSize; return stat;
        }
        // Draws the page's annotations into the document (image pixels, or the PDF page, which is flattened so that
        // what a box covers is gone) and optionally removes them.
        public GdPictureStatus BurnAnnotationsToPage(bool removeAnnots)
        {
            var s = Shown; if (page == null) return stat = GdPictureStatus.GenericError;
            if (Pdf != null)
            {
                if (s.Count > 0) Pdf.Flatten(CurrentPage, (g, dpi) => { foreach (var a in s) a.Draw(g, dpi, dpi); });
                Pdf.SelectPage(CurrentPage);
            }
            else if (Img.Get(imageId) is GdImage gi) using (var g = Graphics.FromImage(gi.Bmp)) foreach (var a in s) a.Draw(g, gi.Bmp.HorizontalResolution, gi.Bmp.VerticalResolution);
            if (removeAnnots) foreach (var a in s) annots.Remove(a);
            Reload(); return stat = GdPictureStatus.OK;
        }

        // ---- painting and mouse ----
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (page == null) return;
            var o = Origin(); var g = e.Graphics; var s = Scaled;
            if (viewRotation != RotateFlipType.RotateNoneFlipNone) using (var r = new Bitmap(page)) { r.RotateFlip(viewRotation); g.DrawImage(r, o.X, o.Y, (int)(r.Width * zoom), (int)(r.Height * zoom)); }
            else g.DrawImage(page, o.X, o.Y, s.Width, s.Height);
            g.TranslateTransform(o.X, o.Y);
            float sx = (float)(DpiX * zoom), sy = (float)(DpiY * zoom);
            foreach (var r in regions)
            {
                var rr = new RectangleF(r.R.X * sx, r.R.Y * sy, r.R.Width * sx, r.R.Height * sy);
                using (var b = new SolidBrush(Color.FromArgb(70, r.Color))) g.FillRectangle(b, rr);
                using (var p = new Pen(r.Selected ? r.SelColor : r.Border, r.BorderWidth)) g.DrawRectangle(p, rr.X, rr.Y, rr.Width, rr.Height);
            }
            if (RenderGdPictureAnnots) { var sh = Shown; for (int i = 0; i < sh.Count; i++) { sh[i].Draw(g, sx, sy); if (i == selectedAnnot) using (var p = new Pen(AnnotationSelectionLineColor) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dash }) g.DrawRectangle(p, sh[i].Left * sx, sh[i].Top * sy, sh[i].Width * sx, sh[i].Height * sy); } }
            if (rect != null) using (var p = new Pen(RectBorderColor, RectBorderSize)) { var r = rect.Value; g.DrawRectangle(p, (float)(r.X * zoom), (float)(r.Y * zoom), (float)(r.Width * zoom), (float)(r.Height * zoom)); }
        }
        static RectangleF Norm(PointF a, PointF b) => RectangleF.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y));
        RectangleF InchesOf(Annotation a) => new RectangleF(a.Left, a.Top, a.Width, a.Height);

        protected override void OnMouseDown(MouseEventArgs e)
        {
            Focus(); down = e.Location; dragging = page != null && !LockViewer && e.Button == MouseButtons.Left; dragRegion = null; dragAnnot = null; resizing = false;
            if (dragging && pending == null)
            {
                var d = ToDoc(e.Location); var inch = new PointF(d.X / DpiX, d.Y / DpiY); float tol = (float)(6 / zoom / DpiX);
                bool Corner(RectangleF r) => Math.Abs(inch.X - r.Right) < tol && Math.Abs(inch.Y - r.Bottom) < tol;
                var sh = Shown; int ai = sh.FindLastIndex(a => { var r = InchesOf(a); r.Inflate(tol, tol); return r.Contains(inch); });
                if (ai >= 0) { dragAnnot = sh[ai]; dragStart = InchesOf(dragAnnot); resizing = Corner(dragStart); selectedAnnot = ai; Invalidate(); AnnotationSelected?.Invoke(ai); }
                else
                {
                    var reg = regions.LastOrDefault(r => { var rr = r.R; rr.Inflate(tol, tol); return rr.Contains(inch); });
                    if (reg != null)
                    {
                        foreach (var r in regions) r.Selected = r == reg;
                        if (RegionsAreEditable && reg.Editable) { dragRegion = reg; dragStart = reg.R; resizing = Corner(reg.R); }
                        Invalidate(); RegionSelectedByUser?.Invoke(reg.Id);
                    }
                    else if (selectedAnnot >= 0) { selectedAnnot = -1; Invalidate(); }
                }
            }
            base.OnMouseDown(e);
        }
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (dragging)
            {
                var a = ToDoc(down); var b = ToDoc(e.Location);
                float dx = (b.X - a.X) / DpiX, dy = (b.Y - a.Y) / DpiY;
                if (pending != null) { var r = Norm(a, b); pending.Left = r.X / DpiX; pending.Top = r.Y / DpiY; pending.Width = r.Width / DpiX; pending.Height = r.Height / DpiY; if (pending is AnnotationFreeHand) pending.points.Add(new PointF(b.X / DpiX, b.Y / DpiY)); }
                else if (dragAnnot != null) { if (resizing) { dragAnnot.Width = Math.Max(0.05f, dragStart.Width + dx); dragAnnot.Height = Math.Max(0.05f, dragStart.Height + dy); } else { dragAnnot.Left = dragStart.X + dx; dragAnnot.Top = dragStart.Y + dy; } }
                else if (dragRegion != null) dragRegion.R = resizing ? new RectangleF(dragStart.X, dragStart.Y, Math.Max(0.05f, dragStart.Width + dx), Math.Max(0.05f, dragStart.Height + dy)) : new RectangleF(dragStart.X + dx, dragStart.Y + dy, dragStart.Width, dragStart.Height);
                else if ((int)MouseMode == 2) { AutoScrollPosition = new Point(-AutoScrollPosition.X - (e.X - down.X), -AutoScrollPosition.Y - (e.Y - down.Y)); down = e.Location; ScrollViewer?.Invoke(); }
                else if ((int)MouseMode == 1 || (int)MouseMode == 3) { var r = Norm(a, b); rect = Rectangle.Round(RectangleF.Intersect(r, new RectangleF(0, 0, PageWidth, PageHeight))); }
                Invalidate();
            }
            base.OnMouseMove(e);
        }
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (dragging)
            {
                dragging = false; bool moved = Math.Abs(e.X - down.X) + Math.Abs(e.Y - down.Y) > 2;
                if (pending != null && moved)
                {
                    var a = pending; pending = null; a.page = CurrentPage; Cursor = Cursors.Default;
                    if (a is AnnotationEmbeddedImage && a.image != null) a.Height = a.Width * a.image.Height / Math.Max(1, a.image.Width);
                    annots.Add(a); selectedAnnot = Shown.IndexOf(a); Invalidate(); AnnotationAddedByUser?.Invoke(selectedAnnot);
                }
                else if (dragAnnot != null && moved) { int i = Shown.IndexOf(dragAnnot); if (resizing) AnnotationResized?.Invoke(i); else AnnotationMoved?.Invoke(i); }
                else if (dragRegion != null && moved) { if (resizing) RegionResizedByUser?.Invoke(dragRegion.Id); else RegionMovedByUser?.Invoke(dragRegion.Id); }
                else if ((int)MouseMode == 3 && rect != null && moved) { var r = rect.Value; rect = null; ZoomArea(r.X, r.Y, r.Width, r.Height); }
                else if (!moved && ((int)MouseMode == 1 || (int)MouseMode == 3) && dragRegion == null && dragAnnot == null) { rect = null; Invalidate(); }
            }
            base.OnMouseUp(e);
        }
    }
}
