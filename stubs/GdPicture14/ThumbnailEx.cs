// Stand-in for GdPicture14.ThumbnailEx: a WinForms panel of page thumbnails (PDF pages rendered by pdftoppm,
// or images) with text, tag, background colour and selection per item; click, double click, selection
// and drag-to-move raise the events the program handles. Item indexes start at 0.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace GdPicture14
{
    public class ThumbnailEx : Panel
    {
        class Item { public Bitmap Image; public string Text = "", Tag = ""; public bool Selected; public Color Back = Color.Empty; }
        readonly List<Item> items = new List<Item>();
        int dragFrom = -1;

        public event Action<int, MouseButton> ItemClicked;
        public event Action<int> ItemDoubleClicked;
        public event Action<int, int> ItemMoved;
        public event Action<int, bool> ItemSelectionChanged;

        public ThumbnailEx() { DoubleBuffered = true; AutoScroll = true; }
        public bool MultiSelect { get; set; }
        public Color ThumbnailBackColor { get; set; } = Color.White;
        Size size = new Size(120, 160);
        public Size ThumbnailSize { get => size; set { size = value; Relayout(); } }
        public int ItemCount => items.Count;

        static Bitmap Thumb(Bitmap b, Size s)
        {
            double k = Math.Min((double)s.Width / b.Width, (double)s.Height / b.Height);
            return new Bitmap(b, Math.Max(1, (int)(b.Width * k)), Math.Max(1, (int)(b.Height * k)));
        }
        public GdPictureStatus AddItemFromGdPictureImage(int imageId)
        {
            var b = Img.Bmp(imageId); if (b == null) return GdPictureStatus.GenericError;
            items.Add(new Item { Image = Thumb(b, size), Text = (items.Count + 1).ToString() }); Relayout(); return GdPictureStatus.OK;
        }
        public GdPictureStatus LoadFromGdPicturePDF(GdPicturePDF pdf)
        {
            if (pdf?.doc == null) return GdPictureStatus.GenericError;
            ClearAllItems();
            if (pdf.GetPageCount() == 0) return GdPictureStatus.OK;
            foreach (var b in Tools.RenderPdf(pdf.SnapshotFile(), 0, 36)) using (b) items.Add(new Item { Image = Thumb(b, size), Text = (items.Count + 1).ToString() });
            Relayout(); return GdPictureStatus.OK;
        }
        public void ClearAllItems() { foreach (var i in items) i.Image?.Dispose(); items.Clear(); Relayout(); }
        Item At(int i) => i >= 0 && i < items.Count ? items[i] : null;
        public bool RemoveItem(int i) { var it = At(i); if (it == null) return false; items.Remove(it); it.Image?.Dispose(); Relayout(); return true; }
        public string GetItemTag(int i) => At(i)?.Tag ?? "";
        public void SetItemTag(int i, string tag) { var it = At(i); if (it != null) it.Tag = tag ?? ""; }
        public void SetItemText(int i, string text) { var it = At(i); if (it != null) { it.Text = text ?? ""; Invalidate(); } }
        public void SetItemBackgroundColor(int i, Color c) { var it = At(i); if (it != null) { it.Back = c; Invalidate(); } }
        public bool GetItemSelectState(int i) => At(i)?.Selected ?? false;
        public void SetItemSelectState(int i, bool selected)
        {
            var it = At(i); if (it == null || it.Selected == selected) return;
            it.Selected = selected; Invalidate(); ItemSelectionChanged?.Invoke(i, selected);
        }
        // Selects one item (the others are unselected) and scrolls it into view.
        public void SelectItem(int i)
        {
            if (At(i) == null) return;
            for (int k = 0; k < items.Count; k++) if (k != i) SetItemSelectState(k, false);
            SetItemSelectState(i, true); var r = Cell(i); AutoScrollPosition = new Point(0, Math.Max(0, r.Y - AutoScrollPosition.Y - 4));
        }

        // ---- layout: items in rows that fill the width ----
        int Cols => Math.Max(1, (ClientSize.Width - 4) / (size.Width + 12));
        Rectangle Cell(int i) => new Rectangle(4 + (i % Cols) * (size.Width + 12) + AutoScrollPosition.X, 4 + (i / Cols) * (size.Height + 30) + AutoScrollPosition.Y, size.Width + 8, size.Height + 26);
        void Relayout() { AutoScrollMinSize = new Size(0, 8 + (items.Count + Cols - 1) / Cols * (size.Height + 30)); Invalidate(); }
        int HitTest(Point p) { for (int i = 0; i < items.Count; i++) if (Cell(i).Contains(p)) return i; return -1; }
        protected override void OnResize(EventArgs e) { base.OnResize(e); Relayout(); }
        protected override void OnScroll(ScrollEventArgs se) { base.OnScroll(se); Invalidate(); }
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            for (int i = 0; i < items.Count; i++)
            {
                var r = Cell(i); if (!r.IntersectsWith(e.ClipRectangle)) continue; var it = items[i];
                using (var b = new SolidBrush(it.Selected ? SystemColors.Highlight : it.Back != Color.Empty ? it.Back : ThumbnailBackColor)) e.Graphics.FillRectangle(b, r);
                if (it.Image != null) e.Graphics.DrawImage(it.Image, r.X + 4 + (size.Width - it.Image.Width) / 2, r.Y + 4 + (size.Height - it.Image.Height) / 2);
                TextRenderer.DrawText(e.Graphics, it.Text, Font, new Rectangle(r.X, r.Bottom - 20, r.Width, 18), ForeColor);
            }
        }
        protected override void OnMouseDown(MouseEventArgs e)
        {
            Focus(); int i = HitTest(e.Location); dragFrom = e.Button == MouseButtons.Left ? i : -1;
            if (i >= 0)
            {
                if (MultiSelect && (ModifierKeys & Keys.Control) != 0) SetItemSelectState(i, !GetItemSelectState(i)); else SelectItem(i);
                ItemClicked?.Invoke(i, (MouseButton)(e.Button == MouseButtons.Right ? 2 : 1));
            }
            base.OnMouseDown(e);
        }
        protected override void OnMouseUp(MouseEventArgs e)
        {
            int to = HitTest(e.Location);
            if (dragFrom >= 0 && to >= 0 && to != dragFrom)
            {
                var it = items[dragFrom]; items.RemoveAt(dragFrom); items.Insert(to, it); Invalidate(); ItemMoved?.Invoke(dragFrom, to);
            }
            dragFrom = -1; base.OnMouseUp(e);
        }
        protected override void OnMouseDoubleClick(MouseEventArgs e) { int i = HitTest(e.Location); if (i >= 0) ItemDoubleClicked?.Invoke(i); base.OnMouseDoubleClick(e); }
    }
}
