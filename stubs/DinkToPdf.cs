// Stand-in for DinkToPdf (wrapper of the native wkhtmltox library), not served here: HtmlToPdfDocument,
// GlobalSettings, ObjectSettings, SynchronizedConverter and PdfTools as 007 Functions uses them.
// The converter renders the text of the HTML (tags dropped, block tags as line breaks, entities decoded) on A4/Letter
// pages in Helvetica and writes a plain PDF itself; no native library is needed.
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using DinkToPdf.Contracts;

namespace DinkToPdf.Contracts
{
    public interface IDocument { }
    public interface ITools { }
    public interface IConverter { byte[] Convert(IDocument document); }
}

namespace DinkToPdf
{
    public enum ColorMode { Color, Grayscale }
    public enum Orientation { Portrait, Landscape }
    public enum PaperKind { A4, A3, A5, Letter, Legal }

    public class MarginSettings { public double? Top { get; set; } public double? Bottom { get; set; } public double? Left { get; set; } public double? Right { get; set; } }
    public class WebSettings { public string DefaultEncoding { get; set; } }

    public class GlobalSettings
    {
        public ColorMode? ColorMode { get; set; }
        public Orientation? Orientation { get; set; }
        public PaperKind PaperSize { get; set; } = PaperKind.A4;
        public string Out { get; set; }
        public string DocumentTitle { get; set; }
        public MarginSettings Margins { get; set; } = new MarginSettings();
    }

    public class ObjectSettings
    {
        public string HtmlContent { get; set; }
        public string Page { get; set; }
        public WebSettings WebSettings { get; set; } = new WebSettings();
    }

    public class HtmlToPdfDocument : IDocument
    {
        public GlobalSettings GlobalSettings { get; set; } = new GlobalSettings();
        public List<ObjectSettings> Objects { get; private set; } = new List<ObjectSettings>();
    }

    public class PdfTools : ITools { }

    public class BasicConverter : IConverter
    {
        /// <summary>
        /// The tools argument is ignored in this stub, while the DinkToPdf converter keeps its
        /// ITools and uses it to load and drive the native wkhtmltox library.
        /// </summary>
        public BasicConverter(ITools tools) { }

        public virtual byte[] Convert(IDocument document)
        {
            var doc = (HtmlToPdfDocument)document;
            var text = new StringBuilder();
            foreach (var o in doc.Objects)
                text.Append(HtmlToText(o.HtmlContent ?? (o.Page != null && File.Exists(o.Page) ? File.ReadAllText(o.Page) : ""))).Append('\n');
            double w = 595, h = 842;
            if (doc.GlobalSettings.PaperSize == PaperKind.Letter) { w = 612; h = 792; }
            else if (doc.GlobalSettings.PaperSize == PaperKind.Legal) { w = 612; h = 1008; }
            else if (doc.GlobalSettings.PaperSize == PaperKind.A3) { w = 842; h = 1191; }
            else if (doc.GlobalSettings.PaperSize == PaperKind.A5) { w = 420; h = 595; }
            if (doc.GlobalSettings.Orientation == Orientation.Landscape) { var t = w; w = h; h = t; }
            var bytes = WritePdf(text.ToString(), w, h);
            if (!string.IsNullOrEmpty(doc.GlobalSettings.Out)) { File.WriteAllBytes(doc.GlobalSettings.Out, bytes); return new byte[0]; }
            return bytes;
        }

        static string HtmlToText(string html)
        {
            var s = Regex.Replace(html, @"<(script|style|head)[\s\S]*?</\1>", "", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, @"<br\s*/?>|</(p|div|h[1-6]|li|tr|table|pre)>", "\n", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, @"</t[dh]>", "\t", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, @"<[^>]+>", "");
            s = Regex.Replace(s, @"[ \r]+", " ");
            return WebUtility.HtmlDecode(s).Replace("\t", "  ");
        }

        static byte[] WritePdf(string text, double w, double h)
        {
            // This stub ignores the Margins, ColorMode and DocumentTitle of GlobalSettings: text
            // always starts 50 points in from each edge, in 10-point black Helvetica, and no title
            // is set. wkhtmltopdf applies the given margins, colour mode and title.
            const double margin = 50, size = 10, lead = 13;
            int perLine = Math.Max(10, (int)((w - 2 * margin) / (size * 0.5)));
            int perPage = Math.Max(1, (int)((h - 2 * margin) / lead));
            var lines = new List<string>();
            foreach (var raw in text.Split('\n'))
            {
                var l = raw.Trim();
                while (l.Length > perLine) { int cut = l.LastIndexOf(' ', perLine); if (cut <= 0) cut = perLine; lines.Add(l.Substring(0, cut)); l = l.Substring(cut).TrimStart(); }
                lines.Add(l);
            }
            while (lines.Count > 0 && lines[lines.Count - 1].Length == 0) lines.RemoveAt(lines.Count - 1);
            var pages = new List<List<string>>();
            for (int i = 0; i < Math.Max(1, lines.Count); i += perPage) pages.Add(lines.Skip(i).Take(perPage).ToList());

            var latin1 = Encoding.GetEncoding(1252);
            var objs = new List<byte[]>();
            string inv(double d) => d.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);
            int n = pages.Count, firstPage = 4;
            objs.Add(latin1.GetBytes("<< /Type /Catalog /Pages 2 0 R >>"));
            objs.Add(latin1.GetBytes("<< /Type /Pages /Count " + n + " /Kids [" + string.Join(" ", Enumerable.Range(0, n).Select(i => (firstPage + 2 * i) + " 0 R")) + "] >>"));
            objs.Add(latin1.GetBytes("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"));
            foreach (var page in pages)
            {
                int contentId = objs.Count + 2;
                objs.Add(latin1.GetBytes("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " + inv(w) + " " + inv(h) + "] /Resources << /Font << /F1 3 0 R >> >> /Contents " + contentId + " 0 R >>"));
                var sb = new StringBuilder("BT /F1 " + inv(size) + " Tf " + inv(lead) + " TL " + inv(margin) + " " + inv(h - margin) + " Td\n");
                foreach (var l in page) sb.Append('(').Append(l.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)")).Append(") Tj T*\n");
                sb.Append("ET");
                var stream = latin1.GetBytes(sb.ToString());
                objs.Add(latin1.GetBytes("<< /Length " + stream.Length + " >>\nstream\n").Concat(stream).Concat(latin1.GetBytes("\nendstream")).ToArray());
            }
            using var ms = new MemoryStream();
            void put(string s) { var b = latin1.GetBytes(s); ms.Write(b, 0, b.Length); }
            put("%PDF-1.4\n");
            var offsets = new List<long>();
            for (int i = 0; i < objs.Count; i++) { offsets.Add(ms.Position); put((i + 1) + " 0 obj\n"); ms.Write(objs[i], 0, objs[i].Length); put("\nendobj\n"); }
            long xref = ms.Position;
            put("xref\n0 " + (objs.Count + 1) + "\n0000000000 65535 f \n");
            foreach (var o in offsets) put(o.ToString("D10") + " 00000 n \n");
            put("trailer\n<< /Size " + (objs.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            return ms.ToArray();
        }
    }

    /// <summary>Serialises conversions, as the real one does for its native library.</summary>
    public class SynchronizedConverter : BasicConverter
    {
        static readonly object Gate = new object();
        public SynchronizedConverter(ITools tools) : base(tools) { }
        public override byte[] Convert(IDocument document) { lock (Gate) return base.Convert(document); }
    }
}
