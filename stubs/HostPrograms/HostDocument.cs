// Plain stand-in for a document opened in a host program (Word, Excel, PowerPoint, Publisher, Visio,
// Project, Outlook, Acrobat, CorelDRAW, SolidWorks, Solid Edge, OpenOffice, Mathcad, Inventor View)
// that can't be had here. No layout engine: the document is the text of the file it opened, cut
// into pages. Pages: what the file records (OOXML docProps/app.xml Pages, one page per slide,
// worksheet or Visio page, a PDF's pages), else its text lines over LinesPerPage (text, RTF and
// other text files). A missing file or one it can't read (binary formats) throws the COM error
// the program's automation gives. Each program's class maps its member names onto this one.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace HostPrograms
{
    public class HostDocument
    {
        // The HRESULTs Office gives for a file it can't find, and for one it can't read.
        internal const int E_FileNotFound = unchecked((int)0x800A1066);
        internal const int E_CantOpen = unchecked((int)0x800A1436);
        public const int LinesPerPage = 50;
        private const double FontSize = 10, LineHeight = 12, Margin = 72;

        protected List<string> m_Pages;
        // Visio's background pages (1-based), which print only behind others.
        protected readonly HashSet<int> m_BackgroundPages = new HashSet<int>();

        public HostDocument(string path)
        {
            if (!File.Exists(path))
                throw new COMException("The file '" + path + "' could not be found.", E_FileNotFound);
            FullName = Path.GetFullPath(path);
            m_Pages = Read(FullName);
        }

        // A document made by its program from something else (a mail item): its pages are given.
        protected HostDocument(string path, List<string> pages)
        {
            FullName = path;
            m_Pages = pages;
        }

        public string FullName { get; }
        public string Name => Path.GetFileName(FullName);
        public object Saved { get; set; } = true;
        public bool Closed { get; private set; }
        // Points; Letter unless the program sets its page size.
        public float PageWidth { get; set; } = 612;
        public float PageHeight { get; set; } = 792;

        public int PageCount => m_Pages.Count;
        public string Text => string.Join("\n", m_Pages);

        public void Close(object saveChanges = null, object originalFormat = null, object routeDocument = null) { Closed = true; }

        // Writes pages from..to (1-based, to = 0: the last) as a PDF of their text, one PDF page per page.
        public void ExportPdf(string fileName, int from = 1, int to = 0) => ExportPdf(fileName, Range(from, to));

        public void ExportPdf(string fileName, IEnumerable<int> pages)
        {
            using (var builder = new PdfDocumentBuilder())
            {
                var font = builder.AddStandard14Font(Standard14Font.Helvetica);
                foreach (int n in pages)
                {
                    var page = builder.AddPage(PageWidth, PageHeight);
                    var lines = Lines(m_Pages[n - 1]);
                    double step = Math.Min(LineHeight, (PageHeight - 2 * Margin) / Math.Max(1, lines.Count)), y = PageHeight - Margin;
                    foreach (var line in lines)
                    {
                        y -= step;
                        if (line.Length > 0)
                            page.AddText(line, FontSize, new PdfPoint(Margin, y), font);
                    }
                }
                File.WriteAllBytes(fileName, builder.Build());
            }
        }

        // Writes the text as plain text (UTF-8) or as RTF paragraphs.
        public void SaveText(string fileName, bool rtf)
        {
            if (!rtf)
            {
                File.WriteAllText(fileName, Text, Encoding.UTF8);
                return;
            }
            var sb = new StringBuilder("{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Arial;}}\\f0\\fs20\n");
            foreach (var line in Text.Split('\n'))
                sb.Append(string.Concat(line.Select(c => c == '\\' || c == '{' || c == '}' ? "\\" + c : c > 126 ? "\\u" + (short)c + "?" : c.ToString()))).Append("\\par\n");
            File.WriteAllText(fileName, sb.Append('}').ToString(), Encoding.ASCII);
        }

        // Prints pages from..to to the named printer (the default one when empty) through System.Drawing.Printing.
        public void PrintPages(string printer, int copies, bool collate, int from = 1, int to = 0) => PrintPages(printer, copies, collate, Range(from, to));

        public void PrintPages(string printer, int copies, bool collate, IEnumerable<int> pages)
        {
            var queue = new Queue<int>(pages);
            if (queue.Count == 0)
                throw new COMException("There are no pages to print.", E_CantOpen);
            using (var pd = new PrintDocument())
            using (var font = new Font(FontFamily.GenericMonospace, (float)FontSize))
            {
                if (!string.IsNullOrEmpty(printer))
                    pd.PrinterSettings.PrinterName = printer;
                if (!pd.PrinterSettings.IsValid)
                    throw new COMException("The printer '" + printer + "' is not available.", E_CantOpen);
                pd.PrinterSettings.Copies = (short)Math.Max(1, copies);
                pd.PrinterSettings.Collate = collate;
                pd.DocumentName = Name;
                pd.PrintController = new StandardPrintController();
                pd.PrintPage += (s, e) =>
                {
                    float y = e.MarginBounds.Top;
                    foreach (var line in Lines(m_Pages[queue.Dequeue() - 1]))
                    {
                        e.Graphics.DrawString(line, font, Brushes.Black, e.MarginBounds.Left, y);
                        y += font.GetHeight(e.Graphics);
                    }
                    e.HasMorePages = queue.Count > 0;
                };
                pd.Print();
            }
        }

        // Pages named as "1-3,5" (empty: all).
        public List<int> ParsePages(string pages)
        {
            var res = new List<int>();
            foreach (var part in (pages ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var ends = part.Split('-');
                int a = int.Parse(ends[0].Trim()), b = ends.Length > 1 ? int.Parse(ends[1].Trim()) : a;
                res.AddRange(Range(a, b));
            }
            return res.Count > 0 ? res : Range(1, 0).ToList();
        }

        protected IEnumerable<int> Range(int from, int to)
        {
            if (to <= 0 || to > PageCount) to = PageCount;
            for (int n = Math.Max(1, from); n <= to; n++)
                yield return n;
        }

        // Printable ASCII (PdfPig writes the standard 14 fonts), long lines cut at 95 characters.
        private static List<string> Lines(string text)
        {
            var res = new List<string>();
            foreach (var raw in text.Replace("\r", "").Split('\n'))
            {
                var line = new string(raw.Select(c => c == '\t' ? ' ' : c < 32 || c > 126 ? '?' : c).ToArray());
                do { res.Add(line.Substring(0, Math.Min(95, line.Length))); line = line.Length > 95 ? line.Substring(95) : ""; } while (line.Length > 0);
            }
            return res;
        }

        protected static List<string> SplitLines(List<string> lines, int nPages)
        {
            if (nPages <= 0) nPages = Math.Max(1, (lines.Count + LinesPerPage - 1) / LinesPerPage);
            var pages = new List<string>();
            for (int i = 0; i < nPages; i++)
                pages.Add(string.Join("\n", lines.Skip(i * lines.Count / nPages).Take((i + 1) * lines.Count / nPages - i * lines.Count / nPages)));
            return pages;
        }

        private List<string> Read(string path)
        {
            var head = new byte[8];
            using (var fs = File.OpenRead(path))
                fs.Read(head, 0, head.Length);
            string sig = Encoding.ASCII.GetString(head);
            try
            {
                if (sig.StartsWith("PK\x03\x04"))
                    return ReadPackage(path);
                if (sig.StartsWith("%PDF"))
                    using (var pdf = UglyToad.PdfPig.PdfDocument.Open(path))
                        return pdf.GetPages().Select(p => string.Join("\n", p.GetWords().GroupBy(w => Math.Round(w.BoundingBox.Bottom)).OrderByDescending(g => g.Key)
                            .Select(g => string.Join(" ", g.OrderBy(w => w.BoundingBox.Left).Select(w => w.Text))))).ToList();
            }
            catch (Exception ex) when (!(ex is COMException))
            {
                throw new COMException("The file '" + path + "' could not be read: " + ex.Message, E_CantOpen);
            }
            var bytes = File.ReadAllBytes(path);
            if (Array.IndexOf(bytes, (byte)0) >= 0)
                throw new COMException("The file '" + path + "' is in a format this program can't read.", E_CantOpen);
            string text = new StreamReader(new MemoryStream(bytes), Encoding.UTF8, true).ReadToEnd();
            if (text.StartsWith("{\\rtf"))
                text = RtfText(text);
            else if (text.TrimStart().StartsWith("<?xml"))
                try { return SplitLines(Paragraphs(XDocument.Parse(text)), 0); }
                catch (System.Xml.XmlException ex) { throw new COMException("The file '" + path + "' could not be read: " + ex.Message, E_CantOpen); }
            return SplitLines(text.Replace("\r\n", "\n").TrimEnd('\n').Split('\n').ToList(), 0);
        }

        // RTF's text: groups of destinations dropped, control words removed, \par as line ends.
        private static string RtfText(string rtf)
        {
            rtf = Regex.Replace(rtf, @"\{\\\*[^{}]*\}|\{\\(fonttbl|colortbl|stylesheet|info)\b(?>[^{}]+|\{(?<d>)|\}(?<-d>))*\}", "");
            rtf = Regex.Replace(rtf, @"\\(par|line)\b ?", "\n");
            rtf = Regex.Replace(rtf, @"\\'([0-9a-fA-F]{2})", m => ((char)Convert.ToInt32(m.Groups[1].Value, 16)).ToString());
            rtf = Regex.Replace(rtf, @"\\([{}\\])|\\[a-zA-Z]+-?\d* ?|[{}]", "$1");
            return rtf.Trim();
        }

        // OOXML-style packages: one page per slide, worksheet or Visio page; else the parts' text
        // over docProps/app.xml Pages (or over LinesPerPage).
        private List<string> ReadPackage(string path)
        {
            using (var zip = ZipFile.OpenRead(path))
            {
                XDocument Part(string name) { var e = zip.GetEntry(name); if (e == null) return null; using (var s = e.Open()) return XDocument.Load(s); }
                IEnumerable<string> Numbered(string folder) => zip.Entries.Where(e => Regex.IsMatch(e.FullName, "^" + folder + @"[a-z]+\d+\.xml$"))
                    .OrderBy(e => int.Parse(Regex.Match(e.Name, @"\d+").Value)).Select(e => e.FullName);

                var slides = Numbered("ppt/slides/").ToList();
                if (slides.Count > 0)
                    return slides.Select(s => string.Join("\n", Paragraphs(Part(s)))).ToList();
                var sheets = Numbered("xl/worksheets/").ToList();
                if (sheets.Count > 0)
                {
                    var shared = Part("xl/sharedStrings.xml")?.Root.Elements().Select(si => string.Concat(si.Descendants().Where(d => d.Name.LocalName == "t").Select(t => t.Value))).ToList();
                    return sheets.Select(s => string.Join("\n", Part(s).Descendants().Where(d => d.Name.LocalName == "row").Select(row => string.Join("\t",
                        row.Elements().Where(c => c.Name.LocalName == "c").Select(c => (string)c.Attribute("t") == "s" && shared != null
                            ? shared[int.Parse(c.Value)] : string.Concat(c.Descendants().Where(d => d.Name.LocalName == "v" || d.Name.LocalName == "t").Select(d => d.Value))))))).ToList();
                }
                var visio = Part("visio/pages/pages.xml");
                if (visio != null)
                {
                    var rels = Part("visio/pages/_rels/pages.xml.rels");
                    return visio.Root.Elements().Where(p => p.Name.LocalName == "Page").Select((p, i) =>
                    {
                        if ((string)p.Attribute("Background") == "1")
                            m_BackgroundPages.Add(i + 1);
                        string id = p.Elements().FirstOrDefault(r => r.Name.LocalName == "Rel")?.Attributes().FirstOrDefault(a => a.Name.LocalName == "id")?.Value;
                        string target = rels?.Root.Elements().FirstOrDefault(r => (string)r.Attribute("Id") == id)?.Attribute("Target")?.Value;
                        var page = target == null ? null : Part("visio/pages/" + target);
                        string text = page == null ? "" : string.Join("\n", page.Descendants().Where(d => d.Name.LocalName == "Text").Select(d => d.Value.Trim()));
                        return text;
                    }).ToList();
                }
                var lines = new List<string>();
                foreach (var e in zip.Entries.Where(e => e.FullName.EndsWith(".xml") && !e.FullName.StartsWith("docProps/") && !e.FullName.StartsWith("[") && !e.FullName.Contains("_rels/")))
                    lines.AddRange(Paragraphs(Part(e.FullName)));
                int.TryParse(Part("docProps/app.xml")?.Root.Elements().FirstOrDefault(x => x.Name.LocalName == "Pages")?.Value, out int nPages);
                return SplitLines(lines, nPages);
            }
        }

        // The paragraphs (w:p, a:p, p) of a part, each the text of its runs (t) or its own text; a part without them gives its text nodes.
        private static List<string> Paragraphs(XDocument part)
        {
            var paras = part.Descendants().Where(d => d.Name.LocalName == "p").ToList();
            if (paras.Count == 0)
                return part.Descendants().Where(d => !d.HasElements && d.Value.Trim().Length > 0).Select(d => d.Value.Trim()).ToList();
            return paras.Select(p => p.Descendants().Any(t => t.Name.LocalName == "t") ? string.Concat(p.Descendants().Where(t => t.Name.LocalName == "t").Select(t => t.Value)) : p.Value).ToList();
        }
    }

    // Settings the helpers write on a program, its options or a document's view: kept, and read back as written.
    public class HostSettings
    {
        public object WarnBeforeSavingPrintingSendingMarkup { get; set; }
        public object BackgroundSave { get; set; }
        public object SavePropertiesPrompt { get; set; }
        public object PromptUpdateStyle { get; set; }
        public object ConfirmConversions { get; set; }
        public object DoNotPromptForConvert { get; set; }
        public object UpdateFieldsAtPrint { get; set; }
        public object UpdateLinksAtPrint { get; set; }
        public object PrintReverse { get; set; }
        public object Visible { get; set; }
        public object MarkupMode { get; set; }
        public object RevisionsView { get; set; }
        public object ShowRevisionsAndComments { get; set; }
        public object ReadingLayout { get; set; }
        public HostSettings View => this;
        public void Unload(bool removeFromList) { }
        public void DisableAutoMacros(bool disable) { }
    }
}
