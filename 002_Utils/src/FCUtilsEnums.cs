namespace Utils {
  using SharpCompress.Common;
  using ArchiveType = SharpCompress.Common.ArchiveType;
  using CompressionType = SharpCompress.Common.CompressionType;

  /// <summary>(universal)
  /// 
  /// </summary>
  public enum FileType {
    // 1.MS Document
    Doc = 100,
    Xls,
    Ppt,
    Pub,
    Vsd,
    Msg,
    Eml,
    One,
    Mpp,
    Wps, // WPS office
    Xps, // Mictrosoft XPS
    DocX = 200,
    XlsX,
    PptX,
    VsdX,
    // 2.Open Office fol OpenOffice.org
    Odt = 300,
    Ods,
    Odp,
    Odg, // OpenDocument graphic
    Odf, // OpenDocument formula
    // 3.Electronic text (EDocuments etc.)
    Pdf = 401,
    Html,
    Xml,
    Mht,
    Rtf,
    Wpd,
    Text,
    Csv,
    // 4.Graphics
    //  a.Vector
    Dwg = 500,
    Dxf,
    // Eng
    Eprt = 600,
    Eprtx,
    Easm,
    Easmx,
    Edrw,
    Edrwx,
    Sldprt,
    Sldasm,
    Slddrw,
    Prtdot,
    Asmdot,
    Drwdot,
    // 3dxml. New XML format for 3D data sets
    ThreeDxml,
    // Stereolytography 
    Stl,
    Cals,
    // Creo
    Prt,
    Xpr,
    Asm,
    Xas,
    // Inventor
    Idw = 700,
    Ipt,
    Iam,
    Ipn,
    // SVG
    Svg = 800,
    Svgz,
    Wmf,
    Cgm,
    // PS
    Ps,
    Snp,
    // PCL
    Pcl,
    //  b.Raster
    Jpeg = 900,
    Tiff,
    Png,
    Gif,
    Bmp,
    Dcx,
    Pcx,
    Tga,
    Psd,
    // JPEG-2000
    J2k,
    // JBIG, JBIG-KIT
    Jbig,
    Jbig2,
    // DICOM, DICOM-GPL
    Dicom,
    CalsRaster,
    WebP,
    // CAD
    Dwf = 1000,
    Dwfx,
    Cdr, // CorelDRAW
    // 5.Interaction formats 3D vector Flash
    Swf,
    Hpgl,
    // Printer
    Zpl,
    Epl,
    // MathCAD
    // MathCAD Prime
    Mcdx,
    // MathCAD (wtf?) Что-то новенькое. То же самое, что и mcdx, но с раширением xmcd.
    Xmcd,
    // MathCAD Prime
    Dft,
    // MathCAD Prime
    Mctx,
    // 6.Архивы
    Zip = 1 << 15, // 32768
    Rar,
    SevenZip,
    Tar,
    /// <summary>
    /// The explicit 32772 equals the value the implicit count would give, so P7m is 32773.
    /// </summary>
    GZip = 32772,
    P7m,
    // ETSI signature containers (detached signature, ASiC)
    EtsiSig,
    EtsiAsics,
    // 7.Personal Folder (*.pst), Offline Folder File (*.ost) 
    Pst = 1100,
    Ost,

    Unknown = -1,
  }

  /// <summary>(universal, have certain differencies)
  /// 
  /// </summary>
  public enum AppId {
    // 1.MS Document
    // Microsoft Word
    Word = 100,
    // Microsoft Excel
    Excel,
    // Microsoft Visio
    Visio,
    // Microsoft Outlook
    Outlook,
    // Microsoft PowerPoint
    PowerPoint,
    // Microsoft Publisher
    Publisher,
    // Microsoft OneNote
    OneNote,
    // Microsoft Project
    MsProject,
    // Microsoft InternetExplorer (Internet Explorer 9)
    IExplorer,
    // WordPad
    WordPad,
    // Notepad
    Notepad,
    // 2.Open Office fol OpenOffice.org
    // OpenOffice (OpenOffice Writer, OpenOffice Calc, OpenOffice Impress)
    // LibreOffice (LibreOffice Writer, LibreOffice Calc, LibreOffice Impress)

    // 3.CAD
    // AutoDesk AutoCad
    AutoCad = 200 ,
    // AdobeAcrobat Reader (AdobeAcrobat Reader, AdobeReader)
    AcrobatReader,
    // AdobeAcrobat (AdobeAcrobat, AdobeDistiller)
    Acrobat,
    AutodeskInventor,
    AutodeskInventorView,
    CorelDRAW,
    // Autodesk Design Review
    DesignReview,
    EDrawings,
    NuancePDF,
    OpenOffice,
    GhostScript,
    SnapShotViewer,
    MathCAD,
    // PTC Mathcad Prime
    MathCADPrime,
    SolidEdge,
    SolidWorks,
    // Chrome
    Chrome,
    // Autodesk TrueView
    Autodesk_TrueView,
    // GhostPCL
    GhostPCL,

    /// <summary>
    /// -1 marks an application that could not be identified.
    /// </summary>
    Unknown = -1,
  }

  /// <summary>
  /// Values are explicit because gaps separate the groups. Any new member needs a value that is not
  /// already in use.
  /// </summary>
  public enum HelperId {
    // Microsoft
    Word = 0,
    Excel,
    PowerPoint,
    Visio,            // Tools\System\Helpers\microsoft_vsd.cs
    Outlook,
    Publisher,
    Project,
    // OpenOffice
    OpenOffice = 20,  // Tools\System\Helpers\openoffice.cs
    // CAD
    SolidEdge = 21,   // Tools\System\Helpers\SolidEdge.cs
    SolidWorks,
    GDIImage,
    // PDF
    PatagamesPdfium = 30,
    ABCPDF,           // PDF plugins
    Rebex,            // PDF plugins
    PatagamesOCR,     // PDF plugins
    // RAR and ZIP
    SharpCompress = 34,
    ZebraHelper = 35,
    // Corel Draw
    CorelDraw = 36,
    // Adobe Acrobat
    Acrobat = 37,
    // Ghostscript
    GhostScript = 38,
    // Telnovio.ConverterServer
    GPHelper = 39,
    // ChromeExcept
    ChromeHelper = 40,
    // CCadLibHelper
    CCadLibHelper = 41,
    // ABCImage
    ABCImageHelper = 42,
    // GhostPCL
    GhostPCL = 43,
    // MS XPS
    XPSHelper = 44,
    // Holdings EDrawings Viewer for SolidWorks 
    EDrawingsHelper = 45,
    // MCad
    MCad = 47,
    // Xml
    XML = 48,
    // TextFile
    TEXT = 49,
    Notepad = 50,
    // PST and OST
    PST = 51,
    InventorViewHelper = 52,
    // WordPad document
    WordPad = 53,
    // P7M
    P7M = 54,
    // EOPdf
    EOPdf = 55,
    DirectPrintHelper = 56,


    // Multiple helpers for convert to PDF
    PatagamesPdfiumList = 1000,

    // Magic values
    Unknown = -1,
    Cnv2Pdf = -2,
  };

  public enum DOCMarkupMode {
    AsIs = -1,
    BalloonRevisions = 0,
    InLineRevisions = 1,
    MixedRevisions = 2,
  }

  /// <summary>
  /// where -1 is as in printer
  /// </summary>
  public enum DuplexMode {
    Simplex = 1,
    Vertical = 2,
    Horizontal = 3,
    AsInPrinter = -1,
  }

  /// <summary>(microsoft)
  /// 
  /// </summary>
  public enum CollationMode : int {
    /// <summary>
    /// Cannot be used for Duplex printing
    /// </summary>
    ByPages = 0,
    ByDocuments = 1,
    BySetOfDocuments = 2,
  }

  /// <summary>(microsoft)
  /// 
  /// </summary>
  public enum CoverPageMode {
    OneCoverForAllCopies = 0,
    CoverForEachCopy = 1,
  }

  /// <summary>(zebra helper)
  /// 
  /// </summary>
  public enum AutoRotation {
    None = 0,
    Clockwise = 1,
    Counterclockwise = 2,
  }

  public enum BlendingMode {
    // Background |= Img
    alphablend = 0,
    // Background |= Img
    overdraw = 1,
    // Background ^= Img
    invert = 2,
    // Background ^= Img
    watermark = 3,
    // Img |= Background
    background = 4,
  }

  public enum JpegMode {
    /// <summary>
    /// Each value is the second byte of a JPEG start-of-frame marker, 0xFF followed by the value.
    /// 0xC4, 0xC8 and 0xCC are absent because those markers are not frame types.
    /// </summary>
    mrSOF0 = 0xc0,
    mrSOF1 = 0xc1,
    mrSOF2 = 0xc2,
    mrSOF3 = 0xc3,
    mrSOF5 = 0xc5,
    mrSOF6 = 0xc6,
    mrSOF7 = 0xc7,
    mrSOF9 = 0xc9,
    mrSOF10 = 0xca,
    mrSOF11 = 0xcb,
    mrSOF13 = 0xcd,
    mrSOF14 = 0xce,
    mrSOF15 = 0xcf,
    mrSOF48 = 0xf7,

    /// <summary>
    /// These names are aliases that share the marker values above, so a switch must not list both
    /// forms.
    /// </summary>
    jmBaselineSequential = mrSOF0,
    jmExtendedSequential = mrSOF1,
    jmProgressive = mrSOF2,
    jmLosslessSequential = mrSOF3,
    jmDifferentialSequential = mrSOF5,
    jmDifferentialProgressive = mrSOF6,
    jmDifferentialLossless = mrSOF7,
    jmExtendedSequentialAri = mrSOF9,
    jmProgressiveAri = mrSOF10,
    jmLosslessAri = mrSOF11,
    jmDifferentialSequentialAri = mrSOF13,
    jmDifferentialProgressiveAri = mrSOF14,
    jmDifferentialLosslessAri = mrSOF15,
    jmLOCO = mrSOF48,

    jmUnknown = -1,
  }

  public enum ColorspaceType {
    Rgb,
    Rgba,
    Gray,
    Indexed,
    Cmyk,
    Lab
  }

  public enum AppStatus {
    NotInstalled,
    WrongVersion,
    CanUsed,
  }

  /// <summary>
  /// Plugin values are distinct bits: 1 and 2, with 0 meaning none installed.
  /// </summary>
  public enum Config : ulong {
    /// <summary>
    /// Config used when no additional plugins are installed
    /// </summary>
    cfg_Default = 0,
    /// <summary>
    /// Plugin ABC.PDF Professional is installed 
    /// </summary>
    cfg_ABC = 1,
    /// <summary>
    /// Plugin TM_OCR is installed 
    /// </summary>
    cfg_OCR = 2,
  }

  public enum MetadataType {
    // GUID {E1E62521-6787-4CF9-A3F5-0FA66BD209ED}
    Exif,

    // GUID {DC240C84-3E80-4B04-ADE8-C2CECCEB24AD}
    Iptc,

    // GUID {684ECCF4-0F2B-4336-A48B-363BBB4DFDC9}
    Icc,

    // GUID {6321D9C0-7BBD-4CDB-B558-B248022C4476}
    Xmp,

    // GUID {7C1C78E0-4D89-4543-91AA-13A250592793}
    Pdf,

    // GUID {CF3C53DF-F541-483B-8D53-289201FB99B1}
    Msg,

    Unknown = -1,
  }

  /// <summary>
  /// opts (usage: a, b or c)
  /// </summary>
  public enum ExistingFileMode {
    CreateNewFile = 0,
    Overwrite = 1,
    Skip = 2,
  }
}
