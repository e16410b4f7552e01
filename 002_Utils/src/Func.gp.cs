using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Utils
{
    /// <summary>
    /// The members of Func that GPInterfaceNET calls (gp's part of the class).
    /// </summary>
    public static partial class Func
    {
        public static void Swap<T>(ref T a, ref T b)
        {
            T t = a;
            a = b;
            b = t;
        }

        /// <summary>
        /// Copies the struct into a new unmanaged block; the caller frees it with Marshal.FreeHGlobal.
        /// </summary>
        public static IntPtr StructToPtr<T>(this T data) where T : struct
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(data));
            Marshal.StructureToPtr(data, ptr, false);
            return ptr;
        }

        public static PictureFormat ToPictureFormat(this FileType ft)
        {
            switch (ft)
            {
                case FileType.Jpeg: return PictureFormat.pfJPEG;
                case FileType.Tiff: return PictureFormat.pfTIFF;
                case FileType.Png: return PictureFormat.pfPNG;
                case FileType.Gif: return PictureFormat.pfGIF;
                case FileType.Bmp: return PictureFormat.pfBMP;
                case FileType.Dcx: return PictureFormat.pfDCX;
                case FileType.Pcx: return PictureFormat.pfPCX;
                case FileType.Tga: return PictureFormat.pfTGA;
                case FileType.Psd: return PictureFormat.pfPSD;
                case FileType.J2k: return PictureFormat.pfJ2K;
                case FileType.Jbig: return PictureFormat.pfJBIG;
                case FileType.Jbig2: return PictureFormat.pfJBG2;
                case FileType.Dicom: return PictureFormat.pfDCM;
                case FileType.CalsRaster: return PictureFormat.pfCALS;
                case FileType.Pdf: return PictureFormat.pfPDF;
                case FileType.Xps: return PictureFormat.pfXPS;
                case FileType.Wmf: return PictureFormat.pfWMF;
                case FileType.Hpgl: return PictureFormat.pfHPGL;
                default: return PictureFormat.pfUnknown;
            }
        }

        /// <summary>
        /// A palette entry or colour in 0xAARRGGBB form.
        /// </summary>
        public static Color ToSystemDrawingColor(uint argb)
        {
            return Color.FromArgb((int)argb);
        }
    }
}
