// Stand-in for SautinSoft.Document (DocumentCore, ContentRange, HtmlLoadOptions, PdfSaveOptions). Documents are
// converted by Debian's LibreOffice (soffice --headless --convert-to) and PDF text is read by pdftotext
// (poppler-utils). Found text can be replaced; a changed document is saved as a plain text PDF. Serial only
// stores the value.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SautinSoft.Document
{
    public class HtmlLoadOptions { }

    public class PdfSaveOptions { }

    public class DocumentCore
    {
        public static string Serial { get; set; }

        string source, text;
        bool html, edited;
        ContentRange content;

        public DocumentCore() { text = ""; }

        public static DocumentCore Load(string path) => Load(path, null);

        public static DocumentCore Load(string path, HtmlLoadOptions options)
        {
            if (!File.Exists(path)) throw new FileNotFoundException("Document not found", path);
            string ext = Path.GetExtension(path).ToLowerInvariant();
            return new DocumentCore { source = path, text = null, html = options != null || ext == ".html" || ext == ".htm" };
        }

        public ContentRange Content => content ?? (content = new ContentRange(this, 0, -1));

        internal string Text
        {
            get => text ?? (text = Extract());
            set { text = value; edited = true; }
        }

        /// <summary>
        /// options is ignored here, so no PDF setting can change the output, whereas SautinSoft's
        /// PdfSaveOptions carries export settings that Save applies.
        /// </summary>
        public void Save(string path, PdfSaveOptions options)
        {
            if (source != null && !edited && Path.GetExtension(source).Equals(".pdf", StringComparison.OrdinalIgnoreCase))
            {
                File.Copy(source, path, true);
                return;
            }
            WithCopy(source == null || edited ? null : source, dir =>
            {
                string input = Path.Combine(dir, "doc" + (source == null || edited ? ".txt" : Path.GetExtension(source)));
                if (source == null || edited) File.WriteAllText(input, Text, new UTF8Encoding(false));
                string inFilter = source == null || edited ? "Text (encoded):UTF8" : html ? "HTML (StarWriter)" : null;
                File.Copy(Soffice(dir, input, "pdf:writer_pdf_Export", inFilter), path, true);
            });
        }

        string Extract()
        {
            string ext = Path.GetExtension(source).ToLowerInvariant();
            if (ext == ".txt") return File.ReadAllText(source);
            string result = null;
            WithCopy(source, dir =>
            {
                string input = Path.Combine(dir, "doc" + ext);
                if (ext == ".pdf")
                {
                    result = Run("pdftotext", $"-enc UTF-8 \"{input}\" -", out string err);
                    if (result.Length == 0 && err.Length > 0) throw new InvalidDataException("pdftotext: " + err.Trim());
                }
                else result = File.ReadAllText(Soffice(dir, input, "txt:Text (encoded):UTF8", html ? "HTML (StarWriter)" : null));
            });
            return result;
        }

        // Runs the work in a fresh temporary folder, with the source copied into it as doc.<ext> (the .NET file
        // functions map Windows-style paths; the Debian programs are handed only the plain copy).
        static void WithCopy(string from, Action<string> work)
        {
            string dir = Path.Combine(Path.GetTempPath(), "sdoc" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                if (from != null) File.Copy(from, Path.Combine(dir, "doc" + Path.GetExtension(from).ToLowerInvariant()));
                work(dir);
            }
            finally { Directory.Delete(dir, true); }
        }

        static string Soffice(string dir, string input, string filter, string inFilter)
        {
            string outDir = Path.Combine(dir, "out");
            Run("soffice", $"-env:UserInstallation=file://{dir}/profile --headless --norestore " +
                (inFilter == null ? "" : $"--infilter=\"{inFilter}\" ") + $"--convert-to \"{filter}\" --outdir \"{outDir}\" \"{input}\"", out string err);
            string produced = Path.Combine(outDir, Path.GetFileNameWithoutExtension(input) + "." + filter.Split(':')[0]);
            if (!File.Exists(produced)) throw new InvalidOperationException("LibreOffice could not convert the document: " + err.Trim());
            return produced;
        }

        static string Run(string program, string args, out string err)
        {
            var psi = new ProcessStartInfo(program, args)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, StandardOutputEncoding = Encoding.UTF8,
            };
            using (var p = Process.Start(psi))
            {
                var errTask = p.StandardError.ReadToEndAsync();
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                err = errTask.Result;
                return output;
            }
        }
    }

    /// <summary>A stretch of a document's text; the document's Content covers all of it.</summary>
    public class ContentRange
    {
        readonly DocumentCore doc;
        int start, length;
        List<ContentRange> siblings;

        internal ContentRange(DocumentCore doc, int start, int length) { this.doc = doc; this.start = start; this.length = length; }

        /// <summary>All matches in this range, found before any of them is replaced.</summary>
        public IEnumerable<ContentRange> Find(Regex regex)
        {
            var list = new List<ContentRange>();
            foreach (Match m in regex.Matches(ToString()))
                if (m.Length > 0) list.Add(new ContentRange(doc, start + m.Index, m.Length) { siblings = list });
            return list;
        }

        public void Replace(string value)
        {
            value = value ?? "";
            string all = doc.Text;
            int len = length < 0 ? all.Length - start : length;
            doc.Text = all.Remove(start, len).Insert(start, value);
            if (siblings != null)
                foreach (var s in siblings.Where(s => s.start > start)) s.start += value.Length - len;
            if (length >= 0) length = value.Length;
        }

        public override string ToString()
        {
            string all = doc.Text;
            return length < 0 ? all.Substring(start) : all.Substring(start, length);
        }
    }
}
