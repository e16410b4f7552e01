// Stand-in for the object level of Pdfium.Net SDK (Patagames.Pdf.Net.BasicTypes and the native calls
// CaldaZa's CPDFiumCommon makes; the SDK is not served). PDF objects (numbers, names, strings,
// arrays, dictionaries, streams, indirect references) live in memory in each document's indirect
// list; the cross-reference table and the reference collection are worked out from that list.
// Handles stand for the managed objects. FPDF_GenerateContentToStream writes the PDF content
// operators of text and path objects into the stream; FPDFPageObj_GetBBox answers their bounding
// boxes. Bitmaps are System.Drawing bitmaps. Objects built here are not written into a saved file.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using Patagames.Pdf.Enums;
using Patagames.Pdf.Net;
using Patagames.Pdf.Net.BasicTypes;

namespace Patagames.Pdf.Enums
{
    public enum PageRotate { Normal = 0, Rotate90 = 1, Rotate180 = 2, Rotate270 = 3 }

    [Flags]
    public enum RenderFlags { None = 0, FPDF_ANNOT = 0x01, FPDF_LCD_TEXT = 0x02, FPDF_NO_NATIVETEXT = 0x04, FPDF_GRAYSCALE = 0x08, FPDF_RENDER_LIMITEDIMAGECACHE = 0x200, FPDF_RENDER_FORCEHALFTONE = 0x400, FPDF_PRINTING = 0x800 }

    public enum AppearanceStreamModes { Normal = 0, Rollover = 1, Down = 2 }

    public enum FillModes { None = 0, Alternate = 1, Winding = 2 }

    [Flags]
    public enum PathPointFlags { CloseFigure = 1, LineTo = 2, BezierTo = 4, MoveTo = 6 }

    // The low byte is the bits per pixel, as in Pdfium.
    public enum BitmapFormats { FXDIB_Invalid = 0, FXDIB_1bppRgb = 0x001, FXDIB_8bppRgb = 0x008, FXDIB_Rgb = 0x018, FXDIB_Rgb32 = 0x020, FXDIB_1bppMask = 0x101, FXDIB_8bppMask = 0x108, FXDIB_Argb = 0x220 }

    public enum FontStockNames
    {
        Courier, CourierBold, CourierBoldOblique, CourierOblique, Helvetica, HelveticaBold, HelveticaBoldOblique, HelveticaOblique,
        TimesRoman, TimesBold, TimesBoldItalic, TimesItalic, Symbol, ZapfDingbats, Arial, ArialBold, ArialBoldOblique, ArialOblique
    }
}

namespace Patagames.Pdf
{
    public class FS_MATRIX
    {
        public float a, b, c, d, e, f;
        public FS_MATRIX() { }
        public FS_MATRIX(float a, float b, float c, float d, float e, float f) { this.a = a; this.b = b; this.c = c; this.d = d; this.e = e; this.f = f; }
        public void SetIdentity() { a = 1; b = 0; c = 0; d = 1; e = 0; f = 0; }
    }

    public struct FS_PATHPOINTF
    {
        public FS_PATHPOINTF(float x, float y, PathPointFlags flags) { X = x; Y = y; Flags = flags; }
        public float X { get; set; }
        public float Y { get; set; }
        public PathPointFlags Flags { get; set; }
    }

    // Handles stand for managed objects in the calls the SDK makes through native handles.
    internal static class Handles
    {
        private static readonly Dictionary<IntPtr, object> s_Objects = new Dictionary<IntPtr, object>();
        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<object, object> s_Ids = new System.Runtime.CompilerServices.ConditionalWeakTable<object, object>();
        private static long s_nNext = 0x1000;

        public static IntPtr Of(object o)
        {
            lock (s_Objects)
            {
                var id = (IntPtr)s_Ids.GetValue(o, _ => (object)new IntPtr(++s_nNext));
                s_Objects[id] = o;
                return id;
            }
        }

        public static T Get<T>(IntPtr h) where T : class
        {
            lock (s_Objects)
                return s_Objects.TryGetValue(h, out var o) ? o as T : null;
        }
    }

    public static class Pdfium
    {
        public static bool FPDFPageObj_GetBBox(IntPtr pageObject, FS_MATRIX matrix, out float left, out float bottom, out float right, out float top)
        {
            var box = Handles.Get<PdfPageObject>(pageObject)?.Box ?? throw new ArgumentException("Not a page object handle.");
            left = box.left; bottom = box.bottom; right = box.right; top = box.top;
            return true;
        }

        // Writes the content operators of the collection's objects into the stream's data.
        public static bool FPDF_GenerateContentToStream(IntPtr document, IntPtr objects, IntPtr stream, IntPtr reserved)
        {
            var coll = Handles.Get<PdfPageObjectsCollection>(objects) ?? throw new ArgumentException("Not an objects collection handle.");
            var strm = Handles.Get<PdfTypeStream>(stream) ?? throw new ArgumentException("Not a stream handle.");
            var fonts = new List<PdfFont>();
            string content = string.Concat(coll.Select(o => o.Content(f => { if (!fonts.Contains(f)) fonts.Add(f); return "F" + (fonts.IndexOf(f) + 1); })));
            strm.SetContent(System.Text.Encoding.ASCII.GetBytes(content));
            return true;
        }
    }
}

namespace Patagames.Pdf.Net
{
    public class PdfBitmap : IDisposable
    {
        public PdfBitmap(int width, int height, BitmapFormats format, IntPtr scan0, int stride)
        {
            var pf = format == BitmapFormats.FXDIB_1bppRgb ? PixelFormat.Format1bppIndexed
                   : format == BitmapFormats.FXDIB_8bppRgb ? PixelFormat.Format8bppIndexed
                   : format == BitmapFormats.FXDIB_Rgb ? PixelFormat.Format24bppRgb
                   : format == BitmapFormats.FXDIB_Rgb32 ? PixelFormat.Format32bppRgb : PixelFormat.Format32bppArgb;
            using (var view = new Bitmap(width, height, stride, pf, scan0))
                Image = new Bitmap(view);
        }

        public PdfBitmap(int width, int height, bool useAlphaChannel, bool isUseAsDc = false)
        {
            Image = new Bitmap(width, height, useAlphaChannel ? PixelFormat.Format32bppArgb : PixelFormat.Format32bppRgb);
        }

        public Bitmap Image { get; private set; }

        // ARGB entries of an indexed bitmap's palette.
        public int[] Palette
        {
            get => Image.Palette.Entries.Select(c => c.ToArgb()).ToArray();
            set
            {
                var pal = Image.Palette;
                for (int i = 0; i < Math.Min(value.Length, pal.Entries.Length); i++)
                    pal.Entries[i] = Color.FromArgb(value[i]);
                Image.Palette = pal;
            }
        }

        public int Width => Image.Width;
        public int Height => Image.Height;

        public void FillRect(int left, int top, int width, int height, FS_COLOR color)
        {
            using (var g = Graphics.FromImage(Image))
            using (var b = new SolidBrush(Color.FromArgb(color.A, color.R, color.G, color.B)))
                g.FillRectangle(b, left, top, width, height);
        }

        public void Dispose() { Image?.Dispose(); Image = null; }
    }
}

namespace Patagames.Pdf.Net.BasicTypes
{
    public abstract class PdfTypeBase
    {
        public IntPtr Handle => Handles.Of(this);
        public virtual T As<T>() where T : PdfTypeBase => (T)this;
    }

    public class PdfTypeNumber : PdfTypeBase
    {
        public float FloatValue { get; private set; }
        public static PdfTypeNumber Create(float value) => new PdfTypeNumber { FloatValue = value };
        public static PdfTypeNumber Create(int value) => new PdfTypeNumber { FloatValue = value };
    }

    public class PdfTypeName : PdfTypeBase
    {
        public string Value { get; private set; }
        public static PdfTypeName Create(string value) => new PdfTypeName { Value = value };
    }

    public class PdfTypeString : PdfTypeBase
    {
        public string UnicodeString { get; private set; }
        public static PdfTypeString Create(string value, bool isUnicode = false, bool isHex = false) => new PdfTypeString { UnicodeString = value };
    }

    public class PdfTypeIndirect : PdfTypeBase
    {
        internal PdfTypeIndirect(PdfIndirectList list, int number) { List = list; Number = number; }
        internal PdfIndirectList List { get; }
        public int Number { get; }
        public PdfTypeBase Direct => List[Number];
        public override T As<T>() => Direct?.As<T>();
    }

    public class PdfTypeArray : PdfTypeBase, IEnumerable<PdfTypeBase>
    {
        private readonly List<PdfTypeBase> m_Items = new List<PdfTypeBase>();
        public static PdfTypeArray Create() => new PdfTypeArray();
        public int Count => m_Items.Count;
        public PdfTypeBase this[int index] { get => m_Items[index]; set => m_Items[index] = value; }
        public void Add(PdfTypeBase item) => m_Items.Add(item);
        public void RemoveAt(int index) => m_Items.RemoveAt(index);
        public void AddIndirect(PdfIndirectList list, PdfTypeBase item) => m_Items.Add(new PdfTypeIndirect(list, list.NumberOf(item)));
        public IEnumerator<PdfTypeBase> GetEnumerator() => m_Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class PdfTypeDictionary : PdfTypeBase
    {
        private readonly Dictionary<string, PdfTypeBase> m_Items = new Dictionary<string, PdfTypeBase>();
        public static PdfTypeDictionary Create() => new PdfTypeDictionary();
        // A copy, so that entries can be removed while the keys are walked.
        public ICollection<string> Keys => m_Items.Keys.ToList();
        public int Count => m_Items.Count;
        public PdfTypeBase this[string key] { get => m_Items.TryGetValue(key, out var v) ? v : null; set => m_Items[key] = value; }
        public bool ContainsKey(string key) => m_Items.ContainsKey(key);
        public bool Remove(string key) => m_Items.Remove(key);
        public void SetIndirectAt(string key, PdfIndirectList list, int number) => m_Items[key] = new PdfTypeIndirect(list, number);
        public void SetRectAt(string key, FS_RECTF rect)
        {
            var arr = PdfTypeArray.Create();
            foreach (var v in new[] { rect.left, rect.bottom, rect.right, rect.top }) arr.Add(PdfTypeNumber.Create(v));
            m_Items[key] = arr;
        }
        internal IEnumerable<PdfTypeBase> Values => m_Items.Values;
    }

    public class PdfTypeStream : PdfTypeBase
    {
        public static PdfTypeStream Create() => new PdfTypeStream();
        public PdfTypeDictionary Dictionary { get; private set; } = PdfTypeDictionary.Create();
        public byte[] DecodedData { get; private set; } = new byte[0];
        public void InitEmpty() { Dictionary = PdfTypeDictionary.Create(); DecodedData = new byte[0]; }
        internal void SetContent(byte[] data) { DecodedData = data; Dictionary["Length"] = PdfTypeNumber.Create(data.Length); }
    }

    public class PdfIndirectList : IEnumerable<KeyValuePair<int, PdfTypeBase>>
    {
        private readonly SortedDictionary<int, PdfTypeBase> m_Objects = new SortedDictionary<int, PdfTypeBase>();
        public static PdfIndirectList FromPdfDocument(PdfDocument doc) => doc.Objects;
        public PdfTypeBase this[int number] => m_Objects.TryGetValue(number, out var o) ? o : null;
        public int Count => m_Objects.Count;

        public int Add(PdfTypeBase obj)
        {
            int n = NumberOf(obj, false);
            if (n > 0) return n;
            n = m_Objects.Count == 0 ? 1 : m_Objects.Keys.Max() + 1;
            m_Objects[n] = obj;
            return n;
        }

        public bool Remove(int number) => m_Objects.Remove(number);

        internal int NumberOf(PdfTypeBase obj, bool add = true)
        {
            foreach (var kv in m_Objects)
                if (ReferenceEquals(kv.Value, obj)) return kv.Key;
            return add ? Add(obj) : 0;
        }

        public IEnumerator<KeyValuePair<int, PdfTypeBase>> GetEnumerator() => m_Objects.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class PdfCrossRefItem
    {
        internal PdfCrossRefItem(int number) { ObjectNumber = number; }
        public int ObjectNumber { get; }
    }

    // One entry for each object of the document's indirect list.
    public class PdfCrossReferenceTable : IEnumerable<PdfCrossRefItem>
    {
        private readonly PdfIndirectList m_List;
        private PdfCrossReferenceTable(PdfIndirectList list) { m_List = list; }
        public static PdfCrossReferenceTable FromPdfDocument(PdfDocument doc) => new PdfCrossReferenceTable(doc.Objects);
        public int Count => m_List.Count;
        public bool Remove(int number) => m_List.Remove(number);
        public IEnumerator<PdfCrossRefItem> GetEnumerator() => m_List.Select(kv => new PdfCrossRefItem(kv.Key)).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class REFOBJ
    {
        internal REFOBJ(int number, PdfTypeBase referTo) { ObjectNumber = number; ReferTo = referTo; }
        public int ObjectNumber { get; }
        public PdfTypeBase ReferTo { get; }
        public List<PdfTypeBase> ReferredBy { get; } = new List<PdfTypeBase>();
    }

    // The indirect references found in the document's objects, by the number they refer to; each
    // lists the array or dictionary it stands in.
    public class PdfRefObjectsCollection : IEnumerable<REFOBJ>
    {
        private readonly Dictionary<int, REFOBJ> m_Refs = new Dictionary<int, REFOBJ>();

        public static PdfRefObjectsCollection FromPdfDocument(PdfDocument doc)
        {
            var res = new PdfRefObjectsCollection();
            foreach (var kv in doc.Objects)
                res.Walk(doc.Objects, kv.Value);
            return res;
        }

        private void Walk(PdfIndirectList list, PdfTypeBase obj)
        {
            IEnumerable<PdfTypeBase> children = obj is PdfTypeArray a ? a : obj is PdfTypeDictionary d ? d.Values
                : obj is PdfTypeStream s ? s.Dictionary.Values : Enumerable.Empty<PdfTypeBase>();
            foreach (var c in children)
            {
                if (c is PdfTypeIndirect ind)
                {
                    if (!m_Refs.TryGetValue(ind.Number, out var r))
                        m_Refs[ind.Number] = r = new REFOBJ(ind.Number, list[ind.Number]);
                    r.ReferredBy.Add(obj);
                }
                else
                    Walk(list, c);
            }
        }

        public REFOBJ GetBy(int number) => m_Refs.TryGetValue(number, out var r) ? r : null;
        public IEnumerator<REFOBJ> GetEnumerator() => m_Refs.Values.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
