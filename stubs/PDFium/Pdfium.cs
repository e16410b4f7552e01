// Binding to PDFium's native library (package bblanchon.PDFium.Linux), used by the ABCpdf and
// Pdfium.Net stand-ins to render PDF pages: a page of a PDF held in memory is drawn into a
// System.Drawing bitmap (32, 24 or 8 bits per pixel) at a given place and size.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace PDFiumRender
{
    public static class Pdfium
    {
        // FPDF_RenderPageBitmap flags.
        public const int Annotations = 0x01, Grayscale = 0x08, Printing = 0x800;

        private const string Lib = "pdfium.dll";
        [DllImport(Lib)] private static extern void FPDF_InitLibrary();
        [DllImport(Lib)] private static extern IntPtr FPDF_LoadMemDocument(IntPtr data, int size, string password);
        [DllImport(Lib)] private static extern void FPDF_CloseDocument(IntPtr doc);
        [DllImport(Lib)] private static extern int FPDF_GetPageCount(IntPtr doc);
        [DllImport(Lib)] private static extern IntPtr FPDF_LoadPage(IntPtr doc, int index);
        [DllImport(Lib)] private static extern void FPDF_ClosePage(IntPtr page);
        [DllImport(Lib)] private static extern IntPtr FPDFBitmap_CreateEx(int width, int height, int format, IntPtr firstScan, int stride);
        [DllImport(Lib)] private static extern void FPDFBitmap_Destroy(IntPtr bitmap);
        [DllImport(Lib)] private static extern void FPDF_RenderPageBitmap(IntPtr bitmap, IntPtr page, int x, int y, int width, int height, int rotate, int flags);

        private static readonly object s_Lock = new object();
        private static bool s_bInit;

        // Draws page pageIndex (0-based) of the PDF in pdf into target at (x, y), width x height pixels,
        // turned by rotate quarter turns clockwise. Pixels the page leaves unpainted keep their value.
        public static void RenderInto(Bitmap target, byte[] pdf, int pageIndex, int x, int y, int width, int height, int rotate, int flags)
        {
            int format = target.PixelFormat == PixelFormat.Format32bppArgb ? 4
                       : target.PixelFormat == PixelFormat.Format32bppRgb ? 3
                       : target.PixelFormat == PixelFormat.Format24bppRgb ? 2
                       : target.PixelFormat == PixelFormat.Format8bppIndexed ? 1
                       : throw new NotSupportedException("PDFium renders into 8, 24 or 32 bits per pixel, not " + target.PixelFormat);
            lock (s_Lock)
            {
                if (!s_bInit) { FPDF_InitLibrary(); s_bInit = true; }
                var pin = GCHandle.Alloc(pdf, GCHandleType.Pinned);
                IntPtr doc = IntPtr.Zero, page = IntPtr.Zero;
                try
                {
                    doc = FPDF_LoadMemDocument(pin.AddrOfPinnedObject(), pdf.Length, null);
                    if (doc == IntPtr.Zero) throw new ArgumentException("PDFium could not read the document.");
                    if (pageIndex < 0 || pageIndex >= FPDF_GetPageCount(doc)) throw new ArgumentOutOfRangeException(nameof(pageIndex));
                    page = FPDF_LoadPage(doc, pageIndex);
                    var bd = target.LockBits(new Rectangle(0, 0, target.Width, target.Height), ImageLockMode.ReadWrite, target.PixelFormat);
                    try
                    {
                        IntPtr bmp = FPDFBitmap_CreateEx(target.Width, target.Height, format, bd.Scan0, bd.Stride);
                        FPDF_RenderPageBitmap(bmp, page, x, y, width, height, rotate, flags);
                        FPDFBitmap_Destroy(bmp);
                    }
                    finally { target.UnlockBits(bd); }
                }
                finally
                {
                    if (page != IntPtr.Zero) FPDF_ClosePage(page);
                    if (doc != IntPtr.Zero) FPDF_CloseDocument(doc);
                    pin.Free();
                }
            }
        }

        // The page drawn on white, width x height pixels.
        public static Bitmap Render(byte[] pdf, int pageIndex, int width, int height, int flags)
        {
            var bmp = new Bitmap(Math.Max(1, width), Math.Max(1, height), PixelFormat.Format32bppArgb);
            using (var g = Graphics.FromImage(bmp))
                g.Clear(Color.White);
            RenderInto(bmp, pdf, pageIndex, 0, 0, bmp.Width, bmp.Height, 0, flags);
            return bmp;
        }
    }
}
