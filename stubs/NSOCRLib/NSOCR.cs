// Stand-in for the Nicomsoft OCR engine's COM class NSOCRLib.NSOCR (the methods the program calls). Objects are
// integer handles as in the engine. Ocr_ProcessPages runs Debian's `tesseract` over the pages of the loaded image
// and keeps the recognised text and a searchable PDF in the saver object; Svr_SaveToFile writes the PDF (format 1)
// or the text (any other format). Calls return 0 on success and an error code above 0x70000000 otherwise.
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

        class Img { public string File; public int Pages; }
        class Svr { public int Format; public string Pdf, Text; public Dictionary<int, string> Info = new Dictionary<int, string>(); }

        readonly Dictionary<int, string> cfgs = new Dictionary<int, string>();
        readonly Dictionary<int, int> ocrs = new Dictionary<int, int>();
        readonly Dictionary<int, Img> imgs = new Dictionary<int, Img>();
        readonly Dictionary<int, Svr> svrs = new Dictionary<int, Svr>();
        int next;
        string licenseKey;

        public int Engine_SetLicenseKey(string licenseKey) { this.licenseKey = licenseKey; return 0; }

        public int Engine_Initialize() => 0;

        public int Cfg_Create(ref int cfgObj) { cfgObj = ++next; cfgs[cfgObj] = null; return 0; }

        /// <summary>Takes the options file, relative paths from the program folder.</summary>
        public int Cfg_LoadOptions(int cfgObj, string fileName)
        {
            if (!cfgs.ContainsKey(cfgObj)) return ErrorInvalidObject;
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName ?? "");
            if (!File.Exists(path)) return ErrorConfigNotFound;
            cfgs[cfgObj] = path;
            return 0;
        }

        public int Ocr_Create(int cfgObj, ref int ocrObj)
        {
            if (!cfgs.ContainsKey(cfgObj)) return ErrorInvalidObject;
            ocrObj = ++next;
            ocrs[ocrObj] = cfgObj;
            return 0;
        }

        public int Img_Create(int ocrObj, ref int imgObj)
        {
            if (!ocrs.ContainsKey(ocrObj)) return ErrorInvalidObject;
            imgObj = ++next;
            imgs[imgObj] = new Img();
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

        /// <summary>Drops the recognised blocks; this stand-in keeps its results in the saver, so nothing is held here.</summary>
        public int Img_DeleteAllBlocks(int imgObj) => imgs.ContainsKey(imgObj) ? 0 : ErrorInvalidObject;

        public int Img_Unload(int imgObj)
        {
            if (!imgs.TryGetValue(imgObj, out var img)) return ErrorInvalidObject;
            img.File = null;
            img.Pages = 0;
            return 0;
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

        /// <summary>OCR of pages pageStart (from 0) on, pageCount of them (-1: to the end); the result goes to the saver.</summary>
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
                using (var image = Image.FromFile(img.File))
                {
                    dpi = image.HorizontalResolution;
                    for (int p = pageStart; p < last; p++)
                    {
                        image.SelectActiveFrame(FrameDimension.Page, p);
                        using (var page = new Bitmap(image))
                        {
                            pages.Add(Path.Combine(dir, p + ".png"));
                            page.Save(pages.Last(), ImageFormat.Png);
                        }
                    }
                }
                File.WriteAllLines(Path.Combine(dir, "pages.txt"), pages);
                var psi = new ProcessStartInfo("tesseract", $"\"{dir}/pages.txt\" \"{dir}/out\" --dpi {(dpi > 1 ? (int)dpi : 300)} -l eng txt pdf")
                { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
                using (var p = Process.Start(psi)) { p.StandardOutput.ReadToEnd(); p.StandardError.ReadToEnd(); p.WaitForExit(); }
                if (!File.Exists(Path.Combine(dir, "out.pdf"))) return ErrorOcr;
                if (svr.Pdf != null) File.Delete(svr.Pdf);
                svr.Pdf = Path.GetTempFileName();
                File.Copy(Path.Combine(dir, "out.pdf"), svr.Pdf, true);
                svr.Text = File.ReadAllText(Path.Combine(dir, "out.txt"));
                return 0;
            }
            catch (Exception) { return ErrorOcr; }
            finally { Directory.Delete(dir, true); }
        }

        /// <summary>Writes the result: the searchable PDF for format 1, the text for any other format.</summary>
        public int Svr_SaveToFile(int svrObj, string fileName)
        {
            if (!svrs.TryGetValue(svrObj, out var svr) || svr.Pdf == null) return ErrorInvalidObject;
            try
            {
                if (svr.Format == 1) File.Copy(svr.Pdf, fileName, true);
                else File.WriteAllText(fileName, svr.Text);
                return 0;
            }
            catch (Exception) { return ErrorFile; }
        }
    }
}
