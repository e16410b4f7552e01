/*
 * Carries one page's pixels: Data is the managed buffer, Scan0 its pinned address and gch the pin
 * that holds it in place. Clear, Dispose and the finalizer each release the pin at most once and
 * null gch, after which Scan0 no longer points at fixed memory.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing.Imaging;

namespace GPInterfaceNET
{
    public class GpBitmapData : IDisposable
    {
        public Int32 Width { get; set; }
        public Int32 Height { get; set; }
        public Int32 Stride { get; set; }
        public PixelFormat PixelFormat { get; set; }
        public byte[] Data { get; set; }

        public IntPtr Scan0 { get; set; } = IntPtr.Zero;

        public GCHandle? gch;

        ~GpBitmapData()
        {
            Dispose(false);
        }

        public void Clear()
        {
            if (gch?.IsAllocated == true)
            {
                gch?.Free();
                gch = null;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            Clear();
        }
    }
}
