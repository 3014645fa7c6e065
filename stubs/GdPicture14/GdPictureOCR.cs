// Stand-in for GdPicture14.GdPictureOCR: OCR of an image (or a region of it) through Debian's tesseract
// program; words, lines, paragraphs and blocks with boxes and confidences come from its TSV output.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace GdPicture14
{
    internal static class Ocr
    {
        static readonly Dictionary<string, List<string>> known = new Dictionary<string, List<string>>();   // installed languages per data folder
        static readonly string[] codes = { "eng", "fra", "deu", "ita", "spa", "por", "nld" };
        public static string Code(OCRLanguage l) => codes[(int)l];
        // -l and --tessdata-dir arguments: languages whose data is missing are left out.
        public static string TessArgs(string langs, string folder)
        {
            string key = Dir(folder) ? folder : ""; List<string> have;
            lock (known) if (!known.TryGetValue(key, out have))
                known[key] = have = Tools.Run("tesseract", "--list-langs" + (key.Length > 0 ? " --tessdata-dir " + Tools.Quote(folder) : ""), out _).Split('\n').Select(s => s.Trim()).ToList();
            var use = (langs ?? "eng").Split('+').Where(have.Contains).ToList(); if (use.Count == 0) use.Add("eng");
            return (Dir(folder) ? "--tessdata-dir " + Tools.Quote(folder) + " " : "") + "-l " + string.Join("+", use);
        }
        static bool Dir(string f) => !string.IsNullOrEmpty(f) && Directory.Exists(f) && Directory.GetFiles(f, "*.traineddata").Length > 0;
    }

    public class GdPictureOCR
    {
        class Word { public int Block, Par, Line; public Rectangle Box; public float Conf; public string Text; }
        readonly Dictionary<string, List<Word>> results = new Dictionary<string, List<Word>>();
        readonly List<OCRLanguage> langs = new List<OCRLanguage>();
        GdPictureStatus stat = GdPictureStatus.OK;
        int image; Rectangle roi;

        public string CharacterSet { get; set; } = "";
        public OCRContext Context { get; set; }
        public OCRMode OCRMode { get; set; }
        /// <summary>
        /// Orientation detection, preprocessing, skew detection, vigorous despeckle, the context,
        /// the thread count and both language-model penalties are only stored in this stub and
        /// never read by RunOCR, whereas GdPicture uses them when it recognizes text.
        /// </summary>
        public bool EnableOrientationDetection { get; set; }
        public bool EnablePreprocessing { get; set; }
        public bool EnableSkewDetection { get; set; }
        public bool EnableVigorousDespeckle { get; set; }
        public float LanguageModelPenaltyNonDictWords { get; set; }
        public float LanguageModelPenaltyNonFreqDictWords { get; set; }
        public bool LoadFreqWordsDictionary { get; set; } = true;
        public bool LoadMainDictionary { get; set; } = true;
        public int MaxThreadCount { get; set; }
        public string ResourceFolder { get; set; } = "";

        public GdPictureStatus GetStat() => stat;
        public GdPictureStatus AddLanguage(OCRLanguage language) { if (!langs.Contains(language)) langs.Add(language); return stat = GdPictureStatus.OK; }
        public GdPictureStatus ResetSelectedDictionaries() { LoadMainDictionary = LoadFreqWordsDictionary = true; return stat = GdPictureStatus.OK; }
        public GdPictureStatus SetImage(int imageId) { image = imageId; roi = Rectangle.Empty; return stat = Img.Bmp(imageId) == null ? GdPictureStatus.GenericError : GdPictureStatus.OK; }
        public GdPictureStatus SetROI(int left, int top, int width, int height) { roi = new Rectangle(left, top, width, height); return stat = GdPictureStatus.OK; }
        public GdPictureStatus ReleaseOCRResults() { results.Clear(); return stat = GdPictureStatus.OK; }

        string Args() => Ocr.TessArgs(string.Join("+", (langs.Count > 0 ? langs : new List<OCRLanguage> { OCRLanguage.English }).Select(Ocr.Code)), ResourceFolder);

        // Writes the image (or its region of interest) to a PNG file; returns the offset of the region.
        Point Save(string path)
        {
            var b = Img.Bmp(image) ?? throw new ArgumentException();
            var r = roi.Width > 0 && roi.Height > 0 ? Rectangle.Intersect(roi, new Rectangle(0, 0, b.Width, b.Height)) : new Rectangle(0, 0, b.Width, b.Height);
            using (var c = Img.Crop(b, r)) c.Save(path, System.Drawing.Imaging.ImageFormat.Png);
            return r.Location;
        }

        // Runs tesseract; returns the id of the result (words with boxes in image pixels).
        public string RunOCR()
        {
            var d = Tools.TempDir();
            try
            {
                var png = Path.Combine(d, "i.png"); var off = Save(png);
                string psm = OCRMode == OCRMode.OCRModeReadSingleWord ? "--psm 8 " : "--psm 3 ";
                string wl = string.IsNullOrEmpty(CharacterSet) ? "" : "-c tessedit_char_whitelist=" + Tools.Quote(CharacterSet) + " ";
                string dict = LoadMainDictionary ? "" : "-c load_system_dawg=0 ";
                dict += LoadFreqWordsDictionary ? "" : "-c load_freq_dawg=0 ";
                var tsv = Tools.Run("tesseract", $"{Tools.Quote(png)} - {Args()} {psm}{wl}{dict}tsv", out int code);
                if (code != 0) { stat = GdPictureStatus.GenericError; return ""; }
                var words = new List<Word>();
                foreach (var line in tsv.Split('\n').Skip(1))
                {
                    var c = line.Split('\t');
                    if (c.Length < 12 || c[0] != "5" || string.IsNullOrWhiteSpace(c[11])) continue;
                    int I(int k) => int.Parse(c[k], CultureInfo.InvariantCulture);
                    words.Add(new Word { Block = I(2), Par = I(2) * 1000 + I(3), Line = (I(2) * 1000 + I(3)) * 1000 + I(4), Box = new Rectangle(I(6) + off.X, I(7) + off.Y, I(8), I(9)), Conf = float.Parse(c[10], CultureInfo.InvariantCulture), Text = c[11].Trim() });
                }
                var id = Guid.NewGuid().ToString("N"); results[id] = words; stat = GdPictureStatus.OK; return id;
            }
            catch { stat = GdPictureStatus.GenericError; return ""; }
            finally { try { Directory.Delete(d, true); } catch { } }
        }

        // Orientation of the image in degrees (0, 90, 180, 270) from tesseract's orientation detection.
        public int GetOrientation()
        {
            var d = Tools.TempDir();
            try
            {
                var png = Path.Combine(d, "i.png"); Save(png);
                var o = Tools.Run("tesseract", $"{Tools.Quote(png)} - --psm 0 -l osd", out int code);
                var m = Regex.Match(o, @"Rotate:\s*(\d+)");
                stat = GdPictureStatus.OK; return m.Success ? (360 - int.Parse(m.Groups[1].Value)) % 360 : 0;
            }
            catch { stat = GdPictureStatus.GenericError; return 0; }
            finally { try { Directory.Delete(d, true); } catch { } }
        }

        List<Word> WordsOf(string id) { if (id != null && results.TryGetValue(id, out var w)) { stat = GdPictureStatus.OK; return w; } stat = GdPictureStatus.GenericError; return new List<Word>(); }
        public float GetAverageWordConfidence(string id) { var w = WordsOf(id); return w.Count == 0 ? 0 : w.Average(x => x.Conf); }

        // Groups (blocks, paragraphs, lines) with the union of their word boxes.
        List<(Rectangle box, List<Word> words)> Groups(string id, Func<Word, int> key) =>
            WordsOf(id).GroupBy(key).Select(g => (g.Select(w => w.Box).Aggregate(Rectangle.Union), g.ToList())).ToList();
        T At<T>(List<T> l, int i) { if (i >= 0 && i < l.Count) return l[i]; stat = GdPictureStatus.GenericError; return default(T); }
        Rectangle Box(string id, Func<Word, int> key, int i) => At(Groups(id, key), i).box;

        public int GetBlockCount(string id) => Groups(id, w => w.Block).Count;
        public int GetBlockLeft(string id, int i) => Box(id, w => w.Block, i).Left;
        public int GetBlockTop(string id, int i) => Box(id, w => w.Block, i).Top;
        public int GetBlockRight(string id, int i) => Box(id, w => w.Block, i).Right;
        public int GetBlockBottom(string id, int i) => Box(id, w => w.Block, i).Bottom;
        public int GetBlockParagraphCount(string id, int i) => At(Groups(id, w => w.Block), i).words?.Select(w => w.Par).Distinct().Count() ?? 0;
        public int GetParagraphCount(string id) => Groups(id, w => w.Par).Count;
        public int GetParagraphLeft(string id, int i) => Box(id, w => w.Par, i).Left;
        public int GetParagraphTop(string id, int i) => Box(id, w => w.Par, i).Top;
        public int GetParagraphRight(string id, int i) => Box(id, w => w.Par, i).Right;
        public int GetParagraphBottom(string id, int i) => Box(id, w => w.Par, i).Bottom;
        public int GetParagraphTextLineCount(string id, int i) => At(Groups(id, w => w.Par), i).words?.Select(w => w.Line).Distinct().Count() ?? 0;
        public int GetTextLineCount(string id) => Groups(id, w => w.Line).Count;
        public int GetTextLineLeft(string id, int i) => Box(id, w => w.Line, i).Left;
        public int GetTextLineTop(string id, int i) => Box(id, w => w.Line, i).Top;
        public int GetTextLineRight(string id, int i) => Box(id, w => w.Line, i).Right;
        public int GetTextLineBottom(string id, int i) => Box(id, w => w.Line, i).Bottom;
        public int GetTextLineWordCount(string id, int i) => At(Groups(id, w => w.Line), i).words?.Count ?? 0;
        public int GetWordCount(string id) => WordsOf(id).Count;
        public string GetWordValue(string id, int i) => At(WordsOf(id), i)?.Text ?? "";
        public float GetWordConfidence(string id, int i) => At(WordsOf(id), i)?.Conf ?? 0;
        public int GetWordLeft(string id, int i) => At(WordsOf(id), i)?.Box.Left ?? 0;
        public int GetWordTop(string id, int i) => At(WordsOf(id), i)?.Box.Top ?? 0;
        public int GetWordRight(string id, int i) => At(WordsOf(id), i)?.Box.Right ?? 0;
        public int GetWordBottom(string id, int i) => At(WordsOf(id), i)?.Box.Bottom ?? 0;
        public int GetWordCharacterCount(string id, int i) => At(WordsOf(id), i)?.Text.Length ?? 0;

        // Characters: each word's box shared evenly among its letters.
        List<(char c, Rectangle box)> Chars(string id) => WordsOf(id).SelectMany(w => w.Text.Select((ch, k) =>
            (ch, new Rectangle(w.Box.Left + w.Box.Width * k / w.Text.Length, w.Box.Top, Math.Max(1, w.Box.Width / w.Text.Length), w.Box.Height)))).ToList();
        public int GetCharacterCount(string id) => Chars(id).Count;
        public char GetCharacterValue(string id, int i) => At(Chars(id), i).c;
        /// <summary>
        /// Character boxes here are even slices of the word's box, so their left and right edges
        /// are estimates; GdPicture reports the box it recognized for each character.
        /// </summary>
        public int GetCharacterLeft(string id, int i) => At(Chars(id), i).box.Left;
        public int GetCharacterTop(string id, int i) => At(Chars(id), i).box.Top;
        public int GetCharacterRight(string id, int i) => At(Chars(id), i).box.Right;
        public int GetCharacterBottom(string id, int i) => At(Chars(id), i).box.Bottom;
    }
}
