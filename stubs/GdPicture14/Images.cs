// Stand-in for GdPicture14: the table of images behind the integer image ids, and the pixel work
// (binarisation, despeckle, morphology, deskew, crops, TIFF writing) done with System.Drawing.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace GdPicture14
{
    internal class GdImage
    {
        public List<Bitmap> Pages = new List<Bitmap>();
        public int Current;
        public string TiffPath;          // open multipage file (TiffSaveAsMultiPageFile ... TiffCloseMultiPageFile)
        public List<Bitmap> TiffPages;
        public Bitmap Bmp { get => Pages[Current]; set { Pages[Current] = value; } }
    }

    internal static class Img
    {
        static readonly Dictionary<int, GdImage> table = new Dictionary<int, GdImage>();
        static int next = 1;

        public static int Add(Bitmap b, int depth = 0) => Add(new List<Bitmap> { Tag(b, depth) });
        public static int Add(List<Bitmap> pages)
        {
            lock (table) { var g = new GdImage(); g.Pages.AddRange(pages); table[next] = g; return next++; }
        }
        public static GdImage Get(int id) { lock (table) return table.TryGetValue(id, out var g) ? g : null; }
        public static Bitmap Bmp(int id) => Get(id)?.Bmp;
        public static bool Release(int id)
        {
            GdImage g; lock (table) { if (!table.TryGetValue(id, out g)) return false; table.Remove(id); }
            foreach (var b in g.Pages) b.Dispose();
            return true;
        }
        public static void ReleaseAll() { List<int> ids; lock (table) ids = table.Keys.ToList(); foreach (var id in ids) Release(id); }

        public static int Depth(Bitmap b) => b.Tag is int d && d > 0 ? d : 32;
        public static Bitmap Tag(Bitmap b, int depth) { b.Tag = depth > 0 ? depth : (b.Tag is int d ? d : 24); return b; }

        // A 32 bpp copy that keeps resolution and the logical bit depth.
        public static Bitmap Copy(Image src, int depth)
        {
            var b = new Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb);
            b.SetResolution(src.HorizontalResolution > 1 ? src.HorizontalResolution : 96, src.VerticalResolution > 1 ? src.VerticalResolution : 96);
            using (var g = Graphics.FromImage(b)) { g.Clear(Color.White); g.DrawImage(src, 0, 0, src.Width, src.Height); }
            return Tag(b, depth);
        }

        public static List<Bitmap> Load(string path)
        {
            var list = new List<Bitmap>();
            if (Path.GetExtension(path).ToLowerInvariant() == ".pdf") { foreach (var f in Tools.RenderPdf(path, 0, 200)) list.Add(f); return list; }
            using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var im = Image.FromStream(fs))
            {
                int n = 1; try { n = im.GetFrameCount(FrameDimension.Page); } catch { }
                var depths = FileDepths(path);
                for (int i = 0; i < n; i++) { if (n > 1) im.SelectActiveFrame(FrameDimension.Page, i); list.Add(Copy(im, i < depths.Count ? depths[i] : Image.GetPixelFormatSize(im.PixelFormat))); }
            }
            return list;
        }

        // Bits per pixel of each page read from TIFF and PNG headers (libgdiplus reports every image as 32 bpp).
        static List<int> FileDepths(string path)
        {
            var r = new List<int>();
            try
            {
                var d = File.ReadAllBytes(path);
                if (d.Length > 26 && d[0] == 0x89 && d[1] == (byte)'P') { int bits = d[24], ct = d[25]; r.Add(ct == 2 ? bits * 3 : ct == 6 ? bits * 4 : ct == 4 ? bits * 2 : ct == 3 ? Math.Max(8, bits) : bits); }
                else if (d.Length > 8 && (d[0] == 'I' || d[0] == 'M'))
                {
                    bool le = d[0] == 'I'; Func<int, int, int> U = (o, n) => { int v = 0; for (int k = 0; k < n; k++) v |= d[o + k] << (8 * (le ? k : n - 1 - k)); return v; };
                    for (int ifd = U(4, 4); ifd > 0 && ifd + 2 < d.Length && r.Count < 10000; ifd = U(ifd + 2 + U(ifd, 2) * 12, 4))
                    {
                        int bits = 1, spp = 1;
                        for (int e = 0, cnt = U(ifd, 2); e < cnt; e++)
                        {
                            int o = ifd + 2 + e * 12, tag = U(o, 2), type = U(o + 2, 2), count = U(o + 4, 4);
                            int val = type == 3 ? (count <= 2 ? U(o + 8, 2) : U(U(o + 8, 4), 2)) : U(o + 8, 4);
                            if (tag == 258) bits = val; else if (tag == 277) spp = val;
                        }
                        r.Add(bits * spp);
                    }
                }
            }
            catch { }
            return r;
        }

        public static Bitmap Resized(Bitmap b, int w, int h)
        {
            var r = new Bitmap(Math.Max(1, w), Math.Max(1, h), PixelFormat.Format32bppArgb);
            r.SetResolution(b.HorizontalResolution, b.VerticalResolution);
            using (var g = Graphics.FromImage(r)) { g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic; g.DrawImage(b, 0, 0, r.Width, r.Height); }
            return Tag(r, Depth(b));
        }

        public static Bitmap Crop(Bitmap b, Rectangle r)
        {
            r.Intersect(new Rectangle(0, 0, b.Width, b.Height));
            if (r.Width <= 0 || r.Height <= 0) return null;
            var c = new Bitmap(r.Width, r.Height, PixelFormat.Format32bppArgb);
            c.SetResolution(b.HorizontalResolution, b.VerticalResolution);
            using (var g = Graphics.FromImage(c)) g.DrawImage(b, new Rectangle(0, 0, r.Width, r.Height), r, GraphicsUnit.Pixel);
            return Tag(c, Depth(b));
        }

        // ---- pixels as int[] (ARGB) ----
        public static int[] Pixels(Bitmap b)
        {
            var d = b.LockBits(new Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
            var p = new int[b.Width * b.Height];
            for (int y = 0; y < b.Height; y++) System.Runtime.InteropServices.Marshal.Copy(d.Scan0 + y * d.Stride, p, y * b.Width, b.Width);
            b.UnlockBits(d); return p;
        }
        public static void Store(Bitmap b, int[] p)
        {
            var d = b.LockBits(new Rectangle(0, 0, b.Width, b.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
            for (int y = 0; y < b.Height; y++) System.Runtime.InteropServices.Marshal.Copy(p, y * b.Width, d.Scan0 + y * d.Stride, b.Width);
            b.UnlockBits(d);
        }
        public static byte[] Gray(Bitmap b)
        {
            var p = Pixels(b); var g = new byte[p.Length];
            for (int i = 0; i < p.Length; i++) { int c = p[i]; g[i] = (byte)((((c >> 16) & 255) * 299 + ((c >> 8) & 255) * 587 + (c & 255) * 114) / 1000); }
            return g;
        }
        public static void StoreGray(Bitmap b, byte[] g, int depth)
        {
            var p = new int[g.Length];
            for (int i = 0; i < g.Length; i++) p[i] = unchecked((int)0xFF000000) | (g[i] << 16) | (g[i] << 8) | g[i];
            Store(b, p); Tag(b, depth);
        }
        // Black (true) / white mask of a bitonal image.
        public static bool[] Black(Bitmap b) => Gray(b).Select(v => v < 128).ToArray();
        public static void StoreBlack(Bitmap b, bool[] m) => StoreGray(b, m.Select(x => x ? (byte)0 : (byte)255).ToArray(), 1);

        public static void Threshold(Bitmap b, Func<byte[], int, int, bool[]> f) { var g = Gray(b); StoreBlack(b, f(g, b.Width, b.Height)); }

        public static int Otsu(byte[] g)
        {
            var h = new long[256]; foreach (var v in g) h[v]++;
            long total = g.Length, sum = 0; for (int i = 0; i < 256; i++) sum += i * h[i];
            long sumB = 0, wB = 0; double best = -1; int t = 128;
            for (int i = 0; i < 256; i++)
            {
                wB += h[i]; if (wB == 0) continue; long wF = total - wB; if (wF == 0) break;
                sumB += i * h[i]; double mB = (double)sumB / wB, mF = (double)(sum - sumB) / wF, v = (double)wB * wF * (mB - mF) * (mB - mF);
                if (v > best) { best = v; t = i; }
            }
            return t;
        }

        // Local thresholds from integral images: Bradley (mean) and Sauvola (mean and deviation).
        public static bool[] Local(byte[] g, int w, int h, int win, Func<double, double, int, bool> black)
        {
            var s = new double[(w + 1) * (h + 1)]; var s2 = new double[(w + 1) * (h + 1)];
            for (int y = 0; y < h; y++) { double r = 0, r2 = 0; for (int x = 0; x < w; x++) { double v = g[y * w + x]; r += v; r2 += v * v; s[(y + 1) * (w + 1) + x + 1] = s[y * (w + 1) + x + 1] + r; s2[(y + 1) * (w + 1) + x + 1] = s2[y * (w + 1) + x + 1] + r2; } }
            var m = new bool[w * h]; int hw = Math.Max(1, win / 2);
            for (int y = 0; y < h; y++) for (int x = 0; x < w; x++)
            {
                int x0 = Math.Max(0, x - hw), y0 = Math.Max(0, y - hw), x1 = Math.Min(w, x + hw + 1), y1 = Math.Min(h, y + hw + 1); double n = (x1 - x0) * (y1 - y0);
                double sum = s[y1 * (w + 1) + x1] - s[y0 * (w + 1) + x1] - s[y1 * (w + 1) + x0] + s[y0 * (w + 1) + x0];
                double sq = s2[y1 * (w + 1) + x1] - s2[y0 * (w + 1) + x1] - s2[y1 * (w + 1) + x0] + s2[y0 * (w + 1) + x0];
                double mean = sum / n, sd = Math.Sqrt(Math.Max(0, sq / n - mean * mean));
                m[y * w + x] = black(mean, sd, g[y * w + x]);
            }
            return m;
        }

        // Black connected components (8-connected) with at most maxSize pixels are whitened.
        public static void Despeckle(Bitmap b, int maxSize)
        {
            var m = Black(b); int w = b.Width, h = b.Height; var seen = new bool[m.Length]; var stack = new Stack<int>(); var comp = new List<int>();
            for (int i = 0; i < m.Length; i++)
            {
                if (!m[i] || seen[i]) continue;
                comp.Clear(); stack.Push(i); seen[i] = true;
                while (stack.Count > 0)
                {
                    int p = stack.Pop(); comp.Add(p); int px = p % w, py = p / w;
                    for (int dy = -1; dy <= 1; dy++) for (int dx = -1; dx <= 1; dx++)
                    {
                        int nx = px + dx, ny = py + dy; if (nx < 0 || ny < 0 || nx >= w || ny >= h) continue;
                        int q = ny * w + nx; if (m[q] && !seen[q]) { seen[q] = true; stack.Push(q); }
                    }
                    if (comp.Count > maxSize) break;
                }
                if (comp.Count <= maxSize && stack.Count == 0) foreach (var p in comp) m[p] = false;
                stack.Clear();
            }
            StoreBlack(b, m);
        }

        // Dilates (grow black) or erodes with a 4- or 8-neighbourhood.
        public static void Morph(Bitmap b, bool dilate, bool eight)
        {
            var m = Black(b); int w = b.Width, h = b.Height; var r = new bool[m.Length];
            for (int y = 0; y < h; y++) for (int x = 0; x < w; x++)
            {
                bool v = m[y * w + x];
                for (int dy = -1; dy <= 1; dy++) for (int dx = -1; dx <= 1; dx++)
                {
                    if (!eight && dx != 0 && dy != 0) continue;
                    int nx = x + dx, ny = y + dy; bool n = nx >= 0 && ny >= 0 && nx < w && ny < h ? m[ny * w + nx] : !dilate;
                    if (dilate) v |= n; else v &= n;
                }
                r[y * w + x] = v;
            }
            StoreBlack(b, r);
        }

        public static void Median(Bitmap b, int k)
        {
            int w = b.Width, h = b.Height, r = Math.Max(1, k); var p = Pixels(b); var o = new int[p.Length]; var ch = new List<int>[3] { new List<int>(), new List<int>(), new List<int>() };
            for (int y = 0; y < h; y++) for (int x = 0; x < w; x++)
            {
                foreach (var c in ch) c.Clear();
                for (int dy = -r; dy <= r; dy++) for (int dx = -r; dx <= r; dx++)
                {
                    int nx = Math.Min(w - 1, Math.Max(0, x + dx)), ny = Math.Min(h - 1, Math.Max(0, y + dy)); int c = p[ny * w + nx];
                    ch[0].Add((c >> 16) & 255); ch[1].Add((c >> 8) & 255); ch[2].Add(c & 255);
                }
                int[] med = ch.Select(c => { c.Sort(); return c[c.Count / 2]; }).ToArray();
                o[y * w + x] = unchecked((int)0xFF000000) | (med[0] << 16) | (med[1] << 8) | med[2];
            }
            Store(b, o);
        }

        public static Bitmap Rotated(Bitmap b, double deg)
        {
            double a = deg * Math.PI / 180, c = Math.Abs(Math.Cos(a)), s = Math.Abs(Math.Sin(a));
            int w = (int)Math.Ceiling(b.Width * c + b.Height * s), h = (int)Math.Ceiling(b.Width * s + b.Height * c);
            var r = new Bitmap(w, h, PixelFormat.Format32bppArgb); r.SetResolution(b.HorizontalResolution, b.VerticalResolution);
            using (var g = Graphics.FromImage(r)) { g.Clear(Color.White); g.TranslateTransform(w / 2f, h / 2f); g.RotateTransform((float)deg); g.DrawImage(b, -b.Width / 2f, -b.Height / 2f, b.Width, b.Height); }
            Tag(r, Depth(b));
            if (Depth(b) == 1) Threshold(r, (g, ww, hh) => g.Select(v => v < 128).ToArray());
            return r;
        }

        // Skew angle (degrees) from the variance of row profiles of black pixels, -10..10.
        public static double Skew(Bitmap b)
        {
            double sc = Math.Min(1.0, 800.0 / Math.Max(b.Width, b.Height));
            using (var small = Resized(b, (int)(b.Width * sc), (int)(b.Height * sc)))
            {
                var g = Gray(small); int w = small.Width, h = small.Height; int t = Otsu(g); var pts = new List<Point>();
                for (int y = 0; y < h; y++) for (int x = 0; x < w; x++) if (g[y * w + x] < t) pts.Add(new Point(x, y));
                if (pts.Count < 20) return 0;
                double best = 0, bestV = -1;
                for (double d = -10; d <= 10.001; d += 0.2)
                {
                    double tan = Math.Tan(d * Math.PI / 180); var rows = new int[h * 2 + w];
                    foreach (var p in pts) { int r = (int)Math.Round(p.Y - p.X * tan) + w; if (r >= 0 && r < rows.Length) rows[r]++; }
                    double v = rows.Sum(x => (double)x * x);
                    if (v > bestV) { bestV = v; best = d; }
                }
                return best;
            }
        }

        // Rectangle left after trimming edge rows/columns whose share of matching pixels is >= confidence %.
        public static Rectangle Trim(Bitmap b, Func<byte, bool> match, int confidence)
        {
            var g = Gray(b); int w = b.Width, h = b.Height; double need = Math.Max(1, Math.Min(100, confidence)) / 100.0;
            Func<int, bool> rowOk = y => { int n = 0; for (int x = 0; x < w; x++) if (match(g[y * w + x])) n++; return n >= need * w; };
            Func<int, bool> colOk = x => { int n = 0; for (int y = 0; y < h; y++) if (match(g[y * w + x])) n++; return n >= need * h; };
            int top = 0, bottom = h - 1, left = 0, right = w - 1;
            while (top < bottom && rowOk(top)) top++;
            while (bottom > top && rowOk(bottom)) bottom--;
            while (left < right && colOk(left)) left++;
            while (right > left && colOk(right)) right--;
            return Rectangle.FromLTRB(left, top, right + 1, bottom + 1);
        }

        // Long straight runs of black (lines of a grid or form) are whitened.
        public static void RemoveLines(Bitmap b, bool horiz, bool vert, int minLen)
        {
            var m = Black(b); int w = b.Width, h = b.Height; var kill = new bool[m.Length];
            if (minLen <= 0) minLen = Math.Max(50, Math.Min(w, h) / 8);
            if (horiz) for (int y = 0; y < h; y++) for (int x = 0; x < w;) { int s = x; while (x < w && m[y * w + x]) x++; if (x - s >= minLen) for (int i = s; i < x; i++) kill[y * w + i] = true; if (x == s) x++; }
            if (vert) for (int x = 0; x < w; x++) for (int y = 0; y < h;) { int s = y; while (y < h && m[y * w + x]) y++; if (y - s >= minLen) for (int i = s; i < y; i++) kill[i * w + x] = true; if (y == s) y++; }
            for (int i = 0; i < m.Length; i++) if (kill[i]) m[i] = false;
            StoreBlack(b, m);
        }

        // ---- file writing ----
        public static ImageCodecInfo Codec(string mime) => ImageCodecInfo.GetImageEncoders().First(c => c.MimeType == mime);

        public static void SaveJpeg(Bitmap b, string path, int quality)
        {
            var ep = new EncoderParameters(1); ep.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, Math.Max(1, Math.Min(100, quality)));
            using (var rgb = new Bitmap(b)) rgb.Save(path, Codec("image/jpeg"), ep);
        }

        // Baseline TIFF writer (PackBits rows; bitonal pages 1 bit, grey pages 8 bits, others RGB);
        // one IFD per page. libgdiplus cannot write multipage TIFF itself.
        static byte[] PackBits(byte[] d, int row)
        {
            var o = new MemoryStream();
            for (int r = 0; r < d.Length; r += row)
                for (int i = r, end = r + row; i < end;)
                {
                    int run = 1; while (i + run < end && run < 128 && d[i + run] == d[i]) run++;
                    if (run > 1) { o.WriteByte((byte)(257 - run)); o.WriteByte(d[i]); i += run; continue; }
                    int lit = 1; while (i + lit < end && lit < 128 && !(i + lit + 1 < end && d[i + lit] == d[i + lit + 1])) lit++;
                    o.WriteByte((byte)(lit - 1)); o.Write(d, i, lit); i += lit;
                }
            return o.ToArray();
        }

        public static void SaveTiff(IList<Bitmap> pages, string path)
        {
            using (var fs = new FileStream(path, FileMode.Create, FileAccess.Write))
            using (var w = new BinaryWriter(fs))
            {
                w.Write((byte)'I'); w.Write((byte)'I'); w.Write((short)42); long ifdPtr = 4; w.Write(0);
                foreach (var b in pages)
                {
                    int depth = Depth(b), wd = b.Width, ht = b.Height; byte[] data; short bits, spp, photo;
                    var g = Gray(b);
                    if (depth == 1)
                    {
                        int stride = (wd + 7) / 8; data = new byte[stride * ht]; bits = 1; spp = 1; photo = 0;
                        for (int y = 0; y < ht; y++) for (int x = 0; x < wd; x++) if (g[y * wd + x] < 128) data[y * stride + x / 8] |= (byte)(0x80 >> (x % 8));
                    }
                    else if (depth == 8) { data = g; bits = 8; spp = 1; photo = 1; }
                    else
                    {
                        var p = Pixels(b); data = new byte[p.Length * 3]; bits = 8; spp = 3; photo = 2;
                        for (int i = 0; i < p.Length; i++) { data[i * 3] = (byte)(p[i] >> 16); data[i * 3 + 1] = (byte)(p[i] >> 8); data[i * 3 + 2] = (byte)p[i]; }
                    }
                    data = PackBits(data, data.Length / ht);
                    long dataPos = fs.Position; w.Write(data); if (fs.Position % 2 == 1) w.Write((byte)0);
                    long bitsPos = fs.Position; if (spp == 3) { w.Write((short)8); w.Write((short)8); w.Write((short)8); }
                    long resPos = fs.Position; w.Write((int)Math.Round(b.HorizontalResolution)); w.Write(1); w.Write((int)Math.Round(b.VerticalResolution)); w.Write(1);
                    long ifd = fs.Position; fs.Position = ifdPtr; w.Write((int)ifd); fs.Position = ifd;
                    var tags = new List<(short tag, short type, int count, int val)>
                    {
                        (256, 4, 1, wd), (257, 4, 1, ht), (258, 3, spp, spp == 3 ? (int)bitsPos : bits), (259, 3, 1, 32773), (262, 3, 1, photo),
                        (273, 4, 1, (int)dataPos), (277, 3, 1, spp), (278, 4, 1, ht), (279, 4, 1, data.Length),
                        (282, 5, 1, (int)resPos), (283, 5, 1, (int)resPos + 8), (296, 3, 1, 2)
                    };
                    w.Write((short)tags.Count);
                    foreach (var t in tags) { w.Write(t.tag); w.Write(t.type); w.Write(t.count); if (t.type == 3 && t.count == 1) { w.Write((short)t.val); w.Write((short)0); } else w.Write(t.val); }
                    ifdPtr = fs.Position; w.Write(0);
                }
            }
        }
    }

    // Debian programs used by the stand-in: pdftoppm, pdfimages, pdftotext, tesseract.
    internal static class Tools
    {
        public static string Run(string exe, string args, out int code)
        {
            var psi = new ProcessStartInfo(exe, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, CreateNoWindow = true };
            psi.StandardOutputEncoding = System.Text.Encoding.UTF8;
            using (var p = Process.Start(psi))
            {
                var err = p.StandardError.ReadToEndAsync();
                string o = p.StandardOutput.ReadToEnd(); p.WaitForExit(); code = p.ExitCode; err.Wait(); return o;
            }
        }
        public static string Quote(string s) => "\"" + s.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        public static string TempDir() { var d = Path.Combine(Path.GetTempPath(), "gdpic-" + Guid.NewGuid().ToString("N")); Directory.CreateDirectory(d); return d; }

        // Pages (1-based, 0 = all) of a PDF file rendered at dpi.
        public static List<Bitmap> RenderPdf(string pdf, int page, float dpi)
        {
            var d = TempDir(); var list = new List<Bitmap>();
            try
            {
                string range = page > 0 ? $"-f {page} -l {page} " : "";
                Run("pdftoppm", $"{range}-r {dpi.ToString(System.Globalization.CultureInfo.InvariantCulture)} -png {Quote(pdf)} {Quote(Path.Combine(d, "p"))}", out _);
                foreach (var f in Directory.GetFiles(d, "p*.png").OrderBy(f => f.Length).ThenBy(f => f, StringComparer.Ordinal))
                    using (var im = Image.FromFile(f)) { var b = Img.Copy(im, 24); b.SetResolution(dpi, dpi); list.Add(b); }
            }
            finally { try { Directory.Delete(d, true); } catch { } }
            return list;
        }
    }
}
