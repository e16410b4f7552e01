using System;
using System.Linq;
using System.Drawing;

namespace Utils
{
    /// <summary>
    /// Each format value carries attribute bits ORed in above a base code. MULTIPAGE is 2^63, and
    /// each later attribute is half the one before, down to PAGESINMEM at 2^59. Test a capability
    /// with a mask, e.g. (f &amp; PictureFormat.MULTIPAGE) != 0. The enum has no [Flags] attribute,
    /// so ToString on an OR that matches no member yields a bare number.
    /// </summary>
    public enum PictureFormat : ulong
    {
        //Attributes
        MULTIPAGE = 9223372036854775808,        //Format supports multipage capability.
        ANIMATING = 4611686018427387904,        //Format supports animation capability.
        VECTOR = 2305843009213693952,           //Format implements vector images.
        PAGINALMODE = 1152921504606846976,      //Format is saved in paginal mode, i.e. single page => single file.
        PAGESINMEM = 576460752303423488,        //Format requires non-paginal mode, i.e. all pages are presented in memory in a single object, not in a set of seperate files.
        //Formats
        pfJPEG = 1246774599,
        /// <summary>
        /// TIFF carries MULTIPAGE | PAGINALMODE: 9223372036854775808 + 1152921504606846976 =
        /// 10376293541461622784, and 1414088262 remains as its base code.
        /// </summary>
        pfTIFF = 10376293542875711046,
        /// <summary>
        /// GIF carries MULTIPAGE | ANIMATING | PAGESINMEM: 2^63 + 2^62 + 2^59 =
        /// 14411518807585587200, and 1195984416 remains.
        /// </summary>
        pfGIF = 14411518808781571616,
        pfPNG = 1347307296,
        pfMNG = 14411518808882562848,
        pfJNG = 1246644000,
        pfTGA = 1413955872,
        pfPCX = 1346590752,
        pfDCX = 10376293542606886944,
        pfBMP = 1112363040,
        /// <summary>
        /// PDF carries MULTIPAGE | VECTOR | PAGINALMODE: 2^63 + 2^61 + 2^60 = 12682136550675316736,
        /// and 1346651680 remains.
        /// </summary>
        pfPDF = 12682136552021968416,
        pfXPS = 12682136552156975904,
        pfPBM = 1346522400,
        pfPGM = 1346850080,
        pfPPM = 1347439904,
        pfPFM = 1346784544,
        pfPAM = 1346456864,
        pfHDRI = 1212437065,
        pfJXR = 1247302176,
        pfFPX = 1179670560,
        pfANI = 13835058056377813280,
        pfICO = 9223372038083923744,
        pfCUR = 9223372037984440864,
        pfCLP = 10376293542590697504,
        pfPCD = 1346585632,
        pfWBMP = 13835058056746126672,
        pfGEM = 1195724064,
        pfIFF = 1229342240,
        pfRAS = 1380012832,
        pfSGI = 1397180704,
        pfXBM = 1480740128,
        pfXPM = 1481657632,
        pfPSD = 1347634208,
        pfPSP = 1347637280,
        pfRLE = 1380730144,
        pfCUT = 1129665568,
        pfOTA = 1330921760,
        pfJ2K = 1244810016,
        pfRAW = 1380013856,
        pfJBIG = 1245858119,
        pfJBG2 = 9223372038100633394,
        pfPIX = 1346983968,
        pfRLA = 1380729120,
        pfDCM = 13835058056427425056,
        pfMSP = 1297305632,
        pfMAC = 1296122656,
        pfVIC = 1447641888,
        pfKOA = 1263485216,
        pfXWD = 1482114080,
        pfPDB = 1346650656,
        pfCALS = 1128352851,
        pfSFF = 10376293542858737184,
        pfSFW = 1397118752,
        pfFXM = 9223372038034967840,
        pfG3 = 1194532896,
        pfG4 = 1194598432,
        pfIOCA = 10952754294994977601,
        pfDPX = 1146116128,
        pfPIC = 10376293542808601376,
        pfICN = 1229147680,
        pfDDS = 9223372038000104224,
        pfEXR = 1163416096,
        pfDCR = 1145262624,
        pfWBC = 10376293542925583136,
        pfSCT = 1396921376,
        pfPXR = 1347965472,
        pfPVR = 1347834400,
        pfMTV = 1297372704,
        pfPICT = 9799832790505177940,
        pfEPS = 2305843010376586016,            //vector
        pfHPGL = 2305843010426914636,           //vector
        pfWMF = 2305843010678375968,            //vector
        pfWPG = 2305843010678572832,            //vector
        pfSNP = 12682136552072957984,
        /// <summary>
        /// This is ulong.MaxValue with every bit set, so every attribute mask test passes for it.
        /// Compare against pfUnknown before testing attributes.
        /// </summary>
        pfUnknown = 18446744073709551615,
    }

    /// <summary>
    /// Every type with an alpha channel has bit 31 (2147483648) set, and no other member does, so
    /// alpha can be tested with one mask. RGBX_32 stays below it. The uint base type is needed
    /// because these values exceed int.MaxValue.
    /// </summary>
    public enum PixelType : uint      //Pixel types of FreeImage Lib
    {
        /// <summary>
        /// Within each run the values are consecutive, so numeric order follows the digit in the
        /// name, e.g. INDEXED_1 = 33620225 up to INDEXED_8 = 33620232.
        /// </summary>
        PT_INDEXED_1 = 33620225,
        PT_INDEXED_2 = 33620226,
        PT_INDEXED_3 = 33620227,
        PT_INDEXED_4 = 33620228,
        PT_INDEXED_5 = 33620229,
        PT_INDEXED_6 = 33620230,
        PT_INDEXED_7 = 33620231,
        PT_INDEXED_8 = 33620232,

        PT_MONO = 16843009,
        PT_GRAY_2 = 16843010,
        PT_GRAY_3 = 16843011,
        PT_GRAY_4 = 16843012,
        PT_GRAY_5 = 16843013,
        PT_GRAY_6 = 16843014,
        PT_GRAY_7 = 16843015,
        PT_GRAY_8 = 16843016,


        PT_GRAYA_16 = 2164326920,
        PT_GRAY_12 = 16843020,
        PT_GRAY_16 = 16843024,
        PT_GRAYA_32 = 2164326928,
        PT_GRAY_32F = 16974112,
        PT_GRAYA_64F = 2164458016,
        PT_YCbCr_24 = 100729608,

        PT_YCbCr_36 = 100729612,
        PT_YCbCrK_32 = 117507080,
        PT_YCbCrA_32 = 2248213512,
        PT_YCbCrK_48 = 117507084,
        PT_YCbCr_96F = 100860704,
        PT_YCbCrA_128F = 2248344608,
        PT_RGB_24 = 50397960,
        PT_RGBX_32 = 1124140040,

        PT_RGB_36 = 50397964,
        PT_RGB_48 = 50397968,
        PT_RGBA_16 = 2197881860,
        PT_RGBA_32 = 2197881864,
        PT_RGBA_48 = 2197881868,
        PT_RGBA_64 = 2197881872,
        PT_RGB_48H = 50529040,
        PT_RGBA_64H = 2198012944,
        PT_RGB_96F = 50529056,
        PT_RGBA_128F = 2198012960,
        PT_CMY_24 = 67175176,
        PT_CMYA_32 = 2214659080,
        PT_CMY_48 = 67175184,
        PT_CMYA_64 = 2214659088,
        PT_CMYK_32 = 83952648,
        PT_CMYKA_40 = 2231436552,
        PT_CMYK_64 = 83952656,
        PT_CMYKA_80 = 2231436560,

        PT_Unknown = 1073676288,
    }



    /// <summary>
    /// Page operations start at 100, apart from the whole-document operations at 0 to 6. Undefined
    /// (-1) lies outside both ranges.
    /// </summary>
    public enum ProcId
    {
        GetDocInfo = 0,                 //Get information about possible problems with document.
        ConvertFile = 1,                //Convert specified file (or attachment) to desired format (PDF, XPS, TIFF, EMF, FPX, etc.).
        ExtractEmbeddedFiles = 2,       //Scan Adobe PDF or other compound format file and extract all embedded attachments
        OCR = 3,                        //Perform OCR on document
        Print = 4,                      //Print document
        CopyFile = 5,                   //Copy (move) file in FreeImageTools subsystem.
        CombineList = 6,                //Combine document with respect to list of attachment modes
        //Page operations:
        PageAutoRotate = 100,
        PageSplit = 101,
        AddTextWatermark = 102,
        AddImageWatermark = 103,
        AddTextAnnotation = 104,
        PageResize = 105,
        PageRotate = 106,

        Undefined = -1
    }

    /// <summary>
    /// Pixel size is inches times DPI. An 8.5 inch wide page is 2550 pixels at Rasterization (300)
    /// but 816 at Default (96). At Max (6000) it becomes 51000, so memory grows with the square of
    /// DPI.
    /// </summary>
    public enum StdDPI       //Standard DPI sizes
    {
        Min = 54,            //Minimum DPI sizes
        Max = 6000,          //Maximum DPI sizes
        Default = 96,        //Default DPI sizes
        Rasterization = 300  //Standard rasterization resolution
    }

    public enum ReversePrintOrderMode   //Rerverse print mode
    {
        Direct = 0,                     //Print directly.
        Reverse = 1,                    //Reverse print order.
        ReverseDuplexSpecial = 2,       //Reverse print order. Also - adjust page numbering and offset order for duplex printing with "Manual double pass" ('paper flip').
		//For example, documents with enabled duplex printing and selection 5 and 7 Pages/Paper, will be printed in this order: 1,8,9,16,17,24,25, etc.
    };

    public enum Position    //Position to use when rasterizing.
    {
        sub = -1,
        center = 0,
        super = 1
    }

    public enum SourceTrayId : int       //Source tray selection.
    {
        AsInPrinter = -1,       //Use source tray, specified in printer settings.
        PageSizeBased = -2,       //Get source tray based on page size (automatic). If can't select by paper size (too many source trays with the same paper size, or no matches) - use AsInPrinter method.
        AsInDocument = -3        //Get source tray from document page. If tray is absent - use PageSizeBased method, OR AsInPrinter, if PageSize is absent in document, too.
    }

    public enum ScaleMode : int     //ScaleMode (jumbo pages)
    {
        Shrink = 0,                 //Shrink. Default
        Fit = 1,                    //Fit to page
        AsIs = 2,                   //AsIs (1:1)
        Fill = 3,                   //Fill up the whole page (non-proportional)
                                    // Combined modes (internal use only)
        Booklet = 7
    }

    public enum ScaleType : int     //Scale type.
    {
        NearestNeighbor = 0,    //Nearest neighbor interpolation: Replaces every pixel with the nearest corresponding pixel from original image. Fast, lowest quality.
        Bilinear = 1            //Bilinear interpolation:         Performs a linear interpolation between adjacent pixels. Medium quality.
    }

    public enum PageRangeSelection : int       //Page range selection for printing
    {
        All = 0,                //Print all pages
        Even = 1,               //Print Even pages
        Odd = 2                 //Print Odd pages
    }

    public enum PrintAttachments : int     //Proceed with all attachments or ignore
    {
        Ignore = 0,                 //Ignore all attachmanets
        AfterMainDocument = 1,      //Print after main document
        BeforeMainDocument = 2,     //Print before main document
        PrintOnlyAttachments = 3    //Print attachments only, ignore main document
    }

    /// <summary>
    /// The negative values equal System.Drawing.Printing.PrinterResolutionKind (Draft -1 to High
    /// -4), so they cast directly. AsInPrinter (-999) has no counterpart there.
    /// </summary>
    public enum PrinterResolution : int         //Printer resolution selection
    {
        Draft = -1,                 //Draft quality
        Low = -2,                   //Low resolution
        Medium = -3,                //Medium resolution
        High = -4,                  //High resolution
        AsInPrinter = -999          //As-is in PrinterSettings (means default)
    }

    public enum PrinterColorMode : int          //Printer color mode selection
    {
        Grayscale = 1,              //Grayscale quality
        Color = 2,                  //Color quality
        AsInPrinter = -1            //As-is in PrinterSettings (means default)
    }

    public enum PaperSizeId : int       //Paper size selection
    {
        AsInPrinter = -1,           //Use paper size specified in printer settings.
        PageSizeBased = -2          //Get paper size based on page size (automatic). If can't select by paper size (too many source trays with the same paper size, or no matches) - use AsInPrinter method.
    }

    public enum PageOrientation : int       //Printer orientation selection
    {
        Portrait = 1,               //Portrait Orientation
        Landscape = 2,              //Landscape Orientation
        AsInDocument = 3,           //As-is in document.
        AsInPrinter = -1            //As-is in PrinterSettings (means default)
    }
    
    public enum TreatAttachments        //Treat attachmanets mode when combining list of documents
    {
        Ignore = 0,                     //Ignore attachments and don't append as attachment
        Separate = 1,                   //Add attachments to current document as separate elements
        Combine = 2,                    //Combine attachments into one
        ConvertOnlyAttachments = 3      //Ignore source document and convert only attachmenets
    }

    public enum MultipageType : int         //Type of file when saving Multipage file
    {
        Split = 1,                          //Save separate images as single files
        AsIs = 2,                           //Save as-is if applicable
        Append= 3                           //Save appended. AsIs and Append only apply to PDF type (Adobe PDF and XPS) - other printable formats (TIFF included) are splitted.
    }
    
    /// <summary>
    /// Each descending mode is the negated ascending mode. Math.Abs gives the sort key and the sign
    /// gives the direction, e.g. -3 sorts by Size (3), descending. Unsorted (0) has no descending
    /// form.
    /// </summary>
    public enum SortAttachments : int    //Sort mode of attachments before further processing.
    {
        Unsorted = 0,           //Unsorted
        Name = 1,               //Name, ascending
        Type = 2,               //Type, ascensing
        Size = 3,               //Size, ascending
        Date = 4,               //Date, ascending
        NameDescending = -1,    //Name, descending
        TypeDescending = -2,    //Type, descending
        SizeDescending = -3,    //Size, descending
        DateDescending = -4     //Date, descending
    }

    /// <summary>
    /// Values are implicit and start at 0, so inserting a language shifts every later number. Last
    /// is not a language. It equals the count, 107, which makes it the loop bound (i &lt; Last).
    /// </summary>
    public enum OCRLanguage : int           //Tesseract language.
    {
        Afrikaans,
        Amharic,
        Arabic,
        Assamese,
        Azerbaijani,
        AzerbaijaniCyr,
        Belarusian,
        Bengali,
        Tibetan,
        Bosnian,
        Bulgarian,
        Catalan,
        Cebuano,
        Czech,
        ChineseSimplified,
        ChineseTraditional,
        Cherokee,
        Welsh,
        Danish,
        DanishFraktur,
        German,
        GermanFraktur,
        Dzongkha,
        Greek,
        English,
        MiddleEnglish,
        Esperanto,
        MathEquation,
        Estonian,
        Basque,
        Persian,
        Finnish,
        French,
        Frankish,
        MiddleFrench,
        Irish,
        Galician,
        AncientGreek,
        Gujarati,
        HaitianPrint,
        Hebrew,
        Hindi,
        Croatian,
        Hungarian,
        Inuktitut,
        Indonesian,
        Icelandic,
        Italian,
        ItalianOld,
        Javanese,
        Japanese,
        Kannada,
        Georgian,
        GeorgianOld,
        Kazakh,
        Khmer,
        Kyrgyz,
        Korean,
        Kurdish,
        Laotian,
        Latin,
        Latvian,
        Lithuanian,
        Malayalam,
        Maharashtra,
        Macedonian,
        Maltese,
        Malay,
        Burmese,
        Nepali,
        Dutch,
        Norwegian,
        Oriya,
        OrientationScriptDetection,
        Panjabi,
        Polish,
        Portuguese,
        Pushto,
        Romanian,
        Russian,
        Sanskrit,
        Singhalese,
        Slovakian,
        SlovakianFraktur,
        Slovenian,
        Spanish,
        SpanishOld,
        Albanian,
        Serbian,
        SerbianLatin,
        Swahili,
        Swedish,
        Syriac,
        Tamil,
        Telugu,
        Tajik,
        Tagalog,
        Thai,
        Tigrinya,
        Turkish,
        Uighur,
        Ukrainian,
        Urdu,
        Uzbek,
        UzbekCyr,
        Vietnamese,
        Yiddish,
        Last
    }

    /// <summary>
    /// Apart from cmprsAuto, the values are codes of the TIFF Compression tag. -1 is not such a
    /// code, so Auto must be resolved to a real value before it is written.
    /// </summary>
    public enum TiffCompression : int       //Type of TIFF compression
    {
        cmprsNone       =  1,
        cmprsFAX_MH     =  2,
        cmprsFAX_T4     =  3,
        cmprsFAX_T6     =  4,
        cmprsLZW        =  5,
        cmprsOJPEG      =  6,
        cmprsJPEG       =  7,
        cmprsAdobeFlate =  8,
        cmprsJBIG_FX_BW =  9,
        cmprsJBIG_FX_CLR= 10,
        cmprsABIC       = 32010,
        cmprsNeXT       = 32766,
        cmprsFAX_MH_WA  = 32771,
        cmprsPackbits   = 32773,
        cmprsThunderScan= 32809,
        cmprsKodakRADC  = 32867,
        cmprsIT8CTPAD   = 32895,
        cmprsIT8LW      = 32896,
        cmprsIT8MP      = 32897,
        cmprsIT8BL      = 32898,
        cmprsPixarFilm  = 32908,
        cmprsPixarLog   = 32909,
        cmprsFlate      = 32946,
        cmprsDCS        = 32947,
        cmprsJBIG       = 34661,
        cmprsSGILog     = 34676,
        cmprsSGILog24   = 34677,
        cmprsJP2000     = 34712,
        cmprsJBIG2      = 34715,
        cmprsNikonCCD   = 34713,
        cmprsMODI_BLC   = 34718,
        cmprsMODI_VECTOR= 34719,
        cmprsMODI_PTC   = 34720,
        cmprsKodakCCD   = 65000,
        cmprsPentaxCCD  = 65535,
        cmprsAuto       = -1        //Select compression based on pixel parameters
    }

    /// <summary>
    /// This enum mixes a tag number (FillOrder, 266) with that tag's allowed values (1 and 2).
    /// Compare the tag id only with tag ids, and the order values only with values read from that
    /// tag.
    /// </summary>
    enum TiffTags : int
    { 
        tagFillOrder = 266,
        fillorderMSB2LSB = 1,
        fillorderLSB2MSB = 2
    }

    /// <summary>
    /// These are mode selectors, not PhotometricInterpretation tag values. Written into the tag
    /// directly, ToMinIsWhite (1) would read as BlackIsZero.
    /// </summary>
    enum TiffPhotometricMONO : int      //Interpretation mode of photometric interpretation of monochrome images
    {
        AsIs = 0,                       //Leave as j it was (PHOTOMETRIC_MINISWHITE).
        ToMinIsWhite = 1,               //Change to MINISWHITE: pixels with bit set treated as white. Enforced with CCITTFAX4 compression. Suitable for Fax-like applications.
        ToMinIsBlack = 2                //Change to MINISBLACK: pixels with bit set treated as black. Suitable for unsigned integer monochrome (bitonal) images, such as PDF raster.
        //MINISWHITE treated exactly same as MINISBLACK by most Tag-based image handling libraries and applications (Acrobat, Multivalent, Windows, .NET). Nobody cares :(
    }
}
