// Stand-in for the Nicomsoft OCR engine's COM class NSOCRLib.NSOCR (the methods the program calls). Objects are
// integer handles as in the engine. Ocr_ProcessPages runs Debian's `tesseract` over the pages of the loaded image:
// with no blocks on the image it keeps the recognised text and a searchable PDF in the saver object, which
// Svr_SaveToFile writes (format 1: the PDF, with the document info through PDFsharp; any other format: the text);
// with blocks (Img_AddBlock) it reads each block's region and keeps its lines and words (from tesseract's TSV
// output) for the Blk_ members. Options come from the options file (Cfg_LoadOptions, "Section/Name=value" lines)
// and Cfg_SetOption; of them Main/EnabledChars (the characters tesseract may return) and Zoning/OneColumn (page
// read as one column) are used. Calls return 0 on success and an error code above 0x70000000 otherwise.
// Engine_SetLicenseKey only stores the key.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace NSOCRLib
{
    public class NSOCR
    {
        const int ErrorConfigNotFound = 0x70000001, ErrorInvalidObject = 0x70000002, ErrorFile = 0x70000003, ErrorOcr = 0x70000004;

        class Img { public int Cfg; public string File; public int Pages; public readonly List<int> Blocks = new List<int>(); }
        class Blk { public int Img; public Rectangle Rect; public List<List<KeyValuePair<string, int>>> Lines = new List<List<KeyValuePair<string, int>>>(); }
        class Svr { public int Format; public string Pdf, Text; public Dictionary<int, string> Info = new Dictionary<int, string>(); }

        readonly Dictionary<int, Dictionary<string, string>> cfgs = new Dictionary<int, Dictionary<string, string>>();
        readonly Dictionary<int, int> ocrs = new Dictionary<int, int>();
        readonly Dictionary<int, Img> imgs = new Dictionary<int, Img>();
        readonly Dictionary<int, Blk> blks = new Dictionary<int, Blk>();
        readonly Dictionary<int, Svr> svrs = new Dictionary<int, Svr>();
        int next;
        string licenseKey;

        public int Engine_SetLicenseKey(string licenseKey) { this.licenseKey = licenseKey; return 0; }

        public int Engine_Initialize() => 0;

        /// <summary>Releases every object of the engine (saver PDFs included).</summary>
        public int Engine_Uninitialize()
        {
            foreach (var svr in svrs.Keys.ToList()) Svr_Destroy(svr);
            cfgs.Clear(); ocrs.Clear(); imgs.Clear(); blks.Clear();
            return 0;
        }

        public int Cfg_Create(ref int cfgObj) { cfgObj = ++next; cfgs[cfgObj] = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase); return 0; }

        public int Cfg_Destroy(int cfgObj) => cfgs.Remove(cfgObj) ? 0 : ErrorInvalidObject;

        /// <summary>Takes the options file ("Section/Name=value" lines), relative paths from the program folder.</summary>
        public int Cfg_LoadOptions(int cfgObj, string fileName)
        {
            if (!cfgs.TryGetValue(cfgObj, out var cfg)) return ErrorInvalidObject;
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName ?? "");
            if (!File.Exists(path)) return ErrorConfigNotFound;
            cfg.Clear();
            foreach (var line in File.ReadAllLines(path))
                if (line.IndexOf('=') > 0 && !line.StartsWith("#")) cfg[line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1);
            return 0;
        }

        /// <summary>Sets one option (blockType 0: the options of the whole config).</summary>
        public int Cfg_SetOption(int cfgObj, int blockType, string optionPath, string optionValue)
        {
            if (!cfgs.TryGetValue(cfgObj, out var cfg)) return ErrorInvalidObject;
            cfg[optionPath] = optionValue ?? "";
            return 0;
        }

        public int Ocr_Create(int cfgObj, ref int ocrObj)
        {
            if (!cfgs.ContainsKey(cfgObj)) return ErrorInvalidObject;
            ocrObj = ++next;
            ocrs[ocrObj] = cfgObj;
            return 0;
        }

        public int Ocr_Destroy(int ocrObj) => ocrs.Remove(ocrObj) ? 0 : ErrorInvalidObject;

        public int Img_Create(int ocrObj, ref int imgObj)
        {
            if (!ocrs.TryGetValue(ocrObj, out var cfg)) return ErrorInvalidObject;
            imgObj = ++next;
            imgs[imgObj] = new Img { Cfg = cfg };
            return 0;
        }

        public int Img_Destroy(int imgObj)
        {
            if (Img_DeleteAllBlocks(imgObj) != 0) return ErrorInvalidObject;
            imgs.Remove(imgObj);
            return 0;
        }

        public int Img_LoadFile(int imgObj, string fileName)
        {
            if (!imgs.TryGetValue(imgObj, out var img)) return ErrorInvalidObject;
            try
            {
                using (var image = Image.FromFile(fileName)) img.Pages = image.GetFrameCount(FrameDimension.Page);
                img.File = fileName;
                return 0;
            }
            catch (Exception) { img.File = null; return ErrorFile; }
        }

        public int Img_GetPageCount(int imgObj) => imgs.TryGetValue(imgObj, out var img) && img.File != null ? img.Pages : 0;

        /// <summary>Adds a block (a region in pixels of the page) that Ocr_ProcessPages reads; blkObj gets its handle.</summary>
        public int Img_AddBlock(int imgObj, int x, int y, int width, int height, ref int blkObj)
        {
            if (!imgs.TryGetValue(imgObj, out var img) || width <= 0 || height <= 0) return ErrorInvalidObject;
            blkObj = ++next;
            blks[blkObj] = new Blk { Img = imgObj, Rect = new Rectangle(x, y, width, height) };
            img.Blocks.Add(blkObj);
            return 0;
        }

        public int Img_DeleteAllBlocks(int imgObj)
        {
            if (!imgs.TryGetValue(imgObj, out var img)) return ErrorInvalidObject;
            foreach (var blk in img.Blocks) blks.Remove(blk);
            img.Blocks.Clear();
            return 0;
        }

        public int Img_Unload(int imgObj)
        {
            if (!imgs.TryGetValue(imgObj, out var img)) return ErrorInvalidObject;
            img.File = null;
            img.Pages = 0;
            return 0;
        }

        List<KeyValuePair<string, int>> Line(int blkObj, int lineIndex) =>
            blks.TryGetValue(blkObj, out var blk) && lineIndex >= 0 && lineIndex < blk.Lines.Count ? blk.Lines[lineIndex] : null;

        public int Blk_GetLineCnt(int blkObj) => blks.TryGetValue(blkObj, out var blk) ? blk.Lines.Count : 0;

        public int Blk_GetLineText(int blkObj, int lineIndex, ref string text)
        {
            var line = Line(blkObj, lineIndex);
            text = line == null ? "" : string.Join(" ", line.Select(w => w.Key));
            return line == null ? ErrorInvalidObject : 0;
        }

        public int Blk_GetWordCnt(int blkObj, int lineIndex) => Line(blkObj, lineIndex)?.Count ?? 0;

        public int Blk_GetWordText(int blkObj, int lineIndex, int wordIndex, ref string text)
        {
            var line = Line(blkObj, lineIndex);
            bool ok = line != null && wordIndex >= 0 && wordIndex < line.Count;
            text = ok ? line[wordIndex].Key : "";
            return ok ? 0 : ErrorInvalidObject;
        }

        /// <summary>The word's recognition confidence, 0 to 100.</summary>
        public int Blk_GetWordQual(int blkObj, int lineIndex, int wordIndex)
        {
            var line = Line(blkObj, lineIndex);
            return line != null && wordIndex >= 0 && wordIndex < line.Count ? line[wordIndex].Value : 0;
        }

        public int Svr_Create(int cfgObj, int format, ref int svrObj)
        {
            if (!cfgs.ContainsKey(cfgObj)) return ErrorInvalidObject;
            svrObj = ++next;
            svrs[svrObj] = new Svr { Format = format };
            return 0;
        }

        public int Svr_Destroy(int svrObj)
        {
            if (!svrs.TryGetValue(svrObj, out var svr)) return ErrorInvalidObject;
            if (svr.Pdf != null) File.Delete(svr.Pdf);
            svrs.Remove(svrObj);
            return 0;
        }

        public int Svr_SetDocumentInfo(int svrObj, int infoId, string value)
        {
            if (!svrs.TryGetValue(svrObj, out var svr)) return ErrorInvalidObject;
            svr.Info[infoId] = value;
            return 0;
        }

        /// <summary>Runs tesseract on one image file with the config's options; psm 6 (one block of text) for blocks.</summary>
        void Tesseract(Img img, string input, string outBase, int dpi, bool block, string outputs)
        {
            var cfg = cfgs.TryGetValue(img.Cfg, out var c) ? c : new Dictionary<string, string>();
            string psm = block ? "6" : cfg.TryGetValue("Zoning/OneColumn", out var one) && one.Trim() == "1" ? "4" : "3";
            string args = $"\"{input}\" \"{outBase}\" --dpi {(dpi > 1 ? dpi : 300)} -l eng --psm {psm}";
            if (cfg.TryGetValue("Main/EnabledChars", out var chars) && chars != "")
            {
                // A space goes in too (inside the value, as the file's values are trimmed) so that words stay apart.
                File.WriteAllText(outBase + ".cfg", "tessedit_char_whitelist " + chars.Insert(1, " ") + "\n");
                args += $" \"{outBase}.cfg\"";
            }
            var psi = new ProcessStartInfo("tesseract", args + " " + outputs) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            using (var p = Process.Start(psi)) { p.StandardOutput.ReadToEnd(); p.StandardError.ReadToEnd(); p.WaitForExit(); }
        }

        /// <summary>The words of tesseract's TSV output (level 5 rows) grouped by line, with their confidence.</summary>
        static List<List<KeyValuePair<string, int>>> TsvLines(string tsv)
        {
            var lines = new List<List<KeyValuePair<string, int>>>();
            string key = null;
            foreach (var row in File.ReadAllLines(tsv).Skip(1).Select(r => r.Split('\t')))
            {
                if (row.Length < 12 || row[0] != "5" || row[11].Trim() == "") continue;
                string k = row[2] + "." + row[3] + "." + row[4];
                if (k != key) { lines.Add(new List<KeyValuePair<string, int>>()); key = k; }
                float.TryParse(row[10], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var conf);
                lines.Last().Add(new KeyValuePair<string, int>(row[11], (int)Math.Round(Math.Max(0, conf))));
            }
            return lines;
        }

        /// <summary>
        /// OCR of pages pageStart (from 0) on, pageCount of them (-1: to the end). With no blocks the pages' text and
        /// searchable PDF go to the saver; with blocks each block's region of those pages is read into the block.
        /// </summary>
        public int Ocr_ProcessPages(int imgObj, int svrObj, int pageStart, int pageCount, int getPageText, int flags)
        {
            if (!imgs.TryGetValue(imgObj, out var img) || img.File == null || !svrs.TryGetValue(svrObj, out var svr)) return ErrorInvalidObject;
            int last = pageCount < 0 ? img.Pages : Math.Min(img.Pages, pageStart + pageCount);
            if (pageStart < 0 || pageStart >= last) return ErrorInvalidObject;
            string dir = Path.Combine(Path.GetTempPath(), "nsocr" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                var pages = new List<string>();
                float dpi;
                foreach (var b in img.Blocks) blks[b].Lines.Clear();
                using (var image = Image.FromFile(img.File))
                {
                    dpi = image.HorizontalResolution;
                    for (int p = pageStart; p < last; p++)
                    {
                        image.SelectActiveFrame(FrameDimension.Page, p);
                        using (var page = new Bitmap(image))
                        {
                            page.SetResolution(image.HorizontalResolution, image.VerticalResolution);
                            if (img.Blocks.Count == 0) { pages.Add(Path.Combine(dir, p + ".png")); page.Save(pages.Last(), ImageFormat.Png); continue; }
                            foreach (var b in img.Blocks)
                            {
                                var rect = Rectangle.Intersect(blks[b].Rect, new Rectangle(0, 0, page.Width, page.Height));
                                if (rect.Width <= 0 || rect.Height <= 0) continue;
                                string outBase = Path.Combine(dir, p + "b" + b);
                                using (var clip = page.Clone(rect, page.PixelFormat)) clip.Save(outBase + ".png", ImageFormat.Png);
                                Tesseract(img, outBase + ".png", outBase, (int)dpi, true, "tsv");
                                if (!File.Exists(outBase + ".tsv")) return ErrorOcr;
                                blks[b].Lines.AddRange(TsvLines(outBase + ".tsv"));
                            }
                        }
                    }
                }
                if (svr.Pdf != null) File.Delete(svr.Pdf);
                svr.Pdf = null;
                if (img.Blocks.Count > 0)
                {
                    svr.Text = string.Join(Environment.NewLine, img.Blocks.SelectMany(b => blks[b].Lines).Select(l => string.Join(" ", l.Select(w => w.Key))));
                    return 0;
                }
                File.WriteAllLines(Path.Combine(dir, "pages.txt"), pages);
                Tesseract(img, Path.Combine(dir, "pages.txt"), Path.Combine(dir, "out"), (int)dpi, false, "txt pdf");
                if (!File.Exists(Path.Combine(dir, "out.pdf"))) return ErrorOcr;
                svr.Pdf = Path.GetTempFileName();
                File.Copy(Path.Combine(dir, "out.pdf"), svr.Pdf, true);
                svr.Text = File.ReadAllText(Path.Combine(dir, "out.txt"));
                return 0;
            }
            catch (Exception) { return ErrorOcr; }
            finally { Directory.Delete(dir, true); }
        }

        /// <summary>
        /// Writes the result: the searchable PDF for format 1 (with the document info set: 2 subject, 3 author,
        /// 4 title), the text for any other format.
        /// </summary>
        public int Svr_SaveToFile(int svrObj, string fileName)
        {
            if (!svrs.TryGetValue(svrObj, out var svr) || (svr.Format == 1 ? svr.Pdf : svr.Text) == null) return ErrorInvalidObject;
            try
            {
                if (svr.Format == 1)
                    using (var pdf = PdfSharp.Pdf.IO.PdfReader.Open(svr.Pdf, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify))
                    {
                        if (svr.Info.TryGetValue(2, out var subject)) pdf.Info.Subject = subject;
                        if (svr.Info.TryGetValue(3, out var author)) pdf.Info.Author = author;
                        if (svr.Info.TryGetValue(4, out var title)) pdf.Info.Title = title;
                        pdf.Save(fileName);
                    }
                else File.WriteAllText(fileName, svr.Text);
                return 0;
            }
            catch (Exception) { return ErrorFile; }
        }
    }
}
