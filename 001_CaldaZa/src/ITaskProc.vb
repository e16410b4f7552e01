''' <summary>
''' Public API of the task processor: the interface CTaskProc implements and the types its requests
''' carry. Enums that FCUtils also holds take its values, so callers can cast between the two.
''' </summary>
Namespace ITaskProc

    '************************************************************************************************
    Public Interface ITaskProc
        Sub Init(Optional ByVal gs As CGlobalSettings = Nothing)
        Property LoadingSettings() As CLoadingSettings
        Sub Release()
        Function GetDocInfo(ByRef dataExchange As GetInfo_DataExchange) As ERetCode
        Function ConvertFile(ByRef dataExchange As Convert_DataExchange) As ERetCode
        Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange) As ERetCode
        Function GetHelperInfo(ByVal id As EHelperID, ByRef dataExchange As CHelperInfo) As ERetCode
        Function OCRFile(ByRef dataExchange As OCR_DataExchange) As ERetCode
        Function PrintFile(ByRef dataExchange As Print_DataExchange) As ERetCode
        Function CombineFilesList(ByRef dataExchange As Combine_DataExchange) As ERetCode
        Function CollageFilesList(ByRef dataExchange As Collage_DataExchange) As ERetCode
        Function GetFilesList(ByRef dataExchange As GetList_DataExchange) As ERetCode
        Function PrintFiles(ByRef dataExchange As PrintList_DataExchange) As ERetCode
    End Interface

#Region "Enums"

    Public Enum EHelperID
        Word = Utils.HelperId.Word
        Excel = Utils.HelperId.Excel
        PowerPoint = Utils.HelperId.PowerPoint
        Visio = Utils.HelperId.Visio
        Outlook = Utils.HelperId.Outlook
        Publisher = Utils.HelperId.Publisher
        Project = Utils.HelperId.Project
        OpenOffice = Utils.HelperId.OpenOffice
        SolidEdge = Utils.HelperId.SolidEdge
        SolidWorks = Utils.HelperId.SolidWorks
        GDIImage = Utils.HelperId.GDIImage
        PatagamesPdfium = Utils.HelperId.PatagamesPdfium
        ABCPDF = Utils.HelperId.ABCPDF
        Rebex = Utils.HelperId.Rebex
        PatagamesOCR = Utils.HelperId.PatagamesOCR
        SharpCompress = Utils.HelperId.SharpCompress
        ZebraHelper = Utils.HelperId.ZebraHelper
        CorelDraw = Utils.HelperId.CorelDraw
        Acrobat = Utils.HelperId.Acrobat
        GhostScript = Utils.HelperId.GhostScript
        GPHelper = Utils.HelperId.GPHelper
        ChromeHelper = Utils.HelperId.ChromeHelper
        CCadLibHelper = Utils.HelperId.CCadLibHelper
        ABCImageHelper = Utils.HelperId.ABCImageHelper
        GhostPCL = Utils.HelperId.GhostPCL
        XPSHelper = Utils.HelperId.XPSHelper
        EDrawingsHelper = Utils.HelperId.EDrawingsHelper
        MCad = Utils.HelperId.MCad
        XML = Utils.HelperId.XML
        TEXT = Utils.HelperId.TEXT
        Notepad = Utils.HelperId.Notepad
        PST = Utils.HelperId.PST
        InventorViewHelper = Utils.HelperId.InventorViewHelper
        Wordpad = Utils.HelperId.WordPad
        P7M = Utils.HelperId.P7M
        EOPdf = Utils.HelperId.EOPdf
        DirectPrintHelper = Utils.HelperId.DirectPrintHelper
        PatagamesPdfiumList = Utils.HelperId.PatagamesPdfiumList
    End Enum

    Public Enum EFileType
        Doc = Utils.FileType.Doc
        Xls = Utils.FileType.Xls
        Ppt = Utils.FileType.Ppt
        Pub = Utils.FileType.Pub
        Msg = Utils.FileType.Msg
        Eml = Utils.FileType.Eml
        Vsd = Utils.FileType.Vsd
        Mpp = Utils.FileType.Mpp
        Xps = Utils.FileType.Xps
        DocX = Utils.FileType.DocX
        XlsX = Utils.FileType.XlsX
        PptX = Utils.FileType.PptX
        VsdX = Utils.FileType.VsdX
        Odt = Utils.FileType.Odt
        Ods = Utils.FileType.Ods
        Odp = Utils.FileType.Odp
        Odg = Utils.FileType.Odg
        Odf = Utils.FileType.Odf
        Pdf = Utils.FileType.Pdf
        Html = Utils.FileType.Html
        Xml = Utils.FileType.Xml
        Mht = Utils.FileType.Mht
        Rtf = Utils.FileType.Rtf
        Wpd = Utils.FileType.Wpd
        Text = Utils.FileType.Text
        Csv = Utils.FileType.Csv
        Dwg = Utils.FileType.Dwg
        Dxf = Utils.FileType.Dxf
        Eprt = Utils.FileType.Eprt
        Eprtx = Utils.FileType.Eprtx
        Easm = Utils.FileType.Easm
        Easmx = Utils.FileType.Easmx
        Edrw = Utils.FileType.Edrw
        Edrwx = Utils.FileType.Edrwx
        Sldprt = Utils.FileType.Sldprt
        Sldasm = Utils.FileType.Sldasm
        Slddrw = Utils.FileType.Slddrw
        Prtdot = Utils.FileType.Prtdot
        Asmdot = Utils.FileType.Asmdot
        Drwdot = Utils.FileType.Drwdot
        threeDxml = Utils.FileType.ThreeDxml
        Stl = Utils.FileType.Stl
        Cals = Utils.FileType.Cals
        Prt = Utils.FileType.Prt
        Xpr = Utils.FileType.Xpr
        Asm = Utils.FileType.Asm
        Xas = Utils.FileType.Xas
        Svg = Utils.FileType.Svg
        Svgz = Utils.FileType.Svgz
        Wmf = Utils.FileType.Wmf
        Cgm = Utils.FileType.Cgm
        Ps = Utils.FileType.Ps
        Pcl = Utils.FileType.Pcl
        Jpeg = Utils.FileType.Jpeg
        Tiff = Utils.FileType.Tiff
        Png = Utils.FileType.Png
        Gif = Utils.FileType.Gif
        Bmp = Utils.FileType.Bmp
        Pcx = Utils.FileType.Pcx
        Tga = Utils.FileType.Tga
        Psd = Utils.FileType.Psd
        Idw = Utils.FileType.Idw
        Ipt = Utils.FileType.Ipt
        Iam = Utils.FileType.Iam
        Ipn = Utils.FileType.Ipn
        Cdr = Utils.FileType.Cdr
        Swf = Utils.FileType.Swf
        Zpl = Utils.FileType.Zpl
        Mcdx = Utils.FileType.Mcdx
        Xmcd = Utils.FileType.Xmcd
        Dft = Utils.FileType.Dft
        Zip = Utils.FileType.Zip
        Rar = Utils.FileType.Rar
        SevenZip = Utils.FileType.SevenZip
        Tar = Utils.FileType.Tar
        GZip = Utils.FileType.GZip
        p7m = Utils.FileType.P7m
        Pst = Utils.FileType.Pst
        Ost = Utils.FileType.Ost
    End Enum

    Public Enum EAppID
        Word = Utils.AppId.Word
        Excel = Utils.AppId.Excel
        Visio = Utils.AppId.Visio
        Outlook = Utils.AppId.Outlook
        MsProject = Utils.AppId.MsProject
        Notepad = Utils.AppId.Notepad
        Acrobat = Utils.AppId.Acrobat
        AutodeskInventorView = Utils.AppId.AutodeskInventorView
        MathCADPrime = Utils.AppId.MathCADPrime
        PowerPoint = Utils.AppId.PowerPoint
        Publisher = Utils.AppId.Publisher
        CorelDRAW = Utils.AppId.CorelDRAW
        EDrawings = Utils.AppId.EDrawings
        OpenOffice = Utils.AppId.OpenOffice
        GhostScript = Utils.AppId.GhostScript
        SolidEdge = Utils.AppId.SolidEdge
        SolidWorks = Utils.AppId.SolidWorks
        Chrome = Utils.AppId.Chrome
        GhostPCL = Utils.AppId.GhostPCL
    End Enum

    ''' <summary>
    ''' The whole-document operations keep the values of Utils.ProcId; the page count steps and the
    ''' print options follow them.
    ''' </summary>
    Public Enum EProcID
        ConvertFile = Utils.ProcId.ConvertFile
        ExtractEmbeddedFiles = Utils.ProcId.ExtractEmbeddedFiles
        Print = Utils.ProcId.Print
        GetTotalPageCount = 7
        GetColorPageCount
        GetEmbeddedFilesList
        PrintDuplex
        PrintInGrayscale
        PrintPaperSizeID
        PrintSelectSrcTray
        PrintSelectSrcTrayByPaperSize
        PrintAsImage
        PrintPagesCollage
    End Enum

    ''' <summary>
    ''' Bits of GetInfo_DataExchange.nMode; several may be set in one request.
    ''' </summary>
    <Flags>
    Public Enum EGetInfoMode
        GetPages = 1
        GetColorPages = 2
        GetEmbeddedFilesList = 4
        GetFileTypeByExt = 8
        GetFileTypeBySignature = 16
        GetFileMetadata = 32
    End Enum

    Public Enum EPixelType As UInteger
        PT_MONO = Utils.PixelType.PT_MONO
        PT_INDEXED_4 = Utils.PixelType.PT_INDEXED_4
        PT_INDEXED_8 = Utils.PixelType.PT_INDEXED_8
        PT_GRAY_2 = Utils.PixelType.PT_GRAY_2
        PT_GRAY_3 = Utils.PixelType.PT_GRAY_3
        PT_GRAY_4 = Utils.PixelType.PT_GRAY_4
        PT_GRAY_5 = Utils.PixelType.PT_GRAY_5
        PT_GRAY_6 = Utils.PixelType.PT_GRAY_6
        PT_GRAY_7 = Utils.PixelType.PT_GRAY_7
        PT_GRAY_8 = Utils.PixelType.PT_GRAY_8
        PT_GRAY_12 = Utils.PixelType.PT_GRAY_12
        PT_GRAY_16 = Utils.PixelType.PT_GRAY_16
        PT_GRAY_32F = Utils.PixelType.PT_GRAY_32F
        PT_GRAYA_16 = Utils.PixelType.PT_GRAYA_16
        PT_GRAYA_32 = Utils.PixelType.PT_GRAYA_32
        PT_GRAYA_64F = Utils.PixelType.PT_GRAYA_64F
        PT_RGB_24 = Utils.PixelType.PT_RGB_24
        PT_RGBA_16 = Utils.PixelType.PT_RGBA_16
        PT_RGBA_32 = Utils.PixelType.PT_RGBA_32
        PT_RGBA_48 = Utils.PixelType.PT_RGBA_48
        PT_RGBA_64 = Utils.PixelType.PT_RGBA_64
        PT_RGBA_64H = Utils.PixelType.PT_RGBA_64H
        PT_RGBA_128F = Utils.PixelType.PT_RGBA_128F
        PT_CMYA_32 = Utils.PixelType.PT_CMYA_32
        PT_CMYA_64 = Utils.PixelType.PT_CMYA_64
        PT_CMYKA_40 = Utils.PixelType.PT_CMYKA_40
        PT_CMYKA_80 = Utils.PixelType.PT_CMYKA_80
        PT_YCbCrA_32 = Utils.PixelType.PT_YCbCrA_32
        PT_YCbCrA_128F = Utils.PixelType.PT_YCbCrA_128F
    End Enum

    Public Enum EPageRangeSelection
        All = Utils.PageRangeSelection.All
        Even = Utils.PageRangeSelection.Even
        Odd = Utils.PageRangeSelection.Odd
    End Enum

    Public Enum EPrinterColorMode
        Grayscale = Utils.PrinterColorMode.Grayscale
        Color = Utils.PrinterColorMode.Color
        AsInPrinter = Utils.PrinterColorMode.AsInPrinter
    End Enum

    Public Enum EPageOrientation
        Portrait = Utils.PageOrientation.Portrait
        Landscape = Utils.PageOrientation.Landscape
        AsInPrinter = Utils.PageOrientation.AsInPrinter
    End Enum

    Public Enum EScaleMode
        Shrink = Utils.ScaleMode.Shrink
        Fit = Utils.ScaleMode.Fit
        AsIs = Utils.ScaleMode.AsIs
    End Enum

    ''' <summary>
    ''' 0 counts one page a sheet; a negative value takes the printer's own duplex setting.
    ''' </summary>
    Public Enum EDuplexMode
        Simplex = Utils.DuplexMode.Simplex
        Vertical = Utils.DuplexMode.Vertical
        Horizontal = Utils.DuplexMode.Horizontal
        AsInPrinter = Utils.DuplexMode.AsInPrinter
    End Enum

    Public Enum EMultipageMode
        Split = Utils.MultipageType.Split
        AsIs = Utils.MultipageType.AsIs
        Append = Utils.MultipageType.Append
    End Enum

    ''' <summary>How a page is turned to the sheet before it is placed.</summary>
    Public Enum EAutoRotation
        None
        FitPageDimensions
    End Enum

    Public Enum EHAlign
        Left
        Center
        Right
    End Enum

    Public Enum EVAlign
        Top
        Center
        Bottom
    End Enum

    ''' <summary>
    ''' AsIs leaves Word's markup view as the document has it; the other values are Word's
    ''' View.MarkupMode values.
    ''' </summary>
    Public Enum EDOCMarkupMode
        AsIs = Utils.DOCMarkupMode.AsIs
        BalloonRevisions = Utils.DOCMarkupMode.BalloonRevisions
        InLineRevisions = Utils.DOCMarkupMode.InLineRevisions
        MixedRevisions = Utils.DOCMarkupMode.MixedRevisions
    End Enum

    ''' <summary>Word's WdRevisionsView values.</summary>
    Public Enum EDOCRevisionsView
        wdRevisionsViewFinal = 0
        wdRevisionsViewOriginal = 1
    End Enum

    Public Enum ExistingFileActions
        CreateNewFile = Utils.ExistingFileMode.CreateNewFile
        Overwrite = Utils.ExistingFileMode.Overwrite
        Skip = Utils.ExistingFileMode.Skip
    End Enum

    Public Enum PDFType
        regular
        pdfa
    End Enum

#End Region

#Region "Settings"

    ''' <summary>
    ''' Answers False to stop the running task.
    ''' </summary>
    Public Delegate Function TPCallback(ByVal data As CDataCallback) As Boolean

    Public Class CGlobalSettings
        Public Callback As TPCallback = Nothing
        Public m_bUseABC As Boolean = False
        Public m_bUseTesseract As Boolean = False
        Public m_sLogFilePath As String = Nothing
        ''' <summary>Nothing means the system temp folder.</summary>
        Public m_sTempFolderPath As String = Nothing
        Public nTimeoutInMilliseconds As Integer = 0
    End Class

    ''' <summary>
    ''' Loading options by key ("CAD.PageMargins", "TEXT.FontSize" ...); a key never set answers
    ''' Nothing.
    ''' </summary>
    Public Class CLoadingSettings
        Private m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetValue(ByVal sKey As String) As Object
            Dim value As Object = Nothing
            m_Values.TryGetValue(sKey, value)
            Return value
        End Function

        Public Sub SetValue(ByVal sKey As String, ByVal value As Object)
            m_Values(sKey) = value
        End Sub
    End Class

    ''' <summary>Margins in 1/100 inch.</summary>
    Public Class CPageMargins
        Public left As Single
        Public top As Single
        Public right As Single
        Public bottom As Single

        Public Sub New(ByVal left As Single, ByVal top As Single, ByVal right As Single, ByVal bottom As Single)
            Me.left = left
            Me.top = top
            Me.right = right
            Me.bottom = bottom
        End Sub
    End Class

    ''' <summary>
    ''' The font of TEXT.LogFont, as a Windows LOGFONT: nFlags 64 is italic, nWeight above 400 bold.
    ''' </summary>
    Public Class CLogFont
        Public sFaceName As String = Nothing
        Public nFlags As Integer = 0
        Public nWeight As Integer = 400
        Public nCharSet As Integer = 0
        Public bVertical As Boolean = False
    End Class

    ''' <summary>Page size in inches.</summary>
    Public Class CPageSize
        Public width As Decimal
        Public height As Decimal
    End Class

    Public Class CSaveSettings
        Public sOutFolder As String = Nothing
        Public nOverwriteExistingFile As ExistingFileActions = ExistingFileActions.CreateNewFile
        Public sPageRange As String = "all"
        Public bReverseOrder As Boolean = False
        Public nPageRangeSelection As EPageRangeSelection = EPageRangeSelection.All
        ''' <summary>Inches; 0 or less means the default page size.</summary>
        Public pageCreationWidth As Decimal = 0
        Public pageCreationHeight As Decimal = 0
        ''' <summary>The source's metadata, handed on through every step of a chain.</summary>
        Public metadataList As List(Of FileMetadataBase) = Nothing
    End Class

    Public Class CMultipageSaveSettings : Inherits CSaveSettings
        Public nMultipageMode As EMultipageMode = EMultipageMode.AsIs
        ''' <summary>Where a combined file takes the new pages: a page index, -1 at the end.</summary>
        Public insertTo As Integer = -1
    End Class

    Public Class CPDFSaveSettings : Inherits CMultipageSaveSettings
        Public nPDFType As PDFType = PDFType.regular
        Public bGrayScale As Boolean = False
        Public bText2Curves As Boolean = False
        Public bMinSize As Boolean = False
        Public sDstPassword As String = Nothing
    End Class

    Public Class CXPSSaveSettings : Inherits CMultipageSaveSettings
        Public bText2Curves As Boolean = False
        Public bMinSize As Boolean = False
    End Class

    Public Class CTEXTSaveSettings : Inherits CMultipageSaveSettings
    End Class

    Public Class CJPEGSaveSettings : Inherits CSaveSettings
        Public nResolution As Integer = 0
        Public nPixelType As EPixelType = EPixelType.PT_RGB_24
        Public nJPGQuality As Integer = 85
        ''' <summary>dpi written into the file; -1 takes nResolution.</summary>
        Public nHorResolution As Integer = -1
        Public nVerResolution As Integer = -1
    End Class

    Public Class CPNGSaveSettings : Inherits CSaveSettings
        Public nResolution As Integer = 0
        Public nPixelType As EPixelType = EPixelType.PT_RGB_24
    End Class

    Public Class CTIFFSaveSettings : Inherits CSaveSettings
        Public nResolution As Integer = 0
        Public nPixelType As EPixelType = EPixelType.PT_RGB_24
        Public nTIFFCompression As Utils.TiffCompression = Utils.TiffCompression.cmprsPackbits
        Public bDithering As Boolean = True
    End Class

    Public Class CGIFSaveSettings : Inherits CSaveSettings
        Public nColors As Integer = 256
        Public bInterlace As Boolean = False
        Public bCreateGlobalPalette As Boolean = True
        Public bNearbyFramesInterpolation As Boolean = False
    End Class

    Public Class CXLSXSaveSettings : Inherits CSaveSettings
    End Class

    Public Class CDOCXSaveSettings : Inherits CSaveSettings
    End Class

    Public Class CMSGSaveSettings : Inherits CSaveSettings
    End Class

    Public Class CPPTXSaveSettings : Inherits CSaveSettings
    End Class

    Public Class CRTFSaveSettings : Inherits CSaveSettings
    End Class

    Public Class CXMLSaveSettings : Inherits CSaveSettings
    End Class

    ''' <summary>
    ''' A text drawn on each printed page; nFontSize 0 draws nothing. sTemplate may hold macros.
    ''' </summary>
    Public Class CPrintTextWatermark
        Public nFontSize As Integer = 0
        Public sFontName As String = "Arial"
        Public sbFontBrush As New Drawing.SolidBrush(Drawing.Color.Black)
        Public sTemplate As String = ""
        Public nHorPosition As EHAlign = EHAlign.Center
        Public nVertPosition As EVAlign = EVAlign.Bottom
        ''' <summary>Degrees, counter-clockwise.</summary>
        Public nRotAngle As Integer = 0
        Public nHorOffset As Integer = 0
        Public nVerOffset As Integer = 0
        Public bIgnoreHardMarginsOnPage As Boolean = False
    End Class

    ''' <summary>Several source pages on one sheet, in a grid.</summary>
    Public Class PagesCollage
        Public nHorPagesOnTheSheet As Integer = 1
        Public nVerPagesOnTheSheet As Integer = 1
        ''' <summary>Gaps between the cells.</summary>
        Public horSpace As Decimal = 0.5D
        Public verSpace As Decimal = 0.5D
        Public bDrawFrameRect As Boolean = False
        Public sbFrameRectBrush As New Drawing.SolidBrush(Drawing.Color.Black)
        Public printTextWatermark As New CPrintTextWatermark
    End Class

    ''' <summary>
    ''' The Integer ids take the System.Drawing.Printing kinds: paper size and source tray by
    ''' RawKind, resolution by kind (negative) or dpi; a negative id keeps the printer's own.
    ''' </summary>
    Public Class CPrintSettings
        Public sPrinterName As String = Nothing
        Public sPageRange As String = "all"
        Public nCopies As Integer = 1
        Public nCollate As Integer = 0
        Public nColorMode As EPrinterColorMode = EPrinterColorMode.AsInPrinter
        Public nDuplexMode As EDuplexMode = EDuplexMode.AsInPrinter
        Public nPageOrientation As EPageOrientation = EPageOrientation.AsInPrinter
        Public nPageRangeSelection As EPageRangeSelection = EPageRangeSelection.All
        Public nReverseOrder As Integer = 0
        Public nScaleMode As EScaleMode = EScaleMode.Fit
        Public nPaperSizeID As Integer = -1
        Public nSourceTrayID As Integer = -1
        Public nResolutionID As Integer = -1
        Public bPrintAsImage As Boolean = False
        Public bVectorizeText As Boolean = False
        Public bPrintCutMarks As Boolean = False
        Public bDisplayPrintArea As Boolean = False
        Public nAutoRotate As EAutoRotation = EAutoRotation.FitPageDimensions
        Public nHorAlign As EHAlign = EHAlign.Center
        Public nVerAlign As EVAlign = EVAlign.Center
        Public nHorOffset As Integer = 0
        Public nVerOffset As Integer = 0
        Public bOverprint As Boolean = False
        Public printTextWatermark As New CPrintTextWatermark
        Public PagesCollage As New PagesCollage
    End Class

#End Region

#Region "Data exchange"

    ''' <summary>
    ''' Progress of a task, handed to TPCallback: the task is split into grains of given weight
    ''' (duration, all adding up to 1), each of nGrainPages pages.
    ''' </summary>
    Public Class CDataCallback
        Public Enum EProcStage
            Start
            Page
            Alive
            Finish
        End Enum

        Public Class CGrain
            Public pid As EProcID
            Public duration As Decimal
        End Class

        Public grains As New List(Of CGrain)
        Public ps As EProcStage = EProcStage.Start
        ''' <summary>Index in grains of the running grain, -1 before the first.</summary>
        Public nGrain As Integer = -1
        Public nGrainPages As Integer = 0
        Public nPage As Integer = 0
    End Class

    Public Class CFileData
        Public m_sFileName As String
        Public m_nFileSize As Long
        Public m_dtModified As Date
        Public m_MacrosWrapper As Utils.MacrosWrapper
        Public m_nIndex As Integer
        Public m_dtDelivered As Date

        Public Sub New(ByVal sFileName As String, ByVal nFileSize As Long, ByVal dtModified As Date, ByVal mw As Utils.MacrosWrapper,
                       Optional ByVal nIndex As Integer = 0, Optional ByVal dtDelivered As Date = Nothing)
            m_sFileName = sFileName
            m_nFileSize = nFileSize
            m_dtModified = dtModified
            m_MacrosWrapper = mw
            m_nIndex = nIndex
            m_dtDelivered = dtDelivered
        End Sub

        Public Sub New(ByVal src As CFileData)
            Me.New(src.m_sFileName, src.m_nFileSize, src.m_dtModified, src.m_MacrosWrapper, src.m_nIndex, src.m_dtDelivered)
        End Sub
    End Class

    Public MustInherit Class FileMetadataBase
    End Class

    Public Class FileMetadataMSG : Inherits FileMetadataBase
        Public info As Dictionary(Of String, String)
    End Class

    Public Class CHelperInfo
        Public procedureID As EProcID
        Public checkInstalledApps As Boolean = False
        Public externalAppsIDs As List(Of EAppID) = Nothing
        Public srcFilesList As List(Of EFileType) = Nothing
        Public dstFilesList As List(Of EFileType) = Nothing
    End Class

    ''' <summary>
    ''' Fields every request carries. sFile may be replaced by a readable temp copy while the
    ''' request runs.
    ''' </summary>
    Public Class CDataExchange
        Public sFile As String = Nothing
        Public saPassword As New HashSet(Of String)
        Public bCanTryAnotherHelper As Boolean = False
        Public jobIniFile As Utils.IniFile = Nothing
        Public helperID As EHelperID
        Public mw As New Utils.MacrosWrapper

        Public Sub New()
        End Sub

        Protected Sub New(ByVal src As CDataExchange)
            If IsNothing(src) Then Return
            sFile = src.sFile
            saPassword = New HashSet(Of String)(src.saPassword)
            bCanTryAnotherHelper = src.bCanTryAnotherHelper
            jobIniFile = src.jobIniFile
            helperID = src.helperID
            mw = src.mw
        End Sub
    End Class

    Public Class GetInfo_DataExchange : Inherits CDataExchange
        Public nMode As EGetInfoMode
        Public nPages As Integer = 0
        Public nColorPages As Integer = 0
        Public nGrayPages As Integer = 0
        Public nPaperSheets As Integer = 0
        Public nDuplexMode As EDuplexMode = 0
        Public sPageRange As String = "all"
        Public sPrinterName As String = Nothing
        Public nFileType As Utils.FileType = Utils.FileType.Unknown
        Public saEmbeddedFilesList As New List(Of CFileData)
        Public metadataList As New List(Of FileMetadataBase)
        ''' <summary>Share of colour pixels (percent) above which a page counts as colour.</summary>
        Public minColorPixelPercentThresold As Decimal = 0

        Public Sub New()
        End Sub

        Public Sub New(ByVal src As GetInfo_DataExchange)
            MyBase.New(src)
        End Sub
    End Class

    Public Class Convert_DataExchange : Inherits CDataExchange
        ''' <summary>One of the C*SaveSettings classes; its exact type gives the target format.</summary>
        Public SaveSettings As Object = Nothing
        Public _sMessageHeader As String = Nothing
        Public saOutFilesList As New List(Of CFileData)

        Public Sub New()
        End Sub

        ''' <summary>The copy gets its own, empty, output list.</summary>
        Public Sub New(ByVal src As Convert_DataExchange)
            MyBase.New(src)
            If IsNothing(src) Then Return
            SaveSettings = src.SaveSettings
            _sMessageHeader = src._sMessageHeader
        End Sub
    End Class

    Public Class OCR_DataExchange : Inherits CDataExchange
        Public SaveSettings As Object = Nothing
        Public nOCRResolution As Integer = 300
        Public OCRLanguages As New HashSet(Of Utils.OCRLanguage)
        Public saOutFilesList As New List(Of CFileData)

        Public Sub New()
        End Sub

        Public Sub New(ByVal src As OCR_DataExchange)
            MyBase.New(src)
            If IsNothing(src) Then Return
            SaveSettings = src.SaveSettings
            nOCRResolution = src.nOCRResolution
            OCRLanguages = New HashSet(Of Utils.OCRLanguage)(src.OCRLanguages)
        End Sub
    End Class

    Public Class Extract_DataExchange : Inherits CDataExchange
        Public sOutFolder As String = Nothing
        Public saAttachmentFilesIncludeMasks As New HashSet(Of String)
        Public saAttachmentFilesExcludeMasks As New HashSet(Of String)
        Public saExtractedFilesList As New List(Of CFileData)
    End Class

    Public Class Print_DataExchange : Inherits CDataExchange
        Public PrintSettings As New CPrintSettings
        Public bStartNewPrintSession As Boolean = False
        Public nPrintedPages As Integer = 0
    End Class

    Public Class PrintList_DataExchange : Inherits CDataExchange
        Public CommonPrintSettings As New CPrintSettings
        Public bStartNewPrintSession As Boolean = False
    End Class

    Public Class Combine_DataExchange : Inherits CDataExchange
        Public saFilesList As New List(Of CFileData)
    End Class

    Public Class Collage_DataExchange : Inherits CDataExchange
        Public saFilesList As New List(Of CFileData)
    End Class

    Public Class GetList_DataExchange : Inherits CDataExchange
    End Class

#End Region

End Namespace
