// Stand-in for ABCpdf 10 (WebSupergoo.ABCpdf10; the package feed does not serve it). Only the members
// CaldaZa's CABCHelper and CABCImageHelper call. PDF work is real and handed on: PDFsharp reads
// (with password), counts, reorders, combines pages (a source page drawn into the current rectangle),
// sets /Rotate, lists embedded files and saves with or without encryption; PdfPig extracts page text;
// System.Drawing reads image frames; PDFium renders pages (XRendering: GetData, Rendering.Save),
// LibTiff.NET adds the pages of a multi-page TIFF.
// HTML capture, XPS output and PDF/A conformance are refused with NotSupportedException.
// XSettings.InstallLicense knows no valid key and always answers False.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using PdfSharp.Pdf.Advanced;
using LT = BitMiracle.LibTiff.Classic;

namespace WebSupergoo.ABCpdf10
{
    public static class XSettings
    {
        public static bool InstallLicense(string license) => false;
    }

    public enum CryptMethodType { Identity = 0, RC4 = 1, AES = 2 }

    public class XReadOptions
    {
        public string Password { get; set; }
        public int Timeout { get; set; }
        public bool ExtraChecks { get; set; }
        public bool OpenPortfolios { get; set; } = true;
    }

    public class XHtmlOptions
    {
        public int Engine { get; set; }
        public int Timeout { get; set; }
    }

    public class XColor
    {
        public string String { get; set; } = "0 0 0";
    }

    public class XPoint
    {
        public double X { get; set; }
        public double Y { get; set; }
    }

    public class XRect
    {
        public XRect() { }
        public XRect(string s) { String = s; }

        public double Left { get; set; }
        public double Bottom { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public double Right => Left + Width;
        public double Top => Bottom + Height;

        // "left bottom right top", separated by spaces or commas.
        public string String
        {
            get => string.Join(" ", new[] { Left, Bottom, Right, Top }.Select(v => v.ToString(CultureInfo.InvariantCulture)));
            set
            {
                var v = value.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => double.Parse(x, CultureInfo.InvariantCulture)).ToArray();
                Left = v[0]; Bottom = v[1]; Width = v[2] - v[0]; Height = v[3] - v[1];
            }
        }

        public void SetRect(XRect r) { Left = r.Left; Bottom = r.Bottom; Width = r.Width; Height = r.Height; }
        public void Position(double x, double y) { Left = x; Bottom = y; }
        public void Resize(double w, double h) { Width = w; Height = h; }
        public void Inset(double x, double y) { Left += x; Bottom += y; Width -= 2 * x; Height -= 2 * y; }
        public void Magnify(double x, double y) { Width *= x; Height *= y; }
        public override string ToString() => String;
    }

    public class XEncryption
    {
        public int Type { get; set; }
        public string Password { get; set; } = "";
        public string OwnerPassword { get; set; } = "";
        internal CryptMethodType Method { get; private set; } = CryptMethodType.RC4;
        public void SetCryptMethods(CryptMethodType method) { Method = method; }
    }

    // Rendering of the current page through PDFium (stubs/PDFium): the page is drawn into the
    // current Rect at DotsPerInchX / DotsPerInchY. Extensions pick the output: .png, .jpg, .bmp,
    // .gif, .tif (SaveAppend adds a page to an existing TIFF through LibTiff.NET) and .emf. Mono's
    // metafile player draws no bitmap records, so the EMF carries the rendered page as filled
    // rectangles: each run of one colour in a row, grown over the rows that repeat it (colours
    // reduced to 16 levels a channel; white is left out).
    public class XRendering
    {
        public enum Compression { None = 0, Deflate = 1, Lzw = 2, G4 = 3, Jpeg = 4 }
        public enum ColorSpaceType { Rgb = 0, Cmyk = 1, Gray = 2 }

        private readonly Doc m_Doc;
        internal XRendering(Doc doc) { m_Doc = doc; }

        public double DotsPerInch { get => DotsPerInchX; set { DotsPerInchX = value; DotsPerInchY = value; } }
        public double DotsPerInchX { get; set; } = 72;
        public double DotsPerInchY { get; set; } = 72;
        public object ColorSpace { get; set; }
        public int BitsPerChannel { get; set; } = 8;
        public bool DrawAnnotations { get; set; } = true;
        public bool SaveAppend { get; set; }
        public bool SaveAlpha { get; set; }
        public bool AutoRotate { get; set; } = true;
        public Compression SaveCompression { get; set; }

        private System.Drawing.Bitmap Render()
        {
            int flags = (DrawAnnotations ? PDFiumRender.Pdfium.Annotations : 0)
                      | (ColorSpace != null && Convert.ToInt32(ColorSpace) == (int)ColorSpaceType.Gray ? PDFiumRender.Pdfium.Grayscale : 0);
            var bmp = PDFiumRender.Pdfium.Render(m_Doc.Snapshot(), m_Doc.PageNumber - 1,
                (int)Math.Round(m_Doc.Rect.Width * DotsPerInchX / 72), (int)Math.Round(m_Doc.Rect.Height * DotsPerInchY / 72), flags);
            bmp.SetResolution((float)DotsPerInchX, (float)DotsPerInchY);
            return bmp;
        }

        public byte[] GetData(string type)
        {
            using (var bmp = Render())
            {
                if (Ext(type) == ".emf") return Emf(bmp);
                using (var ms = new MemoryStream())
                {
                    bmp.Save(ms, Format(type));
                    return ms.ToArray();
                }
            }
        }

        public void Save(string path)
        {
            using (var bmp = Render())
            {
                var ext = Ext(path);
                if (ext == ".emf") { File.WriteAllBytes(path, Emf(bmp)); return; }
                if ((ext == ".tif" || ext == ".tiff") && SaveAppend && File.Exists(path))
                {
                    AppendTiff(path, bmp);
                    return;
                }
                // Through a managed stream, which takes the host's path form (MONO_IOMAP) as well.
                using (var fs = File.Create(path))
                    bmp.Save(fs, Format(ext));
            }
        }

        private static string Ext(string type) => (type.StartsWith(".") ? type : Path.GetExtension(type)).ToLowerInvariant();

        private static System.Drawing.Imaging.ImageFormat Format(string type)
        {
            switch (Ext(type))
            {
                case ".png": return System.Drawing.Imaging.ImageFormat.Png;
                case ".jpg": case ".jpeg": return System.Drawing.Imaging.ImageFormat.Jpeg;
                case ".bmp": return System.Drawing.Imaging.ImageFormat.Bmp;
                case ".gif": return System.Drawing.Imaging.ImageFormat.Gif;
                case ".tif": case ".tiff": return System.Drawing.Imaging.ImageFormat.Tiff;
                default: throw new NotSupportedException("No rendering to " + type + " in this ABCpdf stand-in.");
            }
        }

        // Adds the page to the TIFF as a new image directory at its end, through LibTiff.NET
        // (libgdiplus adds no frames): 8-bit RGB, compressed as SaveCompression asks where
        // LibTiff writes that for RGB (Deflate, LZW, JPEG), else uncompressed.
        private void AppendTiff(string path, System.Drawing.Bitmap page)
        {
            int w = page.Width, h = page.Height;
            var bd = page.LockBits(new System.Drawing.Rectangle(0, 0, w, h), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            var px = new byte[bd.Stride * h];
            System.Runtime.InteropServices.Marshal.Copy(bd.Scan0, px, 0, px.Length);
            page.UnlockBits(bd);
            using (var tif = LT.Tiff.Open(path, "a") ?? throw new IOException("Can't open the TIFF " + path))
            {
                tif.SetField(LT.TiffTag.SUBFILETYPE, LT.FileType.PAGE);
                tif.SetField(LT.TiffTag.IMAGEWIDTH, w);
                tif.SetField(LT.TiffTag.IMAGELENGTH, h);
                tif.SetField(LT.TiffTag.SAMPLESPERPIXEL, 3);
                tif.SetField(LT.TiffTag.BITSPERSAMPLE, 8);
                tif.SetField(LT.TiffTag.PHOTOMETRIC, LT.Photometric.RGB);
                tif.SetField(LT.TiffTag.PLANARCONFIG, LT.PlanarConfig.CONTIG);
                tif.SetField(LT.TiffTag.COMPRESSION, SaveCompression == Compression.Deflate ? LT.Compression.ADOBE_DEFLATE
                    : SaveCompression == Compression.Lzw ? LT.Compression.LZW : SaveCompression == Compression.Jpeg ? LT.Compression.JPEG : LT.Compression.NONE);
                tif.SetField(LT.TiffTag.ROWSPERSTRIP, 16);
                tif.SetField(LT.TiffTag.XRESOLUTION, page.HorizontalResolution);
                tif.SetField(LT.TiffTag.YRESOLUTION, page.VerticalResolution);
                tif.SetField(LT.TiffTag.RESOLUTIONUNIT, LT.ResUnit.INCH);
                var row = new byte[w * 3];
                for (int y = 0; y < h; y++)
                {
                    // GDI+ rows are B, G, R.
                    for (int i = 0; i < row.Length; i += 3)
                    {
                        row[i] = px[y * bd.Stride + i + 2]; row[i + 1] = px[y * bd.Stride + i + 1]; row[i + 2] = px[y * bd.Stride + i];
                    }
                    tif.WriteScanline(row, y);
                }
                tif.WriteDirectory();
            }
        }

        // EMF: header, then per colour a solid brush, the null pen and one EMR_POLYPOLYGON16 of the
        // colour's runs (4-point rectangles, device pixels), then EOF.
        private static byte[] Emf(System.Drawing.Bitmap bmp)
        {
            int w = bmp.Width, h = bmp.Height;
            var runs = new Dictionary<int, List<int[]>>();
            // A run that repeats the one below it in the row above grows that rectangle.
            var open = new Dictionary<(int, int, int), int[]>();
            var bd = bmp.LockBits(new System.Drawing.Rectangle(0, 0, w, h), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            var row = new int[w];
            for (int y = 0; y < h; y++)
            {
                System.Runtime.InteropServices.Marshal.Copy(bd.Scan0 + y * bd.Stride, row, 0, w);
                var next = new Dictionary<(int, int, int), int[]>();
                for (int x = 0; x < w;)
                {
                    int c = row[x] & 0xF0F0F0, x0 = x;
                    while (x < w && (row[x] & 0xF0F0F0) == c) x++;
                    if (c == 0xF0F0F0) continue;
                    if (open.TryGetValue((x0, x, c), out var r)) r[3] = y + 1;
                    else
                    {
                        if (!runs.TryGetValue(c, out var list)) runs[c] = list = new List<int[]>();
                        list.Add(r = new[] { x0, y, x, y + 1 });
                    }
                    next[(x0, x, c)] = r;
                }
                open = next;
            }
            bmp.UnlockBits(bd);

            var ms = new MemoryStream();
            var bw = new BinaryWriter(ms);
            int records = 0;
            // EMR_HEADER: bounds and frame (0.01 mm), signature, version, size and record count
            // (set at the end), handles, device size in pixels and millimetres.
            double mmw = w * 25.4 / bmp.HorizontalResolution, mmh = h * 25.4 / bmp.VerticalResolution;
            foreach (int v in new[] { 1, 88, 0, 0, w - 1, h - 1, 0, 0, (int)(mmw * 100), (int)(mmh * 100), 0x464D4520, 0x10000, 0, 0 })
                bw.Write(v);
            bw.Write((short)2); bw.Write((short)0);
            foreach (int v in new[] { 0, 0, 0, w, h, (int)mmw, (int)mmh })
                bw.Write(v);
            records++;
            // EMR_SELECTOBJECT of the stock NULL_PEN.
            bw.Write(37); bw.Write(12); bw.Write(unchecked((int)0x80000008)); records++;
            foreach (var kv in runs)
            {
                int c = kv.Key | (kv.Key >> 4);
                // EMR_CREATEBRUSHINDIRECT into slot 1 (BS_SOLID, COLORREF 0x00BBGGRR), EMR_SELECTOBJECT.
                bw.Write(39); bw.Write(24); bw.Write(1); bw.Write(0); bw.Write(((c & 0xFF) << 16) | (c & 0xFF00) | ((c >> 16) & 0xFF)); bw.Write(0);
                bw.Write(37); bw.Write(12); bw.Write(1);
                records += 2;
                // EMR_POLYPOLYGON16, at most 8000 rectangles a record.
                for (int i = 0; i < kv.Value.Count; i += 8000)
                {
                    var part = kv.Value.GetRange(i, Math.Min(8000, kv.Value.Count - i));
                    bw.Write(91); bw.Write(32 + part.Count * 4 + part.Count * 16);
                    bw.Write(0); bw.Write(0); bw.Write(w - 1); bw.Write(h - 1);
                    bw.Write(part.Count); bw.Write(part.Count * 4);
                    foreach (var r in part) bw.Write(4);
                    foreach (var r in part)
                        foreach (var xy in new[] { r[0], r[1], r[2], r[1], r[2], r[3], r[0], r[3] })
                            bw.Write((short)xy);
                    records++;
                }
                // EMR_DELETEOBJECT of slot 1.
                bw.Write(40); bw.Write(12); bw.Write(1); records++;
            }
            // EMR_EOF.
            bw.Write(14); bw.Write(20); bw.Write(0); bw.Write(16); bw.Write(20); records++;
            bw.Flush();
            var data = ms.ToArray();
            BitConverter.GetBytes(data.Length).CopyTo(data, 48);
            BitConverter.GetBytes(records).CopyTo(data, 52);
            return data;
        }
    }

    public class XImage : IDisposable
    {
        private System.Drawing.Image m_Image;
        private Stream m_Stream;
        private string m_sFile;
        private int m_nFrame = 1;

        public void SetFile(string path)
        {
            Dispose();
            m_sFile = path;
            // Through a managed stream, which takes the host's path form (MONO_IOMAP) as well;
            // GDI+ reads the frames from it while the image lives.
            m_Stream = File.OpenRead(path);
            m_Image = System.Drawing.Image.FromStream(m_Stream);
        }

        public int FrameCount => m_Image.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page);

        public int Frame
        {
            get => m_nFrame;
            set { m_nFrame = value; m_Image.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, value - 1); }
        }

        public int Width => m_Image.Width;
        public int Height => m_Image.Height;
        // An image that records no resolution (GDI+ answers 0 for such a TIFF) answers 96 dpi.
        public double HRes => m_Image.HorizontalResolution > 0 ? m_Image.HorizontalResolution : 96;
        public double VRes => m_Image.VerticalResolution > 0 ? m_Image.VerticalResolution : 96;

        internal System.Drawing.Image Image => m_Image;

        public void Dispose() { m_Image?.Dispose(); m_Image = null; m_Stream?.Dispose(); m_Stream = null; }
    }

    public class Doc : IDisposable
    {
        internal PdfDocument Pdf = new PdfDocument();
        private PdfDocument m_Source;
        private int m_nPageNumber;
        private readonly Dictionary<int, PdfDictionary> m_Ids = new Dictionary<int, PdfDictionary>();
        private byte[] m_Snapshot;

        public Doc()
        {
            Rendering = new XRendering(this);
            MediaBox = new XRect("0 0 612 792");
            Rect = new XRect("0 0 612 792");
            CropBox = new XRect("0 0 612 792");
        }

        public XRect MediaBox { get; }
        public XRect Rect { get; }
        public XRect CropBox { get; }
        public XHtmlOptions HtmlOptions { get; } = new XHtmlOptions();
        public XRendering Rendering { get; }
        public XEncryption Encryption { get; } = new XEncryption();
        public XColor Color { get; } = new XColor();
        public XPoint Pos { get; } = new XPoint();
        public int Font { get; set; }
        public double FontSize { get; set; } = 10;
        public ObjectSoup ObjectSoup => new ObjectSoup(this);

        public int PageCount => Pdf.PageCount;

        public int PageNumber
        {
            get => m_nPageNumber;
            set
            {
                if (value < 1 || value > Pdf.PageCount) throw new ArgumentOutOfRangeException(nameof(value));
                m_nPageNumber = value;
                var p = Pdf.Pages[value - 1];
                MediaBox.String = Box(p.MediaBox);
                CropBox.String = p.Elements.ContainsKey("/CropBox") ? Box(p.CropBox) : MediaBox.String;
            }
        }

        private static string Box(PdfRectangle r) => string.Join(" ", new[] { r.X1, r.Y1, r.X2, r.Y2 }.Select(v => v.ToString(CultureInfo.InvariantCulture)));

        // Objects get IDs as they are first asked for.
        public int Root => Id(Pdf.Internals.Catalog);

        public int Page
        {
            get => m_nPageNumber > 0 ? Id(Pdf.Pages[m_nPageNumber - 1]) : 0;
            set
            {
                if (!m_Ids.TryGetValue(value, out var d) || !(d is PdfPage pg)) throw new ArgumentException("No page has ID " + value);
                PageNumber = Array.IndexOf(Pdf.Pages.Cast<PdfPage>().ToArray(), pg) + 1;
            }
        }

        private int Id(PdfDictionary d)
        {
            foreach (var kv in m_Ids)
                if (ReferenceEquals(kv.Value, d)) return kv.Key;
            int id = m_Ids.Count + 1;
            m_Ids[id] = d;
            return id;
        }

        private PdfDictionary Obj(int id) => m_Ids.TryGetValue(id, out var d) ? d : throw new ArgumentException("No object has ID " + id);

        // An entry that refers to another object answers that object's ID.
        public int GetInfoInt(int id, string type)
        {
            string key = type.StartsWith("/") ? type : "/" + type;
            var item = Obj(id).Elements[key];
            if (item is PdfReference r && r.Value is PdfDictionary d)
                return Id(d);
            return Obj(id).Elements.GetInteger(key);
        }

        public void SetInfo(int id, string type, int value)
        {
            string key = type.StartsWith("/") ? type : "/" + type;
            Obj(id).Elements.SetInteger(key, value);
            m_Snapshot = null;
        }

        // ID 0 carries rendering options (EmfDeviceName, RenderTextAsText): they only concern the renderer.
        public void SetInfo(int id, string type, string value)
        {
            if (id != 0) Obj(id).Elements.SetString(type.StartsWith("/") ? type : "/" + type, value);
        }

        public void Read(string path, XReadOptions options)
        {
            PdfDocument src;
            try
            {
                src = string.IsNullOrEmpty(options?.Password)
                    ? PdfReader.Open(path, PdfDocumentOpenMode.Import)
                    : PdfReader.Open(path, options.Password, PdfDocumentOpenMode.Import);
            }
            catch (PdfReaderException ex) when (ex.Message.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                throw new Exception("PDF password is incorrect.", ex);
            }
            m_Source = src;
            Pdf = new PdfDocument();
            foreach (var p in src.Pages)
                Pdf.AddPage(p);
            m_Ids.Clear();
            m_Snapshot = null;
            m_nPageNumber = Pdf.PageCount > 0 ? 1 : 0;
            if (m_nPageNumber > 0) PageNumber = 1;
        }

        // PDFsharp saves a document only once: the bytes are taken and the document is read back
        // for further changes (object IDs start anew).
        internal byte[] Snapshot()
        {
            if (m_Snapshot != null) return m_Snapshot;
            using (var ms = new MemoryStream())
            {
                Pdf.Save(ms, false);
                m_Snapshot = ms.ToArray();
            }
            Pdf = PdfReader.Open(new MemoryStream(m_Snapshot), PdfDocumentOpenMode.Modify);
            m_Ids.Clear();
            return m_Snapshot;
        }

        public int AddPage()
        {
            var p = Pdf.AddPage();
            p.Width = XUnit.FromPoint(MediaBox.Width);
            p.Height = XUnit.FromPoint(MediaBox.Height);
            p.MediaBox = new PdfRectangle(new XPoint2(MediaBox.Left, MediaBox.Bottom).P, new XPoint2(MediaBox.Right, MediaBox.Top).P);
            m_Snapshot = null;
            m_nPageNumber = Pdf.PageCount;
            return Id(p);
        }

        private struct XPoint2
        {
            public XPoint2(double x, double y) { P = new PdfSharp.Drawing.XPoint(x, y); }
            public PdfSharp.Drawing.XPoint P;
        }

        private PdfPage Current => m_nPageNumber > 0 ? Pdf.Pages[m_nPageNumber - 1] : throw new InvalidOperationException("No current page.");

        // Draws the source page into the current rectangle of the current page (Rect: PDF units,
        // origin at the bottom left).
        public int AddImageDoc(Doc src, int page, XRect rect, bool transparent = true)
        {
            var r = rect ?? Rect;
            using (var ms = new MemoryStream(src.Snapshot()))
            {
                using (var form = XPdfForm.FromStream(ms))
                {
                    form.PageNumber = page;
                    var dst = Current;
                    using (var gfx = XGraphics.FromPdfPage(dst))
                        gfx.DrawImage(form, new XRect2(r, dst.Height.Point).R);
                }
            }
            m_Snapshot = null;
            return Id(Current);
        }

        private struct XRect2
        {
            public XRect2(XRect r, double pageHeight) { R = new PdfSharp.Drawing.XRect(r.Left, pageHeight - r.Top, r.Width, r.Height); }
            public PdfSharp.Drawing.XRect R;
        }

        public int AddImageObject(XImage image, bool transparent)
        {
            using (var ms = new MemoryStream())
            {
                image.Image.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                ms.Position = 0;
                using (var img = PdfSharp.Drawing.XImage.FromStream(ms))
                {
                    var dst = Current;
                    using (var gfx = XGraphics.FromPdfPage(dst))
                        gfx.DrawImage(img, new XRect2(Rect, dst.Height.Point).R);
                }
            }
            m_Snapshot = null;
            return Id(Current);
        }

        public int AddImageUrl(string url) => throw new NotSupportedException("HTML capture is not available in this ABCpdf stand-in.");
        public bool Chainable(int id) => false;
        public int AddImageToChain(int id) => throw new NotSupportedException("HTML capture is not available in this ABCpdf stand-in.");

        public int AddFont(string name) => throw new NotSupportedException("Text drawing is not available in this ABCpdf stand-in.");
        public double MeasureText(string text) => throw new NotSupportedException("Text drawing is not available in this ABCpdf stand-in.");
        public int AddText(string text) => throw new NotSupportedException("Text drawing is not available in this ABCpdf stand-in.");

        public int FrameRect()
        {
            var dst = Current;
            var c = Color.String.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(int.Parse).ToArray();
            using (var gfx = XGraphics.FromPdfPage(dst))
                gfx.DrawRectangle(new XPen(PdfSharp.Drawing.XColor.FromArgb(c[0], c[1], c[2])), new XRect2(Rect, dst.Height.Point).R);
            return Id(dst);
        }

        // Keeps the listed pages (1-based, comma separated, repeats allowed) in that order.
        public void RemapPages(string pages)
        {
            var order = pages.Split(new[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(int.Parse).ToList();
            using (var ms = new MemoryStream(Snapshot()))
            {
                var src = PdfReader.Open(ms, PdfDocumentOpenMode.Import);
                Pdf = new PdfDocument();
                foreach (int n in order)
                    Pdf.AddPage(src.Pages[n - 1]);
            }
            m_Ids.Clear();
            m_Snapshot = null;
            if (Pdf.PageCount > 0) PageNumber = 1;
        }

        public string GetText(object type)
        {
            using (var pig = UglyToad.PdfPig.PdfDocument.Open(Snapshot()))
                return pig.GetPage(m_nPageNumber).Text;
        }

        public void Save(string path)
        {
            // As in ABCpdf the extension picks the format; XPS is a renderer's output.
            if (string.Equals(Path.GetExtension(path), ".xps", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException("This ABCpdf stand-in writes PDF only.");
            if (Encryption.Type != 0 && (Encryption.Password.Length > 0 || Encryption.OwnerPassword.Length > 0))
            {
                Pdf.SecurityHandler.UserPassword = Encryption.Password;
                Pdf.SecurityHandler.OwnerPassword = Encryption.OwnerPassword;
                if (Encryption.Method == CryptMethodType.AES)
                    Pdf.SecurityHandler.SetEncryptionToV4UsingAES(true);
                else
                    Pdf.SecurityHandler.SetEncryptionToV2With128Bits();
            }
            Pdf.Save(path);
        }

        internal PdfDocument Source => m_Source ?? Pdf;

        public void Dispose()
        {
            Pdf?.Dispose();
            m_Source?.Dispose();
        }
    }
}
