using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace GPInterfaceNET
{
    using System.Drawing;
    using System.Drawing.Imaging;
    using Utils;

    /// <summary>
    /// Static bridge to the native graphics library. Every struct below is copied byte for byte
    /// into unmanaged memory, so field order, field types and Pack = 1 must match the native
    /// declarations exactly.
    /// </summary>
    public static class GPInterface
    {
        #region unmanaged::GraphicsPrimitivesLib
        #region enums
        // Public

        /// <summary>
        /// Types of tasks for <see cref="ProcessImage(IntPtr, TaskId, object, out object)"/> method
        /// </summary>
        public enum TaskId
        {
            /// <summary>
            /// The numeric value of each member is passed to the native side as the task code.
            /// Members must not be reordered, and new ones must go at the end, or every later task
            /// id shifts.
            /// </summary>
            DestroyImage,

            GetInfo,
            ImageSettings,

            Undo,
            CanUndo,

            Redo,
            CanRedo,

            ClearHistory,

            CreateFromMemoryPixmap,
            LoadFromFile,

            SeekToPage,

            SaveToFile,

            GetRawTile,
            GetTile,

            SetRawTile,
            ConvertColorspace,
            PageOperation,
            Scale,
            Rotate,
            Mirror,
            CropSizeTo,
            ReplaceColor,
            InsertImage,
            AddWatermark,

            SetCallback,

            Painter,
        }

        /// <summary>
        /// Commands for <see cref="Data_Painter"/>
        /// </summary>
        public enum PainterCommand
        {
            /// <summary>
            /// The numeric value is marshalled as the cmd field of Data_Painter, so the order of
            /// members is significant.
            /// </summary>
            Fill,
            DrawRectangle,
        }

        // Internal

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_IOData
        {
            /// <summary>
            /// Marshalled as a pointer to a native string. With CharSet.Unicode the string is
            /// UTF-16, and it only needs to live for the duration of one ProcessImage call.
            /// </summary>
            [MarshalAs(UnmanagedType.LPTStr)]
            public string filepath; // path to file; NULL if preloaded in memory file (JPEG, PNG, etc)
            public IntPtr buffer; // buffer for load from memory; NULL for load from file
            /// <summary>
            /// UIntPtr follows the native pointer width, so this field is 4 bytes in a 32-bit
            /// process and 8 bytes in a 64-bit one, and the struct size differs between the two.
            /// </summary>
            public UIntPtr bufferSize; // buffer size for load from memory; 0 if filepath is not NULL
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_Metadata
        {
            public IntPtr exif;
            public int exifSize;
            public IntPtr icc;
            public int iccSize;
            public IntPtr iptc;
            public int iptcSize;
            public IntPtr xmp;
            public int xmpSize;
            public bool expandBinaryToReadable;

            /// <summary>
            /// A struct can't have a parameterless constructor here, so callers run Init explicitly
            /// to start with no metadata blocks and zero sizes.
            /// </summary>
            public void Init()
            {
                this.exif = IntPtr.Zero;
                this.exifSize = 0;
                this.icc = IntPtr.Zero;
                this.iccSize = 0;
                this.iptc = IntPtr.Zero;
                this.iptcSize = 0;
                this.xmp = IntPtr.Zero;
                this.xmpSize = 0;
                this.expandBinaryToReadable = false;
            }
        }

        /// <summary>
        /// Input and output for LoadFromFile: pictureFormat and pages are filled in by the native
        /// side and are only visible in the structure that ProcessImage hands back.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_LoadFromFile
        {
            public Data_IOData io;
            public UInt64 loadAsFormat;
            public Int32 sampleDepthBehavior;
            public UInt64 backgroundColor;

            public Int32 colorProfileAction; // 0-no action, 2-assign, 3-convert
            public IntPtr colorProfile;
            public UIntPtr colorProfileSize;

            public UInt64 pictureFormat; // when image was loaded
            public Int32 pages; // number of pages for page-oriented pictures

            /// <summary>
            /// Every field is assigned, as a struct constructor requires. pictureFormat starts at
            /// UInt64.MaxValue so that a value the load never set can be told apart from a real
            /// format.
            /// </summary>
            public Data_LoadFromFile(string filepath)
            {
                this.io = new Data_IOData { filepath = filepath };
                this.loadAsFormat = 0;
                this.sampleDepthBehavior = 0;
                this.backgroundColor = ulong.MaxValue; // opaque white
                this.colorProfileAction = 0;
                this.colorProfile = IntPtr.Zero;
                this.colorProfileSize = UIntPtr.Zero;
                this.pages = 0;
                this.pictureFormat = UInt64.MaxValue;
            }
        }

        /// <summary>
        /// Settings for SaveToFile. The formatDetails pointer is owned by the caller and must stay
        /// valid until the SaveToFile call returns.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_SaveToFile
        {
            public Data_IOData io;
            public UInt64 firstPage;
            public UInt64 pagesNumber;
            public UInt64 insertAtPos;
            public UInt64 pictureFormat;
            public UInt32 pixelType;
            public float xres;
            public float yres;
            public byte dither;
            public byte appendToFile;
            public byte createThumbnail;
            public IntPtr formatDetails;
            public Data_Metadata meta;

            public Data_SaveToFile(string filepath)
            {
                this.io = new Data_IOData { filepath = filepath };
                this.firstPage = 0;
                // UInt64.MaxValue for pagesNumber and insertAtPos is used as "not limited /
                // default position"; SaveToFileViaGP overrides pagesNumber to 1 for each frame.
                this.pagesNumber = UInt64.MaxValue;
                this.insertAtPos = UInt64.MaxValue;
                this.pictureFormat = (UInt64)PictureFormat.pfPNG;
                this.pixelType = (UInt32)PixelType.PT_RGB_24;
                this.xres = this.yres = 0;
                this.dither = 1;
                this.appendToFile = 0;
                this.createThumbnail = 0;
                this.formatDetails = IntPtr.Zero;
                // new Data_Metadata() already zeroes the fields; Init is called so the defaults
                // stay explicit if the field list grows.
                this.meta = new Data_Metadata();
                this.meta.Init();
            }
        }

        /// <summary>
        /// Format-specific parameter structure for TIFF. Put @formatDetails@ into <see cref="Data_LoadFromFile"/> and/or <see cref="Data_SaveToFile"/> structure before calling <see cref="GPInterface.ProcessImage(IntPtr, GPInterface.TaskId, object, out object)"/> method
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct TIFF_Details
        {
            #region fields

            /// <summary>
            /// See <see cref="TIFF_Compression"/>
            /// </summary>
            public int compression;
            /// <summary>
            /// Flate or LZW compression level (-1 is default and equals to 6 for Flate, and 8 for LZW). Possible values are 1..9 for Flate and 1..12 for LZW
            /// </summary>
            public int flateCompressionLevel;
            /// <summary>
            /// JPEG compression quality level (1..100)
            /// </summary>
            public int jpegQuality;
            /// <summary>
            /// 0 - normal 1 - reversed bit order
            /// </summary>
            public int fillOrder;
            /// <summary>
            /// 0 - normal 1 - reversed 1-bit bitmap grayscale
            /// </summary>
            public int phMono;
            /// <summary>
            /// T4 options
            /// </summary>
            public int t4Options;
            /// <summary>
            /// For example, 0x21 is 2-premultiplied by Cb and Cr, and 1-multiplied by Y, valid value is from 0x11 to 0x44
            /// </summary>
            public int jpegSampling;
            /// <summary>
            /// >0 for BigTIFF
            /// </summary>
            public byte isBigTIFF;
            /// <summary>
            /// 0 for motorola
            /// </summary>
            public byte littleendian;
            /// <summary>
            /// >0 for tiled output
            /// </summary>
            public byte tiled;
            /// <summary>
            /// >0 only for LZW and Flate
            /// </summary>
            public byte multiStrip;
            /// <summary>
            /// or 0
            /// </summary>
            public byte use_LZW_Flate_Predictor;
            /// <summary>
            /// write CMYK:8 channels tiff if data has CMYK(32bpp) pixel format
            /// </summary>
            public byte toCMYK;

            #endregion

            /// <summary>
            /// Defaults for a TIFF save. jpegSampling 0x11111111 is set as given here and is not
            /// checked on the managed side.
            /// </summary>
            public TIFF_Details(int compression)
            {
                this.compression = compression;
                this.flateCompressionLevel = -1;
                this.jpegQuality = 85;
                this.fillOrder = 0;
                this.phMono = 0;
                this.t4Options = 0;
                this.jpegSampling = 0x11111111;
                this.isBigTIFF = 0;
                // 1 means little-endian output; 0 would select the other byte order, per the field
                // comment.
                this.littleendian = 1;
                this.tiled = 0;
                this.multiStrip = 1;
                this.use_LZW_Flate_Predictor = 1;
                this.toCMYK = 0;
            }
        }

        /// <summary>
        /// Format-specific parameter structure for XNG. Put @formatDetails@ into <see cref="Data_LoadFromFile"/> and/or <see cref="Data_SaveToFile"/> structure before calling <see cref="GPInterface.ProcessImage(IntPtr, GPInterface.TaskId, object, out object)"/> method
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct XNG_Details
        {
            /// <summary>
            /// zlib compression level (0..9)
            /// </summary>
            public int compressionLevel;
            /// <summary>
            /// To be used in lossy compression mode only
            /// </summary>
            public int quality;

            /// <summary>
            /// The default argument lets callers write new XNG_Details() and still get
            /// compressionLevel 5 rather than the zero that the implicit struct constructor would
            /// give.
            /// </summary>
            public XNG_Details(int compressionLevel = 5)
            {
                this.compressionLevel = compressionLevel;
                this.quality = 85;
            }
        }

        /// <summary>
        /// Format-specific parameter structure for JPEG. Put @formatDetails@ into <see cref="Data_LoadFromFile"/> and/or <see cref="Data_SaveToFile"/> structure before calling <see cref="GPInterface.ProcessImage(IntPtr, TaskId, object, out object)"/> method
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct JPEG_Details
        {
            /// <summary>
            /// Use <see cref="JPEG_Mode"/> values
            /// </summary>
            public int mode;
            /// <summary>
            /// JPEG compression quality level (1..100)
            /// </summary>
            public int quality;
            /// <summary>
            /// For example, 0x21 is 2-premultiplied by Cb and Cr, and 1-multiplied by Y, valid value is from 0x11 to 0x44
            /// </summary>
            public int sampling;
            /// <summary>
            /// Number of image rows between restart markers (0 = no restarts)
            /// </summary>
            public int restartIntervalInRows;
            /// <summary>
            /// For lossless variant = 1..7, for example use 1 for MCU line or 7 for both (see JPEG specification for details)
            /// </summary>
            public int losslessPredictor;
            /// <summary>
            /// For lossless variant = 0..2 LSBs where LSB=shifting bits right before prediction and puting back after
            /// </summary>
            public int losslessPointTransform;
            public byte opthuff;
            public byte interleaved;

            /// <summary>
            /// The default argument supplies mode 0xC0 when the optional-parameter constructor is
            /// used. Note that default(JPEG_Details) would still leave every field at zero.
            /// </summary>
            public JPEG_Details(int mode = 0xC0)
            {
                this.mode = mode;
                this.quality = 85;
                this.sampling = 0x11111111;
                this.restartIntervalInRows = 0;
                this.losslessPredictor = 1;
                this.losslessPointTransform = 0;
                this.opthuff = 0;
                this.interleaved = 1;
            }
        }

        /// <summary>
        /// Format-specific parameter structure for GIF. Put @formatDetails@ into <see cref="Data_LoadFromFile"/> or <see cref="Data_SaveToFile"/> structure before calling <see cref="GPInterface.ProcessImage(IntPtr, GPInterface.TaskId, object, out object)"/> method
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct GIF_Details
        {
            /// <summary>
            /// Use 2,4,8,16,32,64,128 or 256
            /// </summary>
            public int colors;
            public byte interlace;
            /// <summary>
            /// Tells how to create palette for SaveToFile nGifAnimation. If 0 - Local Palette; 1 - Global Palette
            /// </summary>
            public byte createGlobalPalette;
            /// <summary>
            /// Applies to <b>Data_SaveToFile</b>.<b>(do don't use)</b> This field is responsible for recolouring of animation in such a way that each frame have nearby palette. Algorithm searches in each of <b>colors</b> = 2,4,8..256 for not used palette colour, then if found substitute this with colour from problem palette.<p></p>
            /// <para>0 - do not perform interpolation</para>
            /// <para>1 - interpolation method 1 (using pixel areas)</para>
            /// <para>2 - interpolation method 2 (using neighbour pixels)</para>
            /// </summary>
            public byte nearbyFramesInterpolation;

            /// <summary>
            /// colors defaults to 256, the largest of the allowed values 2, 4, ... 256.
            /// </summary>
            public GIF_Details(int colors = 256)
            {
                this.colors = colors;
                this.interlace = 0;
                this.createGlobalPalette = 1;
                this.nearbyFramesInterpolation = 0;
            }
        }

        /// <summary>
        /// 2D GPG: Represents uncompressed memory raster image (bitmap data)
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_MemoryPixmap
        {
            public Int32 width;
            public Int32 height;
            /// <summary>
            /// A negative stride is allowed, as the comment says. The helpers in this class always
            /// produce positive, 4-byte-aligned strides.
            /// </summary>
            public Int32 stride; // number of bytes in one image row. If negative the top-most image row is at the end of the buffer and goes in upwards direction.
            /// <summary>
            /// Pixel format of image data. This is <see cref="System.Drawing.Imaging.PixelFormat"/> encoded with <see cref="PixelType"/> specification
            /// </summary>
            public UInt32 pixelType;
            /// <summary>
            /// ByValArray with SizeConst 256 embeds exactly 256 UInt32 entries (1024 bytes) inline,
            /// so this struct has a fixed size whether or not a palette is used.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
            public UInt32[] palette; // color palette (used only for palletized images, which have ePF_BPP_1, ePF_BPP_4, or ePF_BPP_8 flags)
            /// <summary>
            /// Points to pixel memory owned by the caller. It must stay pinned or locked until the
            /// ProcessImage call that reads or writes it has returned.
            /// </summary>
            public IntPtr scan0;
        }

        /// <summary>
        /// 2D GPG: Represents uncompressed memory raster image (bitmap data)
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_CreateImage
        {
            public Data_MemoryPixmap mpx;
            /// <summary>
            /// Filled with this colour only where the native side creates new pixels. The 64-bit
            /// width follows the other colour fields here.
            /// </summary>
            public UInt64 backgroundColor; // new image is filled with this color
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_SeekToPage
        {
            //---------------- in: 
            public Int32 pageIndex; // index of page to read

            /// <summary>
            /// pageIndex is passed unchanged; any range check happens natively.
            /// </summary>
            public Data_SeekToPage(int pageIndex)
            {
                this.pageIndex = pageIndex;
            }
        }

        /// <summary>
        /// 2D GPG: Gets n-th information of image
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_GetInfo
        {
            //---------------- out: 
            public IntPtr pageIdx;
            /// <summary>
            /// IntPtr-typed outputs are pointer-sized, so on 32-bit processes they hold 32-bit
            /// values.
            /// </summary>
            public IntPtr width;
            public IntPtr height;
            public IntPtr pages;
            public UInt64 pictureFormat;
            public UInt32 pixelType;
            public float xres;
            public float yres;
            public byte isEmpty; // 0-has image loaded; 1-image is not loaded (yet)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
            public UInt32[] pal; // color palette (used only for palletized images, which have ePF_BPP_1, ePF_BPP_4, or ePF_BPP_8 flags)
            public Data_Metadata meta;

            /// <summary>
            /// Assigning this to new Data_GetInfo() zeroes every field first, which a struct
            /// constructor must do before any fields are set. The pal array is then sized to the
            /// 256 entries the ByValArray declaration requires.
            /// </summary>
            public Data_GetInfo(bool empty = true)
            {
                this = new Data_GetInfo();
                // PT_Unknown and UInt64.MaxValue mark "not yet reported", so a caller can tell
                // whether the native side filled these fields in.
                this.pixelType = (uint)PixelType.PT_Unknown;
                this.pictureFormat = UInt64.MaxValue;
                this.isEmpty = empty ? (byte)1 : (byte)0;
                this.pal = new UInt32[256];
                this.meta = new Data_Metadata();
                this.meta.Init();
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_GetTile
        {
            //---------------- in:
            public Data_MemoryPixmap mpx; // output preallocated image buffer, where region tile is placed.
            public Int32 srcX;
            public Int32 srcY; // source region is scaled if output buffer dimensions are different
            public Int32 srcRegWidth;
            /// <summary>
            /// -1 for width or height selects the rest of the image, as in Data_Scale, whose
            /// constructor uses -1 for both.
            /// </summary>
            public Int32 srcRegHeight; // source region. If negative width or height is -1 - means till entire width or entire height. Can exceed actual image dimensions.
            public ScaleType scaleType;
            public byte proportionally; // make output image (scaling/resizing) proportionally to input portion of image
            /// <summary>
            /// Defaults to 1 in the constructor, matching the BitBlt BGR layout described here.
            /// </summary>
            public byte formatBGR; // BitBlt always uses BGR memory format, so depending on source image this can be passed to graphics provider in memory as ARGB

            public Data_GetTile(Data_MemoryPixmap mpx, int srcX, int srcY, int srcRegWidth, int srcRegHeight)
            {
                this.mpx = mpx;
                this.srcX = srcX;
                this.srcY = srcY;
                this.srcRegWidth = srcRegWidth;
                this.srcRegHeight = srcRegHeight;
                this.scaleType = ScaleType.NearestNeighbor;
                this.proportionally = 1;
                this.formatBGR = 1;
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_ConvertColorspace
        {
            public UInt32 pixelType;

            public Data_ConvertColorspace(PixelType pixelType)
            {
                this.pixelType = (UInt32)pixelType;
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_Scale
        {
            public IntPtr width;
            public IntPtr height;
            public IntPtr srcRegX;
            public IntPtr srcRegY;
            public IntPtr srcRegWidth;
            public IntPtr srcRegHeight;
            public ScaleType scaleType;
            public byte proportionally;

            /// <summary>
            /// Chaining to this() zeroes srcRegX and srcRegY, so by default the region starts at
            /// the top-left corner; srcRegWidth and srcRegHeight of -1 cover the full extent.
            /// </summary>
            public Data_Scale(int width, int height)
                : this()
            {
                this.scaleType = ScaleType.NearestNeighbor;
                this.proportionally = 1;

                // Casting an int to IntPtr widens it to pointer size, so negative values such as
                // -1 keep their sign on 64-bit.
                this.width = (IntPtr)width;
                this.height = (IntPtr)height;
                this.srcRegWidth = this.srcRegHeight = (IntPtr)(-1);
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_Rotate
        {
            public double angle; // in degrees
            public byte interpolate; // interpolation is slower but smooth and better 
            public UInt64 backgroundColor; // fill empty parts of output image with this color

            public Data_Rotate(double angle)
            {
                this.angle = angle;
                this.interpolate = 1;
                // UInt64.MaxValue is used for background colours throughout this file;
                // Data_LoadFromFile calls it opaque white.
                this.backgroundColor = UInt64.MaxValue;
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_AddWatermark
        {
            public Int32 xpos;
            public Int32 ypos; // this is top-left corner in pixel terms to place image watermark relative to image center
            public double rotationAngle; // in degrees

            public double xShiftPercent; // 0..100
            public double yShiftPercent; // 0..100

            public Int32 blendingMode; // see <see cref="BlendingMode"/> 
            public UInt64 backgroundColor; // if set this is color that will be blit under watermark and with selected blending mode

            [MarshalAs(UnmanagedType.LPTStr)]
            public string text; // watermark text
            [MarshalAs(UnmanagedType.LPTStr)]
            public string fontFamily;
            public double textSizePercent; // relative percent of watermark text height to image height (for horizontal text orientation)
            public UInt32 textBackColor; // usually with opacity in the form of 0xAARRGGBB or 0xAABBGGRR
            public UInt32 textForeColor; // usually with opacity in the form of 0xAARRGGBB or 0xAABBGGRR
            public byte bold; // text
            public byte italic; // text
            public byte underline; // text

            public byte hasBorder; // around watermark image 

            // image watermark:
            [MarshalAs(UnmanagedType.LPTStr)]
            public string imageWatermarkPath;
            public double imageSizePercent; // percent of length of the longest side in watermark image to the longest side in input image

            /// <summary>
            /// text and imageWatermarkPath may be null. The struct just marshals them as native
            /// string pointers, and the native side decides which watermark kind applies.
            /// </summary>
            public Data_AddWatermark(string text, string imageWatermarkPath)
            {
                this.text = text;
                this.imageWatermarkPath = imageWatermarkPath;
                this.fontFamily = "Arial";
                this.textBackColor = uint.MaxValue;
                // 0xFF000000 is black with full opacity in the 0xAARRGGBB layout; uint.MaxValue
                // above is opaque white in the same layout.
                this.textForeColor = 0xFF000000;
                this.rotationAngle = 0;
                this.textSizePercent = 1;
                this.imageSizePercent = 3;
                this.xShiftPercent = 0;
                this.yShiftPercent = 0;
                this.bold = 0;
                this.italic = 0;
                this.underline = 0;
                this.hasBorder = 0;
                this.xpos = this.ypos = 0;
                this.blendingMode = 0;
                this.backgroundColor = UInt64.MaxValue;
            }
        }

        #region callbacks
        /// <summary>
        /// StdCall to match the native callback type. The bool return is marshalled as a 4-byte
        /// Win32 BOOL by default.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate bool GPCallback(IntPtr userdata);

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_CallbackData
        {
            public int mode; // 0 - during loading; 1 - during saving; 2 - during processing; 3 - in other stages
            public double pos; // 0..100% current progress of processing
            public IntPtr userData; // user passed data to GP_SetCallback function. Can be used in callback function to identify content of this callback call
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_SetCallback
        {
            /// <summary>
            /// The delegate is marshalled as a function pointer. The delegate object must stay
            /// referenced for as long as the native image may call it, or it can be
            /// garbage-collected while the pointer is still in use.
            /// </summary>
            public GPCallback clbFun;
            public IntPtr clbParam;
        }
        #endregion

        /// <summary>
        /// 2D GPG: Paint on image
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_Painter
        {
            public PainterCommand cmd;
            public Int32 penSize;
            public Int32 x;
            public Int32 y;
            public Int32 width;
            public Int32 height;
            public UInt64 brushColor;
            public UInt64 penColor;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_GetRawTile
        {
            //---------------- in:
            public Data_MemoryPixmap mpx;
            /// <summary>
            /// Top-left corner of the tile inside the native image; mpx gives the tile size and the
            /// destination buffer.
            /// </summary>
            public int x0, y0;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
        public struct Data_SetRawTile
        {
            //---------------- in:
            public Data_MemoryPixmap mpx;
            /// <summary>
            /// Top-left corner inside the native image where the tile pixels from mpx are written.
            /// </summary>
            public int x0, y0;
        }
        #endregion

        /// <summary>
        /// GDI+ pixel format value of 32bpp CMYK bitmaps
        /// </summary>
        private const uint PixelFormat32bppCMYK = 0x200F;

        /// <summary>
        /// Function creates image (all function work on a given image)
        /// </summary>
        public static ERetcode CreateImage(out IntPtr image)
        {
            // image is always assigned, so callers can pass it to DestroyImage even when creation
            // failed.
            image = IntPtr.Zero;
            try
            {
                // IntPtr.Size picks the native build that matches the process bitness: 8 selects
                // the 64-bit library, 4 the 32-bit one.
                if (IntPtr.Size == 8)
                    image = GP64.CreateImage();
                else
                    image = GP32.CreateImage();
            }
            catch
            {
                // Any failure, including a missing DLL or entry point (DllNotFoundException or
                // EntryPointNotFoundException), is reported as a provider initialisation error
                // rather than thrown.
                return ERetcode.rc_FailedToLoadProductDll;
            }

            return ERetcode.rc_Ok;
        }

        /// <summary>
        /// Main unified image processing function.
        /// <para>Create one image via <see cref="CreateImage"/> function and pass it as first argument. For each task a correct input data structure and output data struture and return values should be used. Destroy the image via <see cref="TaskId.DestroyImage"/> task.</para>
        /// </summary>
        /// <param name="image">
        /// pointer to image object
        /// </param>
        /// <param name="taskid">
        /// Type of tasks to perform. The list of tasks are enumerated in <see cref="GPInterface.TaskId"/> describing taskid enumerator values. Each TaskId enum value corresponds one to one to appropriate data input structures (named as <b>Data_<i>TaskId_Value</i></b>) and output structures (named as <b>Data_<i>TaskId_Value</i></b>)
        /// </param>
        /// <param name="taskDataStruct">An input data structure corresponding to <i>taskid</i></param>
        /// <param name="targetStruct">
        /// An output data structure corresponding to <i>taskid</i>: a copy of the input structure after processing, or null on failure.
        /// </param>
        public static ERetcode ProcessImage(IntPtr image, TaskId taskid, object taskDataStruct, out object targetStruct)
        {
            // targetStruct stays null unless the native call returns Ok and an input struct was
            // given.
            targetStruct = null;
            ERetcode rc = ERetcode.rc_UndefinedError;

            IntPtr ptr = IntPtr.Zero;
            try
            {
                if (taskDataStruct != null)
                {
                    // The struct is copied into unmanaged memory so the native side can both read
                    // it and write results back into the same block.
                    ptr = Marshal.AllocHGlobal(Marshal.SizeOf(taskDataStruct));
                    // fDeleteOld is false because the block is freshly allocated and holds no
                    // previous structure whose references would need releasing.
                    Marshal.StructureToPtr(taskDataStruct, ptr, false);
                }

                // A null taskDataStruct is passed as IntPtr.Zero, as DestroyImage does here.
                if (IntPtr.Size == 8)
                    rc = (ERetcode)GP64.ProcessImage(image, (int)taskid, ptr);
                else
                    rc = (ERetcode)GP32.ProcessImage(image, (int)taskid, ptr);

                if (rc == ERetcode.rc_Ok && taskDataStruct != null)
                {
                    // Reads the block back into a new boxed struct of the input's type, so output
                    // fields the native side wrote become visible. The caller's original struct is
                    // left unchanged.
                    targetStruct = Marshal.PtrToStructure(ptr, taskDataStruct.GetType());
                }
            }
            catch
            {
                // A marshalling exception, for example from a struct with an unsupported field, is
                // mapped to InternalError.
                rc = ERetcode.rc_InternalError;
            }
            finally
            {
                // The unmanaged copy is freed on every path. Any pointers inside the struct, such
                // as formatDetails or scan0, stay owned by the caller.
                if (ptr != IntPtr.Zero)
                    Marshal.FreeHGlobal(ptr);
            }

            return rc;
        }
        #endregion unmanaged::GraphicsPrimitivesLib

        /// <summary>
        /// Converts PixelFormat to PixelType
        /// </summary>
        public static PixelType PixelFormat2PixelType(PixelFormat pf)
        {
            // Maps GDI+ formats to the native pixel types. Premultiplied and straight alpha map to
            // the same type, so a round trip through PixelType2PixelFormat always comes back as
            // the non-premultiplied format.
            switch (pf)
            {
                case PixelFormat.Format24bppRgb:
                    return PixelType.PT_RGB_24;

                case PixelFormat.Format32bppRgb:
                    return PixelType.PT_RGBX_32;

                case PixelFormat.Format1bppIndexed:
                    return PixelType.PT_INDEXED_1;

                case PixelFormat.Format4bppIndexed:
                    return PixelType.PT_INDEXED_4;

                case PixelFormat.Format8bppIndexed:
                    return PixelType.PT_INDEXED_8;

                case PixelFormat.Format16bppGrayScale:
                    return PixelType.PT_GRAY_16;

                case PixelFormat.Format48bppRgb:
                    return PixelType.PT_RGB_48;

                case PixelFormat.Format32bppPArgb:
                case PixelFormat.Format32bppArgb:
                    return PixelType.PT_RGBA_32;

                case PixelFormat.Format64bppPArgb:
                case PixelFormat.Format64bppArgb:
                    return PixelType.PT_RGBA_64;

                // GDI+ has no named member for 32bpp CMYK, so the raw value 0x200F is cast to
                // PixelFormat.
                case (PixelFormat)GPInterface.PixelFormat32bppCMYK:
                    return PixelType.PT_CMYK_32;

                default:
                    // Any format not listed, such as 16bpp RGB555/565, yields PT_Unknown, which
                    // callers treat as not supported.
                    return PixelType.PT_Unknown;
            }
        }

        /// <summary>
        /// Convert PixelType to PixelFormat
        /// </summary>
        public static PixelFormat PixelType2PixelFormat(PixelType pt)
        {
            switch (pt)
            {
                // Inverse of PixelFormat2PixelType. PT_MONO and PT_GRAY_8 are not listed and fall
                // through to Undefined.
                case PixelType.PT_RGB_24: return PixelFormat.Format24bppRgb;                       // 24
                case PixelType.PT_RGBX_32: return PixelFormat.Format32bppRgb;                     // 32

                case PixelType.PT_INDEXED_1: return PixelFormat.Format1bppIndexed;                        // 1
                case PixelType.PT_INDEXED_4: return PixelFormat.Format4bppIndexed;                        // 4
                case PixelType.PT_INDEXED_8: return PixelFormat.Format8bppIndexed;                        // 8

                case PixelType.PT_GRAY_16: return PixelFormat.Format16bppGrayScale;                    // 16

                case PixelType.PT_RGB_48: return PixelFormat.Format48bppRgb;                    // 48

                case PixelType.PT_RGBA_32:                                                        // 32
                    return PixelFormat.Format32bppArgb;

                case PixelType.PT_RGBA_64:                                                    // 64
                    return PixelFormat.Format64bppArgb;

                case PixelType.PT_CMYK_32: return (PixelFormat)GPInterface.PixelFormat32bppCMYK;

                default: return PixelFormat.Undefined;
            }
        }

        /// <summary>
        /// Returns length of 4-byte aligned stride for given line width and pixel bit number
        /// </summary>
        public static uint BytesAlign32(int width, uint bpp)
        {
            // Rounds the row up to a multiple of 32 bits and converts to bytes. Example: width 10
            // at 24 bpp gives 240 bits, (240 + 31) >> 5 = 8 dwords, << 2 = 32 bytes.
            return (uint)(((width * bpp) + 31) >> 5 << 2);
        }

        /// <summary>
        /// Returns count of unaligned bytes in stride for given line width and pixel bit number
        /// </summary>
        /// <param name="width"># pixels in a line</param>
        /// <param name="bpp">Bits Per Pixel</param>
        /// <returns></returns>
        public static uint Bytes(int width, uint bpp)
        {
            // Rounds the row up to whole bytes with no padding. Example: width 10 at 24 bpp gives
            // (240 + 7) >> 3 = 30 bytes; width 10 at 1 bpp gives 2 bytes.
            return (uint)(((width * bpp) + 7) >> 3);
        }

        /// <summary>
        /// Returns length of stride for given line width and pixel bit number
        /// </summary>
        /// <param name="width"># pixels in a line</param>
        /// <param name="bpp">Bits Per Pixel</param>
        /// <param name="gap">true = tail fillment is added for each line to arrive 4-byte alignemnt; false = lines come one after another</param>
        /// <returns></returns>
        public static uint GetLineBytes(int width, uint bpp, bool gap = true)
        {
            // gap = false gives tightly packed rows; gap = true matches the 4-byte row alignment
            // GDI+ bitmaps use.
            if (!gap)
                return Bytes(width, bpp);

            return BytesAlign32(width, bpp);
        }

        /// <summary>
        /// Returns length of stride for given line width and pixel type
        /// </summary>
        /// <param name="width"># pixels in a line</param>
        /// <param name="pt">Pixel type</param>
        /// <param name="gap">true = tail fillment is added for each line to arrive 4-byte alignemnt; false = lines come one after another</param>
        /// <returns></returns>
        public static uint GetLineBytes(int width, PixelType pt, bool gap = true)
        {
            return GetLineBytes(width, pt.BitsPerPixel(), gap);
        }

        /// <summary>
        /// Writes the pixmap as a PAM (P7) file. Returns rc_FileFormatNotSupported when there is no pixel
        /// buffer and rc_FileIOError on any exception; the file is closed on every path.
        /// </summary>
        public static ERetcode Mpx_SaveToFile(string filepath, Data_MemoryPixmap mpx)
        {
            FileStream fs = null;

            try
            {
                if (mpx.scan0 == IntPtr.Zero)
                    return ERetcode.rc_FileFormatNotSupported;

                // The file is opened only after the scan0 check, so a pixmap without pixels never
                // creates or truncates the target file.
                fs = Utils.LongFile.OpenWrite(filepath);
                string tupltype = null;
                switch ((PixelType)mpx.pixelType)
                {
                    // 1-bit gray or palettized images: only the header is written
                    case PixelType.PT_MONO:   // 1 bpp gray
                    case PixelType.PT_INDEXED_1:      // 1 bpp, 2 color pallette
                    case PixelType.PT_INDEXED_4:      // 4 bpp, 16 color pallette
                    case PixelType.PT_INDEXED_8:      // 8 bpp, 256 color pallette
                        // For these types only this fixed RGB header is written and the method
                        // returns Ok without writing any pixel rows.
                        byte[] header_GRE = Encoding.ASCII.GetBytes(
                            "P7" + '\n' +
                            "WIDTH " + mpx.width + '\n' +
                            "HEIGHT " + mpx.height + '\n' +
                            "DEPTH 3" + '\n' +
                            "MAXVAL 255" + '\n' +
                            "TUPLTYPE RGB" + '\n' +
                            "ENDHDR\n");

                        fs.Write(header_GRE, 0, header_GRE.Length);
                        return ERetcode.rc_Ok;

                    case PixelType.PT_GRAY_8:   // 8 bpp gray
                    case PixelType.PT_GRAY_16:     // 16 bpp
                        tupltype = "GRAYSCALE"; break;

                    case PixelType.PT_RGB_24:      // 24 bpp RGB
                    case PixelType.PT_RGB_48:   // 48 bpp RGB
                        tupltype = "RGB"; break;

                    case PixelType.PT_RGBA_32: // 32 bpp ARGB	
                    case PixelType.PT_RGBA_64: // 64 bpp ARGB
                        tupltype = "RGB_ALPHA";
                        break;

                    default:
                        break;
                }

                // DEPTH is the sample count and MAXVAL is 2^bitsPerSample - 1. Example: PT_RGB_24
                // gives DEPTH 3 and MAXVAL 255; PT_RGB_48 gives MAXVAL 65535. Unlisted types get
                // TUPLTYPE "?".
                byte[] header_RGB = Encoding.ASCII.GetBytes(
                    "P7" + '\n' +
                    "WIDTH " + mpx.width + '\n' +
                    "HEIGHT " + mpx.height + '\n' +
                    "DEPTH " + ((PixelType)mpx.pixelType).SamplesPerPixel() + '\n' +
                    "MAXVAL " + (((1 << (int)((PixelType)mpx.pixelType).BitsPerSample())) - 1) + '\n' +
                    "TUPLTYPE " + ((tupltype != null) ? tupltype : "?") + '\n' +
                    "ENDHDR\n");

                fs.Write(header_RGB, 0, header_RGB.Length);
                // The whole buffer, height × stride bytes, is copied in one Marshal.Copy so rows
                // can then be written from managed memory.
                byte[] dst = new byte[mpx.height * mpx.stride];
                {
                    // in memory buffer
                    Marshal.Copy(mpx.scan0, dst, 0, dst.Length);

                    // write to file
                    int srcOffset = 0;
                    for (int y = 0; y < mpx.height; y++)
                    {
                        fs.Write(dst, srcOffset, mpx.width * (int)((PixelType)mpx.pixelType).SamplesPerPixel() * (((int)((PixelType)mpx.pixelType).BitsPerSample() + 7) / 8));
                        // Advancing by stride skips each row's padding, so the file holds only the
                        // leading bytes of every row.
                        srcOffset += mpx.stride;
                    }
                }
                return ERetcode.rc_Ok;
            }
            catch
            {
                return ERetcode.rc_FileIOError;
            }
            finally
            {
                if (fs != null)
                    fs.Dispose();
            }
        }


        /// <summary>
        /// convert this image to destination colorspace using pixel format as hint
        /// </summary>
        /// <param name="image">source bitmap</param>
        /// <param name="rc">0 - no error, others see <see cref="ERetcode"/></param>
        /// <param name="pf">see <b>System.Drawing.Imaging.PixelFormat</b></param>
        /// <param name="ini">optional ini parameters</param>
        /// <param name="clbFun">optional callback delegate</param>
        /// <param name="clbParam">an arbitrary data you wish to have inside the callback</param>
        /// <returns>image converted to destination colorspace</returns>
        public static Bitmap ConvertColorspaceViaGP(this Image image, out ERetcode rc, PixelFormat pf, IniFile ini = null, GPCallback clbFun = null, object clbParam = null)
        {
            // rc is always assigned before any return; a null result always comes with an rc other
            // than Ok, except after a non-memory exception, which is swallowed.
            rc = ERetcode.rc_UndefinedError;
            Bitmap bmpDst = null;
            PixelType targetPixelType = GPInterface.PixelFormat2PixelType(pf);
            if (targetPixelType == PixelType.PT_Unknown)
            {
                rc = ERetcode.rc_UnsupportedFeature;
                return null;
            }

            // A 1 bpp target is produced as PT_MONO rather than the palette type PT_INDEXED_1; the destination
            // Bitmap is still created with the caller's pf.
            if (targetPixelType == PixelType.PT_INDEXED_1)
                targetPixelType = PixelType.PT_MONO; // force monochrome image instead color one for palettized one_bpp bitmap

            #region check source image
            Bitmap bmpSrc = image as Bitmap;
            // Only Bitmap can be locked for its pixels, so any other Image subtype is rejected
            // before any native object is created.
            if (bmpSrc == null) // only bitmaps are supported
            {
                rc = ERetcode.rc_InvalidParameter;
                return null;
            }
            #endregion

            IntPtr image__ = IntPtr.Zero;
            GCHandle? hnd = null;
            UnmanagedCallbackHolder<GPCallback> clbObjInstance = null;
            try
            {
                // CMYK source images are converted to 24bpp RGB first
                if (bmpSrc.PixelFormat == (PixelFormat)PixelFormat32bppCMYK)
                    bmpSrc = bmpSrc.Clone(new Rectangle(0, 0, bmpSrc.Width, bmpSrc.Height), PixelFormat.Format24bppRgb);

                rc = GPInterface.CreateImage(out image__);
                if (rc != ERetcode.rc_Ok)
                    return null;

                // An empty IniFile is created so later code never has to check for null.
                if (ini == null)
                    ini = new IniFile();

                // The callback is registered before any pixel task, so progress is reported for
                // the create, convert and tile steps too.
                if (clbFun != null)
                {
                    if (clbObjInstance == null)
                        clbObjInstance = new UnmanagedCallbackHolder<GPCallback>(clbFun, clbParam);

                    // The holder supplies both the marshallable delegate and the user pointer. It
                    // is disposed only after DestroyImage in finally, so the callback stays valid
                    // for every native call.
                    Data_SetCallback data4SettingCallback = new Data_SetCallback() { clbFun = clbObjInstance.Callback, clbParam = clbObjInstance.Pointer };
                    object o;
                    rc = GPInterface.ProcessImage(image__, TaskId.SetCallback, data4SettingCallback, out o);
                    if (rc != ERetcode.rc_Ok)
                        return null;
                }

                #region prepare data
                // preserve the bitmap data alignment:
                BitmapData bmpDataSrc = bmpSrc.LockBits(new Rectangle(0, 0, bmpSrc.Width, bmpSrc.Height), ImageLockMode.ReadOnly, bmpSrc.PixelFormat);
                Data_CreateImage data2create = new Data_CreateImage()
                {
                    mpx = new Data_MemoryPixmap()
                    {
                        width = bmpDataSrc.Width,
                        height = bmpDataSrc.Height,
                        stride = (Int32)bmpDataSrc.Stride,
                        pixelType = (UInt32)GPInterface.PixelFormat2PixelType(bmpDataSrc.PixelFormat),
                        scan0 = bmpDataSrc.Scan0,
                    }
                };

                // Indexed sources need their palette, because the pixel values are only indices
                // into it.
                switch ((PixelType)data2create.mpx.pixelType)
                {
                    case PixelType.PT_INDEXED_1:
                    case PixelType.PT_INDEXED_4:
                    case PixelType.PT_INDEXED_8:
                        // if source image is palletized -> copy palette from source image (available for GIF images)
                        data2create.mpx.palette = new UInt32[256];
                        // Capped at 256 because the marshalled palette array holds exactly 256
                        // entries.
                        for (int s = 0; s < Math.Min(bmpSrc.Palette.Entries.Length, 256); s++)
                        {
                            data2create.mpx.palette[s] = (UInt32)bmpSrc.Palette.Entries[s].ToArgb();
                        }
                        break;

                    case PixelType.PT_Unknown:
                        // The lock must be released before returning, since finally only destroys
                        // the native image.
                        bmpSrc.UnlockBits(bmpDataSrc);
                        rc = ERetcode.rc_UnsupportedFeature;
                        return null;
                }

                #region GP : Create Image On Host
                {   // mem bitmap copy #1
                    Object o;
                    rc = GPInterface.ProcessImage(image__, TaskId.CreateFromMemoryPixmap, data2create, out o);
                    // UnlockBits comes after CreateFromMemoryPixmap because the native call reads
                    // pixels through scan0, which is valid only while the bits are locked.
                    bmpSrc.UnlockBits(bmpDataSrc);
                    if (rc != ERetcode.rc_Ok)
                        return null;
                }

                #endregion

                #region GP : Convert Colorspace
                {   // mem bitmap copy #2
                    Data_ConvertColorspace data2convertColorspace = new Data_ConvertColorspace(targetPixelType);
                    object o;
                    rc = GPInterface.ProcessImage(image__, TaskId.ConvertColorspace, data2convertColorspace, out o);
                    if (rc != ERetcode.rc_Ok)
                        return null;
                }
                #endregion

                #region GP : Get Tile
                Data_GetRawTile data2getRawTile = new Data_GetRawTile();
                data2getRawTile.mpx.width = bmpSrc.Width;
                data2getRawTile.mpx.height = bmpSrc.Height;
                // The stride is computed from targetPixelType and padded to 4 bytes. Example: a
                // 10-pixel PT_RGB_24 row is 32 bytes.
                data2getRawTile.mpx.stride = (Int32)GetLineBytes(data2getRawTile.mpx.width, targetPixelType, true);
                data2getRawTile.mpx.pixelType = (uint)targetPixelType;
                byte[] rawImage = new byte[data2getRawTile.mpx.stride * data2getRawTile.mpx.height];
                // The managed buffer is pinned so its address stays fixed while the native side
                // writes the tile; it is unpinned in finally.
                hnd = GCHandle.Alloc(rawImage, GCHandleType.Pinned);
                data2getRawTile.mpx.scan0 = hnd.HasValue ? hnd.Value.AddrOfPinnedObject() : IntPtr.Zero;
                object rawTileData;
                {   // mem bitmap copy #3
                    rc = GPInterface.ProcessImage(image__, TaskId.GetRawTile, data2getRawTile, out rawTileData);
                    if (rc != ERetcode.rc_Ok)
                        return null;
                }
                #endregion
                #endregion

                // The destination uses the caller's pf. Only its layout has to match
                // targetPixelType, since bytes are copied raw.
                bmpDst = new Bitmap(data2getRawTile.mpx.width, data2getRawTile.mpx.height, pf);
                BitmapData bmpDataDst = bmpDst.LockBits(new Rectangle(0, 0, bmpDst.Width, bmpDst.Height), ImageLockMode.WriteOnly, pf);
                // The smaller of the two strides is used so no row copy runs past either buffer's
                // row length.
                int rowBytes = Math.Min(data2getRawTile.mpx.stride, bmpDataDst.Stride);
                for (int y = 0; y < bmpDataDst.Height; y++)
                    Marshal.Copy(rawImage, y * data2getRawTile.mpx.stride, bmpDataDst.Scan0 + y * bmpDataDst.Stride, rowBytes);
                bmpDst.UnlockBits(bmpDataDst);
                // Resolution comes from the original image argument, so a CMYK clone does not
                // change it.
                bmpDst.SetResolution(image.HorizontalResolution, image.VerticalResolution);

                #region copy palette returned with the raw tile
                // rawTileData is null when GetRawTile failed, but that path has already returned,
                // so this check mainly confirms the type.
                if (rawTileData is Data_GetRawTile)
                {
                    Data_GetRawTile data_GetRawTile = (Data_GetRawTile)rawTileData;
                    // Only formats under 24 bpp are indexed here and carry a palette to copy.
                    if (targetPixelType.BitsPerPixel() < 24)
                    {
                        // Bitmap.Palette returns a copy, so the edited palette must be assigned
                        // back for the change to take effect.
                        ColorPalette pal = bmpDst.Palette;
                        for (int n = Math.Min(pal.Entries.Length, data_GetRawTile.mpx.palette.Length), k = 0; k < n; k++)
                        {
                            pal.Entries.SetValue(Func.ToSystemDrawingColor(data_GetRawTile.mpx.palette[k]), k);
                        }
                        bmpDst.Palette = pal;
                    }
                }
                #endregion
            }
            catch (OutOfMemoryException) { rc = ERetcode.rc_OutOfMemory; }
            catch { }
            finally
            {
                // hnd is null if an exception came before pinning; IsAllocated guards against
                // freeing twice.
                if (hnd != null && hnd.Value.IsAllocated)
                    hnd.Value.Free();

                Object o;
                // DestroyImage runs on every path, even when creation failed and image__ is still
                // IntPtr.Zero.
                ProcessImage(image__, TaskId.DestroyImage, null, out o);

                if (clbObjInstance != null)
                    clbObjInstance.Dispose();
            }

            return bmpDst;
        }

        /// <summary>
        /// Saves the image (all frames or the frame given in ini) to file, using the [Image] section of ini for the output format and its settings
        /// </summary>
        public static ERetcode SaveToFileViaGP(this Image image, string filepath, IniFile ini, GPCallback clbFun = null, object clbParam = null)
        {
            IntPtr image__ = IntPtr.Zero;
            // Collects unmanaged formatDetails blocks so they are all freed in finally, after the
            // last SaveToFile has used them.
            List<IntPtr> pointers = new List<IntPtr>();
            UnmanagedCallbackHolder<GPCallback> clbObjInstance = null;
            ERetcode final_result = ERetcode.rc_UndefinedError;

            try
            {
                // A null image yields 0 frames and rc_FileFormatNotSupported; frames are counted along the
                // page dimension.
                int frames = image?.GetFrameCount(FrameDimension.Page) ?? 0;
                if (frames == 0)
                    return ERetcode.rc_FileFormatNotSupported;

                ERetcode rc = GPInterface.CreateImage(out image__);
                if (rc != ERetcode.rc_Ok)
                    return rc;

                if (ini == null)
                    ini = new IniFile();

                if (clbFun != null)
                {
                    if (clbObjInstance == null)
                        clbObjInstance = new UnmanagedCallbackHolder<GPCallback>(clbFun, clbParam);

                    Data_SetCallback data4SettingCallback = new Data_SetCallback() { clbFun = clbObjInstance.Callback, clbParam = clbObjInstance.Pointer };
                    object storage;
                    rc = GPInterface.ProcessImage(image__, TaskId.SetCallback, data4SettingCallback, out storage);
                    if (rc != ERetcode.rc_Ok)
                        return rc;
                }

                // -1 saves every frame; any other value saves only the frame at that index, and an
                // index out of range saves nothing yet returns Ok.
                int frameIdx = ini.GetInt("Image", "FrameIndex", -1);
                // 901 is the FileType default passed to Func.ToPictureFormat when the ini has no
                // PictureFormat entry.
                PictureFormat picFormat = Func.ToPictureFormat((FileType)ini.GetInt("Image", "PictureFormat", 901));
                bool appendToFile = ini.GetBool("Image", "Append", false);

                for (int i = 0; i < frames; i++)
                {
                    if (frameIdx == -1 || i == frameIdx)
                    {
                        // SelectActiveFrame changes which frame LockBits reads, so it must come
                        // before the lock.
                        image.SelectActiveFrame(FrameDimension.Page, i);

                        Bitmap bmp = image as Bitmap;
                        // A non-Bitmap image is skipped silently; the method still returns Ok when
                        // nothing was written.
                        if (bmp != null)
                        {
                            // preserve the bitmap data alignment:
                            BitmapData bmpData = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, bmp.PixelFormat);
                            Data_CreateImage data2create = new Data_CreateImage()
                            {
                                mpx = new Data_MemoryPixmap()
                                {
                                    width = bmpData.Width,
                                    height = bmpData.Height,
                                    stride = (Int32)bmpData.Stride,
                                    pixelType = (UInt32)GPInterface.PixelFormat2PixelType(bmpData.PixelFormat),
                                    scan0 = bmpData.Scan0,
                                }
                            };

                            switch ((PixelType)data2create.mpx.pixelType)
                            {
                                case PixelType.PT_INDEXED_1:
                                case PixelType.PT_INDEXED_4:
                                case PixelType.PT_INDEXED_8:
                                    // if source image is palletized -> copy palette from source image (available for GIF images)
                                    data2create.mpx.palette = new UInt32[256];
                                    for (int s = 0; s < Math.Min(bmp.Palette.Entries.Length, 256); s++)
                                    {
                                        data2create.mpx.palette[s] = (UInt32)bmp.Palette.Entries[s].ToArgb();
                                    }
                                    break;

                                case PixelType.PT_Unknown:
                                    bmp.UnlockBits(bmpData);
                                    // The lock is released before returning because finally does
                                    // not track bitmap locks.
                                    return ERetcode.rc_UnsupportedFeature;
                            }

                            #region load from memory
                            {
                                Object o;
                                rc = GPInterface.ProcessImage(image__, TaskId.CreateFromMemoryPixmap, data2create, out o);
                                // Unlocked only after CreateFromMemoryPixmap has read the pixels
                                // through scan0.
                                bmp.UnlockBits(bmpData);
                                if (rc != ERetcode.rc_Ok)
                                    return rc;
                            }
                            #endregion
                            #region save to file
                            Data_SaveToFile data2save = new Data_SaveToFile(filepath)
                            {
                                pictureFormat = (UInt64)picFormat,
                                pixelType = (UInt32)ini.GetInt("Image", "PixelType", (int)PixelType.PT_RGB_24),
                                appendToFile = (byte)(appendToFile || (picFormat == PictureFormat.pfTIFF && i > 0) ? 1 : 0), // multi-page TIFF: further frames are appended
                                xres = (float)ini.GetFloat("Image", "XRes", (decimal)image.HorizontalResolution),
                                yres = (float)ini.GetFloat("Image", "YRes", (decimal)image.VerticalResolution),
                                dither = (byte)(ini.GetBool("Image", "Dithering", true) ? 1 : 0),
                                firstPage = 0,
                                pagesNumber = 1,
                            };

                            switch (picFormat)
                            {
                                case PictureFormat.pfJPEG:
                                    // 0xC0 is passed as the JPEG mode; only quality is read from
                                    // the ini.
                                    GPInterface.JPEG_Details format_details_JPEG = new GPInterface.JPEG_Details(0xC0)
                                    {
                                        quality = ini.GetInt("Image", "JpegQuality", 85),
                                    };
                                    data2save.formatDetails = Func.StructToPtr(format_details_JPEG);
                                    break;

                                case PictureFormat.pfTIFF:
                                    // 8 is the default compression code passed into TIFF_Details
                                    // when the ini has none.
                                    int compression_TIFF = ini.GetInt("Image", "TiffCompression", 8);

                                    GPInterface.TIFF_Details format_details_TIFF = new GPInterface.TIFF_Details(compression_TIFF);
                                    data2save.formatDetails = Func.StructToPtr(format_details_TIFF);
                                    break;
                            }

                            // Only formats that allocated details add a pointer; other formats
                            // keep IntPtr.Zero from the Data_SaveToFile constructor.
                            if (data2save.formatDetails != IntPtr.Zero)
                                pointers.Add(data2save.formatDetails);

                            {
                                Object o;
                                rc = GPInterface.ProcessImage(image__, TaskId.SaveToFile, data2save, out o);
                                if (rc != ERetcode.rc_Ok)
                                    return rc;
                            }
                            #endregion
                        }
                    }
                }

                // Reached only when every selected frame was saved; early returns carry their own
                // error code.
                final_result = ERetcode.rc_Ok;
            }
            catch { }
            finally
            {
                Object o;
                // Destroys the native image on every path, including early returns from inside the
                // frame loop.
                ProcessImage(image__, TaskId.DestroyImage, null, out o);

                if (clbObjInstance != null)
                    clbObjInstance.Dispose();

                // Freed last, after the native image is destroyed, so no native call can still be
                // using the details blocks.
                pointers.ForEach(ptr => Marshal.FreeHGlobal(ptr));
            }

            return final_result;
        }
    }
}
