// Stand-in for the PDF side of Pdfium.Net SDK (Patagames.Pdf; the package feed does not serve it).
// Only what CaldaZa calls: open a document (with password) and count its pages, list its attached
// files, create a document, insert pages or import them from other documents, put text objects on
// them with a font and a fill colour, measure them, and save.
// The work is done by PdfPig (reading, and writing through PdfDocumentBuilder with the standard 14
// fonts). The licence key handed to PdfCommon.Initialize is kept but never accepted: this
// stand-in knows no valid key, so IsLicensed stays False, as for the real library without a key.
// Pages are rendered by PDFium (stubs/PDFium).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace Patagames.Pdf
{
    public struct FS_COLOR
    {
        public FS_COLOR(int a, int r, int g, int b) { A = a; R = r; G = g; B = b; }
        public int A { get; set; }
        public int R { get; set; }
        public int G { get; set; }
        public int B { get; set; }
        public static FS_COLOR White => new FS_COLOR(255, 255, 255, 255);
        public static FS_COLOR Black => new FS_COLOR(255, 0, 0, 0);
    }

    public struct FS_RECTF
    {
        public FS_RECTF(float left, float top, float right, float bottom) { left_ = left; top_ = top; right_ = right; bottom_ = bottom; }
        public FS_RECTF(double left, double top, double right, double bottom) : this((float)left, (float)top, (float)right, (float)bottom) { }
        private float left_, top_, right_, bottom_;
        public float left { get => left_; set => left_ = value; }
        public float top { get => top_; set => top_ = value; }
        public float right { get => right_; set => right_ = value; }
        public float bottom { get => bottom_; set => bottom_ = value; }
        public float Width => Math.Abs(right_ - left_);
        public float Height => Math.Abs(top_ - bottom_);
    }
}

namespace Patagames.Pdf.Enums
{
    [Flags]
    public enum SaveFlags { None = 0, Incremental = 1, NoIncremental = 2, RemoveSecurity = 3 }
}

namespace Patagames.Pdf.Net
{
    using Patagames.Pdf.Enums;

    public static class PdfCommon
    {
        private static string s_sLicenseKey;
        public static bool IsInitialize { get; private set; }
        // No key is valid for this stand-in.
        public static bool IsLicensed => false;

        public static void Initialize(string licenseKey = null, string specificPath = null, string iccPath = null)
        {
            s_sLicenseKey = licenseKey;
            IsInitialize = true;
        }
    }

    public class PdfDocument : IDisposable
    {
        private UglyToad.PdfPig.PdfDocument m_Source;

        private PdfDocument()
        {
            Pages = new PdfPageCollection(this);
        }

        public PdfPageCollection Pages { get; }
        public PdfAttachmentCollection Attachments { get; } = new PdfAttachmentCollection();
        internal UglyToad.PdfPig.PdfDocument Source => m_Source;
        public IntPtr Handle => Handles.Of(this);
        internal readonly BasicTypes.PdfIndirectList Objects = new BasicTypes.PdfIndirectList();

        public static PdfDocument CreateNew(object formCallbacks = null) => new PdfDocument();

        public static PdfDocument Load(string path, string password = null)
        {
            var opts = new UglyToad.PdfPig.ParsingOptions();
            if (!string.IsNullOrEmpty(password))
                opts.Password = password;
            var doc = new PdfDocument { m_Source = UglyToad.PdfPig.PdfDocument.Open(path, opts) };
            for (int i = 1; i <= doc.m_Source.NumberOfPages; i++)
            {
                var p = doc.m_Source.GetPage(i);
                doc.Pages.Add(new PdfPage(doc, (float)p.Width, (float)p.Height, i));
            }
            if (doc.m_Source.Advanced.TryGetEmbeddedFiles(out var files))
                foreach (var f in files)
                    doc.Attachments.Add(new PdfAttachment(f.Name, f.Memory.ToArray()));
            return doc;
        }

        public void Save(string fileName, SaveFlags flags, int version)
        {
            File.WriteAllBytes(fileName, Build());
        }

        public void Save(Stream stream, SaveFlags flags, int version)
        {
            var data = Build();
            stream.Write(data, 0, data.Length);
        }

        internal byte[] Build()
        {
            var builder = new PdfDocumentBuilder();
            var fonts = new Dictionary<Standard14Font, PdfDocumentBuilder.AddedFont>();
            foreach (var page in Pages)
            {
                var pb = page.SourcePageNumber > 0
                    ? builder.AddPage(page.Source.Source, page.SourcePageNumber)
                    : builder.AddPage(page.MediaBox.Width, page.MediaBox.Height);
                // Paths are written as the filled rectangles the project draws with them.
                foreach (var path in page.PageObjects.OfType<PdfPathObject>().Where(o => o.Path.Count >= 4))
                {
                    var box = path.Box;
                    pb.SetTextAndFillColor((byte)path.FillColor.R, (byte)path.FillColor.G, (byte)path.FillColor.B);
                    pb.DrawRectangle(new PdfPoint(box.left, box.bottom), box.Width, box.Height, 0, true);
                }
                foreach (var tx in page.PageObjects.OfType<PdfTextObject>())
                {
                    if (!fonts.TryGetValue(tx.Font.Standard14, out var f))
                        fonts[tx.Font.Standard14] = f = builder.AddStandard14Font(tx.Font.Standard14);
                    pb.SetTextAndFillColor((byte)tx.FillColor.R, (byte)tx.FillColor.G, (byte)tx.FillColor.B);
                    pb.AddText(tx.Text, tx.FontSize, new PdfPoint(tx.X, tx.Y), f);
                }
            }
            return builder.Build();
        }

        public void Dispose()
        {
            m_Source?.Dispose();
            m_Source = null;
        }
    }

    public class PdfPageCollection : List<PdfPage>
    {
        private readonly PdfDocument m_Doc;
        internal PdfPageCollection(PdfDocument doc) { m_Doc = doc; }

        public PdfDocument Document => m_Doc;

        public void InsertPageAt(int index, double width, double height)
        {
            Insert(index, new PdfPage(m_Doc, (float)width, (float)height, 0));
        }

        public void DeleteAt(int index) => RemoveAt(index);

        // Pages of pagerange ("1-3,5"; all when empty) of sourceDoc, inserted at index. They are
        // copied from sourceDoc when this document is saved, so sourceDoc stays open until then.
        public bool ImportPages(PdfDocument sourceDoc, string pagerange, int index)
        {
            var numbers = new List<int>();
            if (string.IsNullOrWhiteSpace(pagerange))
                numbers.AddRange(Enumerable.Range(1, sourceDoc.Pages.Count));
            else
                foreach (var part in pagerange.Split(','))
                {
                    var ends = part.Split('-').Select(x => int.Parse(x.Trim(), CultureInfo.InvariantCulture)).ToArray();
                    for (int n = ends[0]; n <= ends[ends.Length - 1]; n++)
                        numbers.Add(n);
                }
            foreach (int n in numbers)
            {
                var src = sourceDoc.Pages[n - 1];
                Insert(index++, new PdfPage(m_Doc, (float)src.Width, (float)src.Height, src.SourcePageNumber, src.Source));
            }
            return true;
        }
    }

    // The document's attached files (the EmbeddedFiles name tree), as read when it was loaded.
    public class PdfAttachmentCollection : List<PdfAttachment> { }

    public class PdfAttachment
    {
        internal PdfAttachment(string name, byte[] data)
        {
            Name = name;
            var stream = BasicTypes.PdfTypeStream.Create();
            stream.SetContent(data);
            FileSpecification = new PdfFileSpecification(new PdfFile(stream));
        }

        public string Name { get; }
        public PdfFileSpecification FileSpecification { get; }
    }

    public class PdfFileSpecification
    {
        internal PdfFileSpecification(PdfFile embeddedFile) { EmbeddedFile = embeddedFile; }
        public PdfFile EmbeddedFile { get; }
    }

    public class PdfFile
    {
        internal PdfFile(BasicTypes.PdfTypeStream stream) { Stream = stream; }
        public BasicTypes.PdfTypeStream Stream { get; }
    }

    public class PdfPage : IDisposable
    {
        internal PdfPage(PdfDocument doc, float width, float height, int sourcePageNumber, PdfDocument source = null)
        {
            Document = doc;
            Source = source ?? doc;
            MediaBox = new FS_RECTF(0, height, width, 0);
            CropBox = MediaBox;
            SourcePageNumber = sourcePageNumber;
            PageObjects = new PdfPageObjectsCollection();
        }

        internal int SourcePageNumber { get; }
        // The document the page's content comes from: its own, or the one it was imported from.
        internal PdfDocument Source { get; }
        public PdfDocument Document { get; }
        public FS_RECTF MediaBox { get; set; }
        public FS_RECTF CropBox { get; set; }
        public double Width => MediaBox.Width;
        public double Height => MediaBox.Height;
        public PdfPageObjectsCollection PageObjects { get; }

        public BasicTypes.PdfTypeDictionary Dictionary { get; } = BasicTypes.PdfTypeDictionary.Create();

        // Content is written when the document is saved.
        public bool GenerateContent(bool bFormContent = false) => true;

        // Rendering is handed on to PDFium (stubs/PDFium): the document as it would be saved, this page.
        public void Render(PdfBitmap bitmap, int x, int y, int width, int height, PageRotate rotate, RenderFlags flags)
            => PDFiumRender.Pdfium.RenderInto(bitmap.Image, Document.Build(), Document.Pages.IndexOf(this), x, y, width, height, (int)rotate, (int)flags);

        public void Render(System.Drawing.Graphics graphics, System.Drawing.Point origin, System.Drawing.Size size, PageRotate rotate, RenderFlags flags)
        {
            using (var bmp = new System.Drawing.Bitmap(size.Width, size.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb))
            {
                PDFiumRender.Pdfium.RenderInto(bmp, Document.Build(), Document.Pages.IndexOf(this), 0, 0, size.Width, size.Height, (int)rotate, (int)flags);
                graphics.DrawImage(bmp, origin);
            }
        }

        public void Dispose() { }
    }

    public class PdfPageObject
    {
        public IntPtr Handle => Handles.Of(this);
        public FS_COLOR FillColor { get; set; } = FS_COLOR.Black;
        internal virtual FS_RECTF Box => new FS_RECTF(0, 0, 0, 0);
        internal virtual string Content(Func<PdfFont, string> fontName) => "";
    }

    public class PdfPageObjectsCollection : List<PdfPageObject>
    {
        public PdfPageObjectsCollection() { }

        // Made by reflection for an appearance stream (document, resources, stream).
        internal PdfPageObjectsCollection(PdfDocument doc, IntPtr resources, IntPtr stream) { Stream = stream; }

        internal IntPtr Stream { get; }
        public IntPtr Handle => Handles.Of(this);
    }

    public class PdfPathObject : PdfPageObject
    {
        public static PdfPathObject Create(FillModes fillMode, bool stroke) => new PdfPathObject { FillMode = fillMode, Stroke = stroke };
        public FillModes FillMode { get; private set; }
        public bool Stroke { get; private set; }
        public List<FS_PATHPOINTF> Path { get; } = new List<FS_PATHPOINTF>();

        internal override FS_RECTF Box => Path.Count == 0 ? new FS_RECTF(0, 0, 0, 0)
            : new FS_RECTF(Path.Min(p => p.X), Path.Max(p => p.Y), Path.Max(p => p.X), Path.Min(p => p.Y));

        internal override string Content(Func<PdfFont, string> fontName)
        {
            var sb = new System.Text.StringBuilder();
            sb.AppendFormat(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} {2:0.###} rg\n", FillColor.R / 255.0, FillColor.G / 255.0, FillColor.B / 255.0);
            foreach (var p in Path)
            {
                string op = (p.Flags & PathPointFlags.MoveTo) == PathPointFlags.MoveTo ? "m" : "l";
                sb.AppendFormat(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} {2}\n", p.X, p.Y, op);
                if ((p.Flags & PathPointFlags.CloseFigure) != 0) sb.Append("h\n");
            }
            sb.Append(FillMode == FillModes.None ? (Stroke ? "S\n" : "n\n") : (FillMode == FillModes.Alternate ? "f*\n" : "f\n"));
            return sb.ToString();
        }
    }

    public class PdfFont
    {
        internal Standard14Font Standard14 { get; private set; }

        // The face is matched to the nearest standard 14 font: fixed-pitch faces to Courier,
        // serif faces to Times, the rest to Helvetica; weight and slant pick the variant.
        public static PdfFont CreateFont(PdfDocument doc, string faceName, byte charset = 1, bool bold = false, bool italic = false, bool vertical = false)
        {
            string s = (faceName ?? "").ToLowerInvariant();
            int family = (s.Contains("courier") || s.Contains("mono") || s.Contains("consol") || s.Contains("console") || s.Contains("fixed")) ? 2
                : (s.Contains("times") || s.Contains("serif") && !s.Contains("sans") || s.Contains("georgia") || s.Contains("roman")) ? 1 : 0;
            Standard14Font[][] table =
            {
                new[] { Standard14Font.Helvetica, Standard14Font.HelveticaBold, Standard14Font.HelveticaOblique, Standard14Font.HelveticaBoldOblique },
                new[] { Standard14Font.TimesRoman, Standard14Font.TimesBold, Standard14Font.TimesItalic, Standard14Font.TimesBoldItalic },
                new[] { Standard14Font.Courier, Standard14Font.CourierBold, Standard14Font.CourierOblique, Standard14Font.CourierBoldOblique },
            };
            return new PdfFont { Standard14 = table[family][(bold ? 1 : 0) + (italic ? 2 : 0)] };
        }
    }

    public class PdfTextObject : PdfPageObject
    {
        internal string Text { get; private set; }
        internal PdfFont Font { get; private set; }
        internal float FontSize { get; private set; }
        internal float X { get; private set; }
        internal float Y { get; private set; }
        private FS_RECTF m_Box;

        public FS_RECTF BoundingBox => m_Box;
        internal override FS_RECTF Box => m_Box;

        internal override string Content(Func<PdfFont, string> fontName) =>
            string.Format(CultureInfo.InvariantCulture, "BT {0:0.###} {1:0.###} {2:0.###} rg /{3} {4:0.###} Tf {5:0.###} {6:0.###} Td ({7}) Tj ET\n",
                FillColor.R / 255.0, FillColor.G / 255.0, FillColor.B / 255.0, fontName(Font), FontSize, X, Y,
                Text.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)"));

        public static PdfTextObject Create(string text, float x, float y, PdfFont font, float fontSize)
        {
            var tx = new PdfTextObject { Font = font, FontSize = fontSize, X = x, Y = y };
            // PdfPig writes the standard 14 fonts with their built-in encoding, which agrees with
            // text only for printable ASCII: line breaks are dropped, other characters become '?'.
            tx.Text = new string((text ?? "").Where(c => c != '\r' && c != '\n')
                                              .Select(c => c == '\t' ? ' ' : (c < 32 || c > 126) ? '?' : c).ToArray());
            tx.m_Box = tx.Measure();
            return tx;
        }

        private FS_RECTF Measure()
        {
            if (Text.Length == 0)
                return new FS_RECTF(X, Y, X, Y);
            using (var doc = new PdfDocumentBuilder())
            {
            var page = doc.AddPage(100, 100);
            var letters = page.MeasureText(Text, FontSize, new PdfPoint(X, Y), doc.AddStandard14Font(Font.Standard14));
            double right = letters.Max(l => l.EndBaseLine.X);
            double top = letters.Max(l => l.GlyphRectangle.Top);
            double bottom = letters.Min(l => l.GlyphRectangle.Bottom);
            return new FS_RECTF(X, Math.Max(top, Y), right, Math.Min(bottom, Y));
            }
        }
    }
}
