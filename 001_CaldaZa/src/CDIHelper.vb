' Routes document jobs to a set of format-specific helper objects: page and colour-page forecasts,
' embedded-file listing, file-type detection, metadata, conversion, OCR, printing, combining and
' collaging. The constructor builds each helper once and stores it by EHelperID in m_HelpersDict.
' The helpers share one log path, one working folder under the temp path and one
' CPrintersAbilities instance. Public methods either take the helper named by the caller's
' helperID or, for info queries, pick one by file extension or detected type, then call it late
' bound through Object. After a helper returns, the working folder is cleared. Dispose disposes
' the helpers, then the printer abilities, and finally removes the folder.
Imports System.Collections.Generic
Imports CaldaZa.ITaskProc

'====================================================================================================


'================================================================================================
'       class CDIHelper
'================================================================================================

Friend Class CDIHelper
    Implements IDisposable

#Region "Private fields definition"

    '1. Helpers' fields

    Private m_sHelperFolder As String = Nothing

    '2. Common classes' fields

    Private m_AppInfo As Utils.AppsInfo = Nothing
    ''' <summary>
    ''' Does the file-type detection behind GetFileTypeByExt, GetFileTypeBySignature and
    ''' GetFileMetadata; it is created in the constructor and used on every detection call.
    ''' </summary>
    Private m_FileInfo As Utils.FilesInfo = Nothing
    ''' <summary>
    ''' Log path taken from the global settings and handed to most helpers, so their messages and
    ''' this class's messages go to the same log.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' One instance, passed by reference to each helper constructor that takes printer abilities,
    ''' so a session released in PrintFile or PrintFiles is released for those helpers too. Dispose
    ''' disposes it only after all helpers.
    ''' </summary>
    Private m_PrintersAbilities As New CPrintersAbilities()

    ''' <summary>
    ''' Stores each helper as Object, so calls such as ConvertFile or PrintFile bind at run time.
    ''' ABCPDF and PatagamesOCR are always keys but may hold Nothing, which is why callers test
    ''' IsNothing; an id never added makes the indexer throw KeyNotFoundException. The dictionary is
    ''' empty only after Dispose, and the Any() checks report that state as rc_NotInitialized.
    ''' </summary>
    Private m_HelpersDict As New Dictionary(Of EHelperID, Object)

#End Region

#Region "Private methods definition"

    '------------------------------------------------------------------------------------------------
    ' Purpose: Return path for temp folder.

    Private Function GetTempFolderPath(ByVal gs As CGlobalSettings,
                                            ByVal sHelperID As String) As String
        Dim sTempFolder As String = Nothing
        ' A missing settings object or temp path falls back to the user's temp folder from
        ' IO.Path.GetTempPath.
        If IsNothing(gs) OrElse IsNothing(gs.m_sTempFolderPath) Then
            sTempFolder = IO.Path.GetTempPath()
        Else
            sTempFolder = gs.m_sTempFolderPath
        End If

        ' The working folder comes from the chosen base folder and the id string; the constructor
        ' passes "CaldaZa".
        Return CFileTools.GetProcessableFolder(sTempFolder, sHelperID)
    End Function

    '----------------------------------------------------------------------------------------------------

    Private Function GetFileTypeByExt(ByRef dataExchange As GetInfo_DataExchange) As ERetCode
        ' Differs from GetFileTypeBySignature only in the third argument, False here. The type is
        ' written into dataExchange.nFileType through ByRef, and any non-zero code is logged and
        ' returned to GetDocInfo unchanged.
        Dim rc As Utils.ERetCode = m_FileInfo.GetFileType(dataExchange.sFile, dataExchange.nFileType, False)
        If Not rc = 0 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::GetFileTypeByExt() error: '" & Utils.Func.GetErrorCodeString(rc) & "'.")
        End If
        Return rc
    End Function

    '----------------------------------------------------------------------------------------------------

    Private Function GetFileTypeBySignature(ByRef dataExchange As GetInfo_DataExchange) As ERetCode
        ' Same call with True as the third argument; failures are logged the same way.
        Dim rc As Utils.ERetCode = m_FileInfo.GetFileType(dataExchange.sFile, dataExchange.nFileType, True)
        If Not rc = 0 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::GetFileTypeBySignature() error: '" & Utils.Func.GetErrorCodeString(rc) & "'.")
        End If
        Return rc
    End Function

    '----------------------------------------------------------------------------------------------------

#End Region

#Region "Public functional"

    ''' <summary>
    ''' Without global settings the defaults of CGlobalSettings apply.
    ''' </summary>
    Public Sub New(ByVal gs As CGlobalSettings)
        ' A Nothing argument is replaced by default settings, so gs is never Nothing below this
        ' line.
        If IsNothing(gs) Then gs = New CGlobalSettings
        m_sLogFilePath = gs.m_sLogFilePath
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::New() entry point")
        '1. Helpers' initialization

        m_sHelperFolder = GetTempFolderPath(gs, "CaldaZa")
        '2. Classes' initialization

        m_AppInfo = New Utils.AppsInfo
        m_FileInfo = New Utils.FilesInfo

        ' Helpers that take a callback all receive this one; it stays Nothing when the settings
        ' carry none.
        Dim callback As TPCallback = Nothing
        If Not IsNothing(gs) Then callback = gs.Callback
        CLogging.SpannedMsgToLog(m_sLogFilePath, "gs.m_bUseABC = " + gs.m_bUseABC.ToString)
        ' With ABC off, the ABCPDF key is still added with the value Nothing. Lookups by index
        ' therefore succeed, and the forecasts skip the formats that need this helper instead of
        ' throwing.
        If gs.m_bUseABC = True Then
            Dim abcHelper = New CABCHelper(m_sHelperFolder, gs, m_sLogFilePath, m_PrintersAbilities)
            m_HelpersDict.Add(EHelperID.ABCPDF, abcHelper)
        Else
            m_HelpersDict.Add(EHelperID.ABCPDF, Nothing)
        End If
        ' The PDFium helper must be created before the Excel, OpenOffice, Outlook, OCR, Project,
        ' SolidEdge and Zebra helpers, because each of them receives this same instance.
        Dim PDFiumHlp = New CPDFiumHelper(m_sHelperFolder, callback, m_sLogFilePath, m_PrintersAbilities)
        ' Dictionary.Add throws on a repeated key, so each EHelperID may be registered only once
        ' in this constructor.
        m_HelpersDict.Add(EHelperID.PatagamesPdfium, PDFiumHlp)
        m_HelpersDict.Add(EHelperID.Acrobat, New CAcrobatHelper(m_sHelperFolder, m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.CorelDraw, New CCorelDrawHelper(m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.Excel, New CExcelHelper(m_sLogFilePath, gs, PDFiumHlp, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.GDIImage, New CGDIImageHelper(m_sHelperFolder, callback, m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.OpenOffice, New COpenOfficeHelper(m_sHelperFolder, PDFiumHlp, m_sLogFilePath, m_PrintersAbilities))
        ' The Word helper is shared the same way and must come before the Outlook and Rebex
        ' helpers, which receive it.
        Dim wordHlp = New CWordHelper(m_sHelperFolder, m_sLogFilePath, gs, m_PrintersAbilities)
        m_HelpersDict.Add(EHelperID.Word, wordHlp)
        m_HelpersDict.Add(EHelperID.Outlook, New COutlookHelper(m_sHelperFolder, wordHlp, PDFiumHlp, m_sLogFilePath))
        ' The OCR key follows the ABCPDF pattern: it is always present and holds Nothing when
        ' Tesseract use is off, which makes OCRFile return rc_UnsupportedFeature for it.
        If gs.m_bUseTesseract = True Then
            m_HelpersDict.Add(EHelperID.PatagamesOCR, New CPatagamesOCRHelper(m_sHelperFolder, PDFiumHlp, callback, m_sLogFilePath))
        Else
            m_HelpersDict.Add(EHelperID.PatagamesOCR, Nothing)
        End If
        m_HelpersDict.Add(EHelperID.PowerPoint, New CPowerPointHelper(m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.Project, New CProjectHelper(m_sHelperFolder, PDFiumHlp, m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.Publisher, New CPublisherHelper(m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.Rebex, New CRebexHelper(m_sHelperFolder, wordHlp, m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.SharpCompress, New CSharpCompressHelper(callback, m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.SolidEdge, New CSolidEdgeHelper(m_sHelperFolder, PDFiumHlp, m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.SolidWorks, New CSolidWorksHelper(m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.Visio, New CVisioHelper(m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.ZebraHelper, New CZebraHelper(m_sHelperFolder, PDFiumHlp, m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.GhostScript, New CGhostHelper(m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.GPHelper, New CGPHelper(m_sHelperFolder, callback, m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.ChromeHelper, New CChromeHelper(m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.CCadLibHelper, New CCadLibHelper(m_sLogFilePath, callback, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.ABCImageHelper, New CABCImageHelper(m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.GhostPCL, New CGhostPCLHelper(m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.XPSHelper, New CXPSHelper(m_sLogFilePath, gs, callback, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.EDrawingsHelper, New CEDrawingsHelper(m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.MCad, New CMCADHelper(m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.XML, New CXMLHelper(m_sHelperFolder, m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.TEXT, New CTEXTHelper(m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.Notepad, New CNotepadHelper(m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.PST, New CPSTHelper(callback, m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.InventorViewHelper, New CInventorViewHelper(m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.Wordpad, New CWordpadHelper(m_sLogFilePath, gs))
        m_HelpersDict.Add(EHelperID.P7M, New CP7MHelper(m_sLogFilePath))
        m_HelpersDict.Add(EHelperID.PatagamesPdfiumList, New CPDFiumHelperList(m_sHelperFolder, callback, m_sLogFilePath, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.EOPdf, New CEOPdfHelper(m_sHelperFolder, m_sLogFilePath, gs, m_PrintersAbilities))
        m_HelpersDict.Add(EHelperID.DirectPrintHelper, New CDirectPrintHelper(m_sLogFilePath))
    End Sub

    '------------------------------------------------------------------------------------------------

    Private Sub DisposeHelper(ByRef hlp As Object)
        ' Helpers are disposed late bound and entries holding Nothing are skipped. An exception
        ' from one helper is swallowed, so the loop in Dispose still reaches the remaining
        ' helpers.
        If Not IsNothing(hlp) Then
            Try
                hlp.Dispose()
            Catch ex As Exception

            End Try
            hlp = Nothing
        End If
    End Sub

    '------------------------------------------------------------------------------------------------

    Public Sub ClearHelperFolder()
        ' Empties the working folder but keeps it for the next call; only Dispose removes the
        ' folder itself.
        CFileTools.ClearFolder(m_sHelperFolder)
    End Sub

    '------------------------------------------------------------------------------------------------

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Helpers are disposed before the shared printer abilities because each was
            ' constructed holding that object.
            For Each kvp In m_HelpersDict
                DisposeHelper(kvp.Value)
            Next
            m_HelpersDict.Clear()
            m_PrintersAbilities.Dispose()
            m_PrintersAbilities = Nothing
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "Error in CDIHelper::Dispose(). Exception message: " + ex.Message)
        End Try
        ' The folder removal sits outside the Try, so it still runs when disposing a helper or the
        ' printer abilities threw.
        CLogging.SpannedMsgToLog(m_sLogFilePath, "Attempt to remove folder: " + m_sHelperFolder)
        CFileTools.RemoveFolder(m_sHelperFolder)
    End Sub

    '------------------------------------------------------------------------------------------------

#End Region

#Region "Helpers' initializing subroutines"

    Private Function GetFileMetadata(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        ' The helper is chosen from the detected file type, not from a caller-supplied id. Only
        ' the mail, PDF and drawing types below are handled; any other type gives
        ' rc_UnsupportedFileType.
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        Dim rc As ERetCode = ERetCode.rc_UnsupportedFileType
        Dim PDFiumHlp As CPDFiumHelper = m_HelpersDict(EHelperID.PatagamesPdfium)
        Dim gpHlp = CType(m_HelpersDict(EHelperID.GPHelper), CGPHelper)
        Dim rebexHlp = CType(m_HelpersDict(EHelperID.Rebex), CRebexHelper)
        Dim nFileType As Utils.FileType = Utils.FileType.Unknown
        ' The detector's return code is not checked. Whatever type it leaves in nFileType picks
        ' the branch, and the starting value Unknown falls to Case Else.
        m_FileInfo.GetFileType(dataExchange.sFile, nFileType, False)

        Try
            Select Case nFileType
                Case Utils.FileType.Msg, Utils.FileType.Eml
                    rc = rebexHlp.GetFileMetadata(dataExchange, ls)
                Case Utils.FileType.PDF
                    rc = PDFiumHlp.GetFileMetadata(dataExchange, ls)
                Case Utils.FileType.Dwg, Utils.FileType.Dxf, Utils.FileType.Dwf
                    rc = gpHlp.GetFileMetadata(dataExchange, ls)
                Case Else
                    rc = ERetCode.rc_UnsupportedFileType
            End Select
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::GetFileMetadata() exception: " + ex.Message)
            ' An exception from a helper is logged and turned into rc_FileLoadingFailed instead of
            ' reaching GetDocInfo.
            rc = ERetCode.rc_FileLoadingFailed
        End Try

        ' Reached after success and failure alike, because nothing inside the Try returns.
        ClearHelperFolder()
        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Private Function ForecastTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        ' The counters are zeroed before the initialization check, so figures from an earlier file
        ' are not left behind even when the method returns rc_NotInitialized.
        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0

        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized

        ' Each lookup uses the indexer, so every key must exist. abcHlp is Nothing when ABC is
        ' off, and its branch then leaves rc at rc_UnsupportedFileType through Exit Select.
        Dim abcHlp As CABCHelper = m_HelpersDict(EHelperID.ABCPDF)
        Dim crlHlp As CCorelDrawHelper = m_HelpersDict(EHelperID.CorelDraw)
        Dim excelHlp As CExcelHelper = m_HelpersDict(EHelperID.Excel)
        Dim gdiHlp As CGDIImageHelper = m_HelpersDict(EHelperID.GDIImage)
        Dim ooHlp As COpenOfficeHelper = m_HelpersDict(EHelperID.OpenOffice)
        Dim outlookHlp As COutlookHelper = m_HelpersDict(EHelperID.Outlook)
        Dim PDFiumHlp As CPDFiumHelper = m_HelpersDict(EHelperID.PatagamesPdfium)
        Dim pwrPntHlp As CPowerPointHelper = m_HelpersDict(EHelperID.PowerPoint)
        Dim projectHlp As CProjectHelper = m_HelpersDict(EHelperID.Project)
        Dim publisherHlp As CPublisherHelper = m_HelpersDict(EHelperID.Publisher)
        Dim seHlp As CSolidEdgeHelper = m_HelpersDict(EHelperID.SolidEdge)
        Dim swHlp As CSolidWorksHelper = m_HelpersDict(EHelperID.SolidWorks)
        Dim vsHlp As CVisioHelper = m_HelpersDict(EHelperID.Visio)
        Dim wordHlp As CWordHelper = m_HelpersDict(EHelperID.Word)
        Dim zebraHlp As CZebraHelper = m_HelpersDict(EHelperID.ZebraHelper)
        Dim ccadHlp As CCadLibHelper = m_HelpersDict(EHelperID.CCadLibHelper)
        Dim abcImgHlp As CABCImageHelper = m_HelpersDict(EHelperID.ABCImageHelper)
        Dim xpsHlp As CXPSHelper = m_HelpersDict(EHelperID.XPSHelper)
        Dim gpHlp As CGPHelper = m_HelpersDict(EHelperID.GPHelper)

        Dim rc As ERetCode = ERetCode.rc_UnsupportedFileType

        Try
            ' Dispatch is by lower-cased extension, so ".PDF" and ".pdf" take the same branch, and
            ' an unlisted extension leaves rc at rc_UnsupportedFileType.
            Select Case CFileTools.GetFileExt(dataExchange.sFile).ToLower()
                Case ".emf", ".wmf", ".png", ".bmp",
                     ".jpg", ".jpeg", ".jpe", ".tga", ".pcx", ".psd",
                     ".eps", ".dib", ".jbg", ".jbig", ".svg", ".svgz"
                    ' These image formats are counted without opening the file. CCommon gets a
                    ' fixed 1 together with the requested page range. The paper sheets then follow
                    ' from that page count, the duplex mode and the printer, through the shared
                    ' printer abilities.
                    dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(1, dataExchange.sPageRange, 1)
                    dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
                    rc = ERetCode.rc_Ok

                ' TIFF and GIF go to the GP helper with the loading settings instead of taking the
                ' fixed count above.
                Case ".tif", ".tiff", ".gif"
                    rc = gpHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".swf", ".ps", ".pdb"
                    ' If the helper is Nothing the Select ends with rc still
                    ' rc_UnsupportedFileType. This helper receives the log path rather than the
                    ' loading settings.
                    If IsNothing(abcImgHlp) Then Exit Select
                    rc = abcImgHlp.CalculateTotalPagesQuantity(dataExchange, m_sLogFilePath)

                Case ".doc", ".dot", ".docx", ".dotx",
                     ".docm", ".dotm", ".rtf", ".txt",
                     ".wpd", ".mht", ".mhtml", ".xml", ".htm", ".html"
                    ' Word is tried first. OpenOffice is tried only when Word reports
                    ' rc_COMServerCreationFailed; any other failure code from Word is returned as
                    ' it is.
                    rc = wordHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    If rc = ERetCode.rc_COMServerCreationFailed Then
                        rc = ooHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    End If

                Case ".odt"
                    rc = ooHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    ' Here the order is reversed and the fallback is wider. ERetCode converts to
                    ' Boolean, so any non-zero code from OpenOffice makes Word try. Example:
                    ' OpenOffice returns rc_FileLoadingFailed, Word then succeeds, and the method
                    ' reports Word's code.
                    If rc Then rc = wordHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".wps"
                    rc = wordHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                Case ".msg", ".eml"
                    rc = outlookHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".ppt", ".pptx", ".pptm", ".pot", ".potm",
                     ".potx", ".pps", ".ppsx", ".ppsm"
                    ' Same rule as the Word branch: OpenOffice is consulted only after
                    ' rc_COMServerCreationFailed from PowerPoint.
                    rc = pwrPntHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    If rc = ERetCode.rc_COMServerCreationFailed Then
                        rc = ooHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    End If
                Case ".odp"
                    rc = ooHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    ' Same as .odt: any non-zero code from OpenOffice passes the file to
                    ' PowerPoint.
                    If rc Then rc = pwrPntHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".xls", ".xlsx", ".xlsm", ".xlt", ".xltm",
                     ".xltx", ".xlsb", ".csv"
                    ' Excel follows the Word pattern, with OpenOffice only after
                    ' rc_COMServerCreationFailed.
                    rc = excelHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    If rc = ERetCode.rc_COMServerCreationFailed Then
                        rc = ooHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    End If
                Case ".ods"
                    rc = ooHlp.CalculateTotalPagesQuantity(dataExchange, ls)
                    ' Mirrors .odt: any non-zero code from OpenOffice passes the file to Excel.
                    If rc Then rc = excelHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".pub"
                    rc = publisherHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".vsd", ".vst", ".vtx", ".vss",
                     ".vssx", ".vsdx", ".vstx"
                    rc = vsHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".odg", ".odf"
                    ' No fallback here; OpenOffice's code is the result.
                    rc = ooHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".mpp"
                    rc = projectHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".xps"
                    rc = xpsHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".dft"
                    rc = seHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".pdf"
                    rc = PDFiumHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".php", ".vbs", ".vb", ".cmd", ".bat",
                     ".cpp", ".h", ".java", ".oxps"
                    ' These source, script and OXPS files need the ABC PDF helper, which is
                    ' Nothing unless m_bUseABC was set. Without it they report
                    ' rc_UnsupportedFileType.
                    If IsNothing(abcHlp) Then Exit Select
                    rc = abcHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".zpl"
                    rc = zebraHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".slddrw", ".sldprt", ".sldasm", ".igs"
                    rc = swHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".cdr", ".cgm"
                    rc = crlHlp.CalculateTotalPagesQuantity(dataExchange, ls)

                Case ".dxf", ".dwg"
                    ' Page counts for .dxf and .dwg come from the CAD library helper, while
                    ' GetFileMetadata sends the same drawing types to the GP helper.
                    rc = ccadHlp.CalculateTotalPagesQuantity(dataExchange, ls)
            End Select
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::ForecastTotalPagesQuantity() exception: " + ex.Message)
            rc = ERetCode.rc_FileLoadingFailed
        End Try

        ' The working folder is emptied after every path through the Try, exceptions included;
        ' only the early rc_NotInitialized return skips it.
        ClearHelperFolder()
        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Private Function ForecastColorPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        ' Resetting nPages matters when GetDocInfo asks for both total and colour pages. The total
        ' from ForecastTotalPagesQuantity is discarded and, on success, replaced by gray plus
        ' colour pages.
        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0

        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized

        ' Only these four helpers take part; extensions outside the lists below keep
        ' rc_UnsupportedFileType.
        Dim abcHlp As CABCHelper = m_HelpersDict(EHelperID.ABCPDF)
        Dim gdiHlp As CGDIImageHelper = m_HelpersDict(EHelperID.GDIImage)
        Dim outlookHlp As COutlookHelper = m_HelpersDict(EHelperID.Outlook)
        Dim PDFiumHlp As CPDFiumHelper = m_HelpersDict(EHelperID.PatagamesPdfium)

        Dim rc As ERetCode = ERetCode.rc_UnsupportedFileType

        Try
            Select Case CFileTools.GetFileExt(dataExchange.sFile).ToLower()
                Case ".emf", ".wmf", ".png", ".bmp",
                     ".jpg", ".jpeg", ".jpe", ".tif", ".tiff", ".gif"
                    ' Raster and metafile images, multi-frame TIFF and GIF included, are
                    ' classified by the GDI image helper.
                    rc = gdiHlp.CalculateColorPagesQuantity(dataExchange, ls)

                Case ".msg", ".eml"
                    rc = outlookHlp.CalculateColorPagesQuantity(dataExchange, ls)

                Case ".pdf"
                    ' Colour counting for PDF depends on the ABC helper; with ABC off, rc stays
                    ' rc_UnsupportedFileType.
                    If Not IsNothing(abcHlp) Then rc = abcHlp.CalculateColorPagesQuantity(dataExchange, ls)

                Case ".xps", ".oxps", ".psd", ".eps", ".swf",
                     ".ps", ".pdb", ".doc", ".dot", ".docx",
                     ".dotx", ".docm", ".dotm", ".rtf", ".odt",
                     ".txt", ".htm", ".html", ".ppt", ".pptx",
                     ".pptm", ".pot", ".potm", ".potx", ".pps",
                     ".ppsx", ".ppsm", ".odp", ".xls", ".xlsx",
                     ".xlsm", ".xlt", ".xltm", ".xltx", ".xlsb",
                     ".ods"
                    ' These document, presentation, spreadsheet, XPS and PostScript-like formats
                    ' also need the ABC helper and are unsupported when it is Nothing.
                    If Not IsNothing(abcHlp) Then rc = abcHlp.CalculateColorPagesQuantity(dataExchange, ls)
            End Select
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::ForecastColorPagesQuantity() exception: " + ex.Message)
            ' Unlike the other dispatchers, an exception returns at once, so neither the page sum
            ' below nor ClearHelperFolder runs on this path.
            Return ERetCode.rc_FileLoadingFailed
        End Try

        ' Example: a helper reporting 3 gray and 2 colour pages gives nPages = 5. On failure
        ' nPages is not recomputed.
        If rc = ERetCode.rc_Ok Then dataExchange.nPages = dataExchange.nGrayPages + dataExchange.nColorPages

        ClearHelperFolder()

        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Private Function GetEmbeddedFilesList(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        ' As in the forecasts, the helper is chosen by lower-cased extension. An unlisted
        ' extension returns rc_UnsupportedFileType without any helper touching dataExchange.
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized

        Dim PDFiumHlp As CPDFiumHelper = m_HelpersDict(EHelperID.PatagamesPdfium)
        Dim rebexHlp As CRebexHelper = m_HelpersDict(EHelperID.Rebex)
        Dim sharpHlp As CSharpCompressHelper = m_HelpersDict(EHelperID.SharpCompress)
        Dim pstHlp As CPSTHelper = m_HelpersDict(EHelperID.PST)
        Dim p7mHlp As CP7MHelper = m_HelpersDict(EHelperID.P7M)

        Dim rc As ERetCode = ERetCode.rc_UnsupportedFileType

        Try
            Select Case CFileTools.GetFileExt(dataExchange.sFile).ToLower()
                Case ".pdf"
                    rc = PDFiumHlp.GetEmbeddedFilesList(dataExchange, ls)

                Case ".msg", ".eml"
                    rc = rebexHlp.GetEmbeddedFilesList(dataExchange, ls)

                Case ".zip", ".rar", ".tar", ".gz", ".bz2",
                     ".lz", ".xz", ".7z"
                    ' Every listed archive extension goes to the same SharpCompress helper, which
                    ' gets the callback given at construction.
                    rc = sharpHlp.GetEmbeddedFilesList(dataExchange, ls)

                Case ".pst", ".ost"
                    rc = pstHlp.GetEmbeddedFilesList(dataExchange, ls)

                Case ".p7m"
                    rc = p7mHlp.GetEmbeddedFilesList(dataExchange, ls)
            End Select
        Catch ex As System.Exception
            ' The exception is logged and rc becomes rc_FileLoadingFailed, as in the forecast
            ' methods.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::GetAttachmentsQuantity() exception: " + ex.Message)
            rc = ERetCode.rc_FileLoadingFailed
        End Try

        ClearHelperFolder()

        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function GetDocInfo(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        ' The steps chosen by the bit flags in nMode run in a fixed order: total pages, colour
        ' pages, embedded files, type by extension, type by signature, then metadata.
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::GetDocInfo(...) entry point")
        ' Returned unchanged when nMode selects no step.
        Dim rc As ERetCode = ERetCode.rc_UndefinedError
        ' Existence is checked before the keeper is created, so a missing file returns
        ' rc_FileNotFound without any keeper.
        If Not CFileTools.IsFileExists(dataExchange.sFile) Then Return ERetCode.rc_FileNotFound
        ' One CSrcFileKeeper covers all requested steps, and Using disposes it on every exit,
        ' including the early Returns below.
        Using New CSrcFileKeeper(dataExchange.sFile, m_sLogFilePath, m_sHelperFolder)
            If dataExchange.nMode And EGetInfoMode.GetPages Then
                rc = ForecastTotalPagesQuantity(dataExchange, ls)
                ' A failed page forecast stops the run, and the colour step below does the same,
                ' so later steps are skipped.
                If Not rc = 0 Then Return rc
            End If
            If dataExchange.nMode And EGetInfoMode.GetColorPages Then
                rc = ForecastColorPagesQuantity(dataExchange, ls)
                If Not rc = 0 Then Return rc
            End If
            ' From here on, failures do not stop the run and each step overwrites rc, so the
            ' caller sees only the last executed step's code. Example: GetEmbeddedFilesList plus
            ' GetFileTypeByExt on a .docx gives rc_UnsupportedFileType from the list step, then
            ' the type step's code replaces it.
            If dataExchange.nMode And EGetInfoMode.GetEmbeddedFilesList Then
                rc = GetEmbeddedFilesList(dataExchange, ls)
            End If
            If dataExchange.nMode And EGetInfoMode.GetFileTypeByExt Then
                rc = GetFileTypeByExt(dataExchange)
            End If
            If dataExchange.nMode And EGetInfoMode.GetFileTypeBySignature Then
                rc = GetFileTypeBySignature(dataExchange)
            End If
            If dataExchange.nMode And EGetInfoMode.GetFileMetadata Then
                rc = GetFileMetadata(dataExchange, ls)
            End If
        End Using
        ' Reached only when no early Return fired; each step above has already cleared the folder
        ' after its own helper call.
        ClearHelperFolder()
        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::ConvertFile(...) entry point")
        ' A non-empty dictionary means the constructor has run and Dispose has not.
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        If Not CFileTools.IsFileExists(dataExchange.sFile) Then Return ERetCode.rc_FileNotFound

        ' The output folder is created when CFileTools.IsFileExists reports it absent; a creation
        ' failure is logged and becomes rc_CantCreateOutputFolder before any helper runs.
        If Not CFileTools.IsFileExists(dataExchange.SaveSettings.sOutFolder) Then
            Try
                CFileTools.CreateFolder(dataExchange.SaveSettings.sOutFolder)
            Catch ex As System.Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::ConvertFile(...) throws an exception: '" + ex.Message + "'")
                Return ERetCode.rc_CantCreateOutputFolder
            End Try
        End If
        Dim hlp = Nothing
        ' An id that is not a key throws KeyNotFoundException from the indexer. It is logged and
        ' mapped to rc_UnsupportedFeature, the same code as a helper switched off as Nothing.
        Try
            hlp = m_HelpersDict(dataExchange.helperID)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::ConvertFile(...) throws an exception: '" + ex.Message + "'")
            Return ERetCode.rc_UnsupportedFeature
        End Try
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If

        Using New CSrcFileKeeper(dataExchange.sFile, m_sLogFilePath, m_sHelperFolder)
            ' hlp is Object, so ConvertFile is resolved at run time. A helper without such a
            ' method raises MissingMemberException, which is not caught here.
            Dim rc = hlp.ConvertFile(dataExchange, ls)
            ' The folder is cleared inside the Using, before the keeper is disposed. An exception
            ' from the helper leaves this line unrun.
            ClearHelperFolder()
            Return rc
        End Using
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::ExtractEmbeddedFiles(...) entry point")
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        If Not CFileTools.IsFileExists(dataExchange.sFile) Then Return ERetCode.rc_FileNotFound
        If Not CFileTools.IsFileExists(dataExchange.sOutFolder) Then
            Try
                CFileTools.CreateFolder(dataExchange.sOutFolder)
            Catch ex As System.Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::ExtractEmbeddedFiles(...) throws an exception: '" + ex.Message + "'")
                Return ERetCode.rc_CantCreateOutputFolder
            End Try
        End If
        ' This lookup has no Try, so an unregistered helperID reaches the caller as
        ' KeyNotFoundException instead of rc_UnsupportedFeature.
        Dim hlp = m_HelpersDict(dataExchange.helperID)
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        Using New CSrcFileKeeper(dataExchange.sFile, m_sLogFilePath, m_sHelperFolder)
            ' Late bound like ConvertFile; the helper's code is returned after the folder is
            ' cleared.
            Dim rc = hlp.ExtractEmbeddedFiles(dataExchange, ls)
            ClearHelperFolder()
            Return rc
        End Using
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function GetHelperInfo(ByVal helperID As EHelperID, ByRef dataExchange As CHelperInfo) As ERetCode
        ' The three output lists are cleared and set to Nothing before the helper fills
        ' dataExchange, so entries from an earlier call cannot survive. Clear also empties any
        ' list the caller still references.
        If Not IsNothing(dataExchange.externalAppsIDs) Then
            dataExchange.externalAppsIDs.Clear()
            dataExchange.externalAppsIDs = Nothing
        End If
        If Not IsNothing(dataExchange.srcFilesList) Then
            dataExchange.srcFilesList.Clear()
            dataExchange.srcFilesList = Nothing
        End If
        If Not IsNothing(dataExchange.dstFilesList) Then
            dataExchange.dstFilesList.Clear()
            dataExchange.dstFilesList = Nothing
        End If
        ' Lookup without a Try, as in ExtractEmbeddedFiles. This method opens no file and leaves
        ' the working folder alone.
        Dim hlp = m_HelpersDict(helperID)
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        ' The shared AppsInfo instance goes to the helper, which fills dataExchange and supplies
        ' the return code.
        Return hlp.FillHelperInfo(m_AppInfo, dataExchange)
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function OCRFile(ByRef dataExchange As OCR_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::OCRFile(...) entry point")
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized

        ' Only the output folder is prepared here; the source path goes straight to CSrcFileKeeper
        ' and the helper.
        If Not CFileTools.IsFileExists(dataExchange.SaveSettings.sOutFolder) Then
            Try
                CFileTools.CreateFolder(dataExchange.SaveSettings.sOutFolder)
            Catch ex As System.Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::OCRFile(...) throws an exception: '" + ex.Message + "'")
                Return ERetCode.rc_CantCreateOutputFolder
            End Try
        End If
        ' PatagamesOCR resolves to Nothing when Tesseract use was off at construction, which gives
        ' rc_UnsupportedFeature.
        Dim hlp = m_HelpersDict(dataExchange.helperID)
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        Using New CSrcFileKeeper(dataExchange.sFile, m_sLogFilePath, m_sHelperFolder)
            Dim rc = hlp.OCRFile(dataExchange, ls)
            ClearHelperFolder()
            Return rc
        End Using
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::PrintFile(...) entry point")
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        If Not CFileTools.IsFileExists(dataExchange.sFile) Then Return ERetCode.rc_FileNotFound
        Dim hlp = Nothing
        Try
            hlp = m_HelpersDict(dataExchange.helperID)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::PrintFile(...) throws an exception: '" + ex.Message + "'")
            Return ERetCode.rc_UnsupportedFeature
        End Try
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        Using New CSrcFileKeeper(dataExchange.sFile, m_sLogFilePath, m_sHelperFolder)
            CLogging.SpannedMsgToLog(m_sLogFilePath, "dataExchange.bStartNewPrintSession = " + dataExchange.bStartNewPrintSession.ToString())
            ' Starting a new session releases the target printer in the shared CPrintersAbilities
            ' before the helper prints. The helper holds that same instance, so it begins from a
            ' released session for this printer.
            If dataExchange.bStartNewPrintSession Then
                m_PrintersAbilities.ReleaseSession(dataExchange.PrintSettings.sPrinterName)
            End If
            ' Late bound; the helper receives dataExchange by reference and may write results into
            ' it.
            Dim rc = hlp.PrintFile(dataExchange, ls)
            ClearHelperFolder()
            Return rc
        End Using
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function CombineFilesList(ByRef dataExchange As Combine_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::CombineFilesList(...) entry point")
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        ' A Nothing or empty list returns rc_FileListIsEmpty before any helper lookup. Unlike the
        ' single-file operations, no existence check or CSrcFileKeeper is applied.
        If IsNothing(dataExchange.saFilesList) OrElse dataExchange.saFilesList.Count() < 1 Then Return ERetCode.rc_FileListIsEmpty

        Dim hlp = Nothing
        Try
            hlp = m_HelpersDict(dataExchange.helperID)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::CombineFilesList(...) throws an exception: '" + ex.Message + "'")
            Return ERetCode.rc_UnsupportedFeature
        End Try
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        ' Late bound, so the chosen helper must expose CombineFilesList taking these two
        ' arguments.
        Dim rc = hlp.CombineFilesList(dataExchange, ls)
        ClearHelperFolder()
        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function CollageFilesList(ByRef dataExchange As Collage_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::CollageFilesList(...) entry point")
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        ' Same list and lookup checks as CombineFilesList.
        If IsNothing(dataExchange.saFilesList) OrElse dataExchange.saFilesList.Count() < 1 Then Return ERetCode.rc_FileListIsEmpty
        Dim hlp = Nothing
        Try
            hlp = m_HelpersDict(dataExchange.helperID)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::CollageFilesList(...) throws an exception: '" + ex.Message + "'")
            Return ERetCode.rc_UnsupportedFeature
        End Try
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        ' Late bound; the folder is cleared only after the helper returns normally.
        Dim rc = hlp.CollageFilesList(dataExchange, ls)
        ClearHelperFolder()
        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function GetFilesList(ByRef dataExchange As GetList_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::GetFilesList(...) entry point")
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        ' The file must exist, but no CSrcFileKeeper wraps the helper call here.
        If Not CFileTools.IsFileExists(dataExchange.sFile) Then Return ERetCode.rc_FileNotFound
        Dim hlp = Nothing
        Try
            hlp = m_HelpersDict(dataExchange.helperID)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::GetFilesList(...) throws an exception: '" + ex.Message + "'")
            Return ERetCode.rc_UnsupportedFeature
        End Try
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        Dim rc = hlp.GetFilesList(dataExchange, ls)
        ClearHelperFolder()
        Return rc
    End Function

    '------------------------------------------------------------------------------------------------

    Public Function PrintFiles(ByRef dataExchange As PrintList_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDIHelper::PrintFiles(...) entry point")
        ' Only the helper id is validated; the file list is left for the helper to check.
        If Not m_HelpersDict.Any() Then Return ERetCode.rc_NotInitialized
        Dim hlp = Nothing
        Try
            hlp = m_HelpersDict(dataExchange.helperID)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CDIHelper::PrintFiles(...) throws an exception: '" + ex.Message + "'")
            Return ERetCode.rc_UnsupportedFeature
        End Try
        If IsNothing(hlp) Then
            Return ERetCode.rc_UnsupportedFeature
        End If
        CLogging.SpannedMsgToLog(m_sLogFilePath, "dataExchange.bStartNewPrintSession = " + dataExchange.bStartNewPrintSession.ToString())
        If dataExchange.bStartNewPrintSession Then
            ' The session is released for the printer in the common print settings, the batch
            ' counterpart of PrintFile's per-file printer name.
            m_PrintersAbilities.ReleaseSession(dataExchange.CommonPrintSettings.sPrinterName)
        End If
        ' Late bound like PrintFile; the return code comes straight from the helper.
        Dim rc = hlp.PrintFiles(dataExchange, ls)
        ClearHelperFolder()
        Return rc
    End Function

#End Region

End Class

'====================================================================================================
