/*
 * Owns one native image handle and turns each operation into a GPInterface.ProcessImage call with
 * a task id and its data struct, returning the native result code. Create obtains the handle and
 * has to come before any other operation. Clear destroys the handle and drops the callback holder,
 * and Dispose and the finalizer both go through Clear. Image details from GetInfo are cached in
 * iinfo, where a zero width marks the cache as stale. Operations that can change size, page or
 * pixel type reset the cache, so the next Info, Width or Height read fetches it again.
 */
using System;
using System.Runtime.InteropServices;
using Utils;
using System.Drawing.Imaging;

namespace GPInterfaceNET
{
    public class GPImageWrapper : IDisposable
    {
        private IntPtr image = IntPtr.Zero;
        /// <summary>
        /// A width of IntPtr.Zero marks the cache as stale, and RefreshInfo tests only this field.
        /// </summary>
        private GPInterface.Data_GetInfo iinfo = new GPInterface.Data_GetInfo() { width = IntPtr.Zero };

        /// <summary>
        /// Built on the first SetCallback and disposed by Clear.
        /// </summary>
        private UnmanagedCallbackHolder<GPInterface.GPCallback> cbh = null;

        public IntPtr Handle
        {
            get { return image; }
        }

        public GPImageWrapper()
        { }

        private void InvalidateInfo()
        {
            iinfo.width = IntPtr.Zero;
        }

        /// <summary>
        /// The native result code is ignored. If no struct comes back, the cache stays stale, Width
        /// reads 0 and the next access tries again.
        /// </summary>
        private void RefreshInfo()
        {
            if (iinfo.width == IntPtr.Zero)
            {
                object o;
                var retc = GPInterface.ProcessImage(image, GPInterface.TaskId.GetInfo, iinfo, out o);
                if (o != null)
                {
                    iinfo = (GPInterface.Data_GetInfo)o;
                }
            }
        }

        public GPInterface.Data_GetInfo Info
        {
            get
            {
                RefreshInfo();
                return iinfo;
            }
        }

        public int Width
        {
            get
            {
                // An empty wrapper reports 0 without calling into native code.
                if (IsEmpty())
                {
                    return 0;
                }
                RefreshInfo();
                return (int)iinfo.width;
            }
        }

        public int Height
        {
            get
            {
                if (IsEmpty())
                {
                    return 0;
                }
                RefreshInfo();
                return (int)iinfo.height;
            }
        }

        //------------------- public methods ------------------
        public ERetcode Create()
        {
            // Clear runs first, so calling Create again releases the previous handle, callback and
            // cached info.
            Clear();
            return GPInterface.CreateImage(out image);
        }

        /// <summary>
        /// Builds a blank canvas: a handle from Create, then CreateFromMemoryPixmap with a pixmap
        /// that gives only size and pixel type, since scan0 is zero, plus backgroundColor.
        /// </summary>
        public ERetcode Create(Int32 width, Int32 height, PixelFormat pf, ulong backgroundColor = 0)
        {
            var retc = this.Create();
            if (retc != 0)
            {
                return retc;
            }
            var p = new GPInterface.Data_CreateImage()
            {
                mpx = new GPInterface.Data_MemoryPixmap()
                {
                    width = width,
                    height = height,
                    stride = -1,
                    pixelType = (UInt32)GPInterface.PixelFormat2PixelType(pf),
                    scan0 = IntPtr.Zero
                },
                backgroundColor = backgroundColor
            };
            object o_result;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.CreateFromMemoryPixmap, p, out o_result);
        }

        public Boolean IsEmpty()
        {
            return image == IntPtr.Zero;
        }

        public ERetcode SetCallback(GPInterface.GPCallback clbFun, object clbParam)
        {
            // Only the first call builds the holder. Later calls register the same holder again,
            // so their clbFun and clbParam go unused until Clear disposes it.
            if (cbh == null)
            {
                cbh = new UnmanagedCallbackHolder<GPInterface.GPCallback>(clbFun, clbParam);
            }

            var p = new GPInterface.Data_SetCallback()
            {
                clbFun = cbh.Callback,
                clbParam = cbh.Pointer
            };

            object dummy;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.SetCallback, p, out dummy);
        }

        public void Clear()
        {
            // DestroyImage takes no task data. The handle is zeroed afterwards, so a second Clear
            // skips this step.
            if (image != IntPtr.Zero)
            {
                object dummy;
                GPInterface.ProcessImage(image, GPInterface.TaskId.DestroyImage, null, out dummy);
                image = IntPtr.Zero;
            }

            if (cbh != null)
            {
                cbh.Dispose();
                cbh = null;
            }

            InvalidateInfo();
        }

        //----------------- interface implementation --------------

        ~GPImageWrapper()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// disposing is not consulted, so the finalizer path destroys the native image the same way
        /// as Dispose.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            Clear();
        }
        //---------------- end interface implementation ------------

        //------------------- io ------------------
        public ERetcode LoadFromFile(string filepath)
        {
            // The cache is reset before loading, since the new file brings its own size and page
            // count.
            InvalidateInfo();

            var data = new GPInterface.Data_LoadFromFile(filepath);
            object dummy;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.LoadFromFile, data, out dummy);
        }

        public ERetcode SeekToPage(Int32 pageIndex)
        {
            InvalidateInfo();

            GPInterface.Data_SeekToPage p = new GPInterface.Data_SeekToPage(pageIndex);
            object dummy;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.SeekToPage, p, out dummy);
        }

        /// <summary>
        /// Output settings come from the Image section, with a default for each key. An exception
        /// anywhere inside leaves retval at rc_UndefinedError, or at the native code if it struck
        /// after the call.
        /// </summary>
        public ERetcode SaveToFile(IniFile ini)
        {
            IntPtr MemoryPointer = IntPtr.Zero;
            ERetcode retval = ERetcode.rc_UndefinedError;
            try
            {
                var p = new GPInterface.Data_SaveToFile(ini.GetString("Image", "OutFilepath"))
                {
                    pictureFormat = (UInt64)((FileType)ini.GetInt("Image", "PictureFormat", 901)).ToPictureFormat(),
                    pixelType = (UInt32)ini.GetInt("Image", "PixelType", 50397960),
                    xres = (float)ini.GetFloat("Image", "XRes", 92M),
                    yres = (float)ini.GetFloat("Image", "YRes", 92M),
                    dither = (byte)(ini.GetBool("Image", "Dithering", true) ? 1 : 0),
                    appendToFile = (byte)(ini.GetBool("Image", "Append", false) ? 1 : 0),
                };

                // Only JPEG and TIFF attach a format details block; other formats add none here.
                switch ((PictureFormat)p.pictureFormat)
                {
                    case PictureFormat.pfJPEG:
                        p.formatDetails = new GPInterface.JPEG_Details(192) { quality = ini.GetInt("Image", "JpegQuality", 85) }.StructToPtr();
                        break;
                    case PictureFormat.pfTIFF:
                        p.formatDetails = new GPInterface.TIFF_Details(ini.GetInt("Image", "TiffCompression", 8)).StructToPtr();
                        break;
                    default:
                        break;
                }
                // The details pointer is copied out so finally can release it with FreeHGlobal
                // after the save, whether it succeeded or threw; a zero pointer is skipped.
                MemoryPointer = p.formatDetails;

                object dummy;
                retval = GPInterface.ProcessImage(image, GPInterface.TaskId.SaveToFile, p, out dummy);
            }
            catch
            { }
            finally
            {
                if (MemoryPointer != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(MemoryPointer);
                }
            }
            return retval;
        }
        //------------- scale ---------------
        public ERetcode Scale(int width, int height)
        {
            InvalidateInfo();

            GPInterface.Data_Scale p = new GPInterface.Data_Scale(width, height);

            object dummy;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.Scale, p, out dummy);
        }

        //------------- draw ---------------
        public ERetcode FillColor(ulong fillColor)
        {
            // Sends a Fill painter command with fillColor as the brush. Size and type stay as they
            // are, so the info cache is left alone.
            var pnt = new GPInterface.Data_Painter()
            {
                cmd = GPInterface.PainterCommand.Fill,
                brushColor = fillColor,
            };

            object dummy;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.Painter, pnt, out dummy);
        }

        //------------- convert colors ---------------
        public ERetcode GetPageBitmapData(out GpBitmapData pageBd)
        {
            // Reads the whole current page, in the image's own pixel type, into a pinned managed
            // buffer. On success the pin passes to the returned GpBitmapData, which must be
            // disposed to release it. On failure the pin is freed here and pageBd stays null.
            pageBd = null;
            var drt = new GPInterface.Data_GetRawTile();

            drt.mpx.width = Width;
            drt.mpx.height = Height;
            drt.mpx.stride = (int)GPInterface.GetLineBytes(drt.mpx.width, (PixelType)Info.pixelType, true);
            drt.mpx.pixelType = Info.pixelType;
            byte[] data = new byte[drt.mpx.stride * drt.mpx.height];
            GCHandle gch = GCHandle.Alloc(data, GCHandleType.Pinned);
            drt.mpx.scan0 = gch.AddrOfPinnedObject();


            ERetcode retc;
            object p;
            retc = GPInterface.ProcessImage(Handle, GPInterface.TaskId.GetRawTile, drt, out p);
            if (retc != 0)
            {
                if (gch.IsAllocated)
                {
                    gch.Free();
                }
                return retc;
            }
            pageBd = new GpBitmapData()
            {
                Width = Width,
                Height = Height,
                Stride = drt.mpx.stride,
                PixelFormat = GPInterface.PixelType2PixelFormat((PixelType)Info.pixelType),
                Scan0 = drt.mpx.scan0,
                Data = data,
                gch = gch,
            };

            return retc;
        }

        public ERetcode ConvertColorspace(PixelFormat pf)
        {
            // The pixel type changes, so the cache is reset first.
            InvalidateInfo();
            var p = new GPInterface.Data_ConvertColorspace(GPInterface.PixelFormat2PixelType(pf));
            object dummy;
            return GPInterface.ProcessImage(Handle, GPInterface.TaskId.ConvertColorspace, p, out dummy);
        }
    }
}
