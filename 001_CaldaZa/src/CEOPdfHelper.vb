' Converts HTML files to PDF with EO.Pdf and prints them through an EO.WebBrowser view; both paths
' first register the EO licenses via SetLicense. FillHelperInfo advertises Html to Pdf for
' conversion and the print variants. ConvertFile builds the page size and output area from the
' save settings, the loading settings and an A4 fallback, reads the file in any declared charset,
' and writes to a path from CCommon.GenerateFilePath. PrintFile lazily creates one ThreadRunner
' and one WebView that later calls reuse, and maps print settings to .NET printing objects through
' CPrintersAbilities. Dispose releases the view before its runner.
Imports CaldaZa.CLogging
Imports CaldaZa.CFileTools
Imports EO.WebBrowser
Imports EO.Pdf
Imports System.Drawing

''' <summary>
''' Process all operations with *.htm, *.html files
''' </summary>
''' <remarks></remarks>
Friend Class CEOPdfHelper
    Implements IDisposable

    ''' <summary>
    ''' Guards SetLicense so the license calls run once per instance.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    Private m_nTimeoutInMilliseconds As Integer = 0
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Replaced by the settings of the latest ConvertFile or PrintFile call.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_sHelperFolder As String = Nothing
    Private m_PrintersAbilities As CPrintersAbilities = Nothing
    ''' <summary>
    ''' Fallback A4 page size in inches. It is declared as Object, so ConvertFile resolves its
    ''' members late-bound.
    ''' </summary>
    Private a4PageSize As Object = New ITaskProc.CPageSize With {.width = 8.27D,
                                                                 .height = 11.69D}
    ''' <summary>
    ''' Created on the first PrintFile and kept for later calls. The WebView below is created on it
    ''' and is disposed before it in Dispose.
    ''' </summary>
    Private m_ThreadRunner As ThreadRunner = Nothing
    Private m_WebView As WebView = Nothing

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_WebView) Then
            m_WebView.Dispose()
            m_WebView = Nothing
        End If

        If Not IsNothing(m_ThreadRunner) Then
            m_ThreadRunner.Dispose()
            m_ThreadRunner = Nothing
        End If
    End Sub

    Public Sub New(ByVal sHelperFolder As String, ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings, ByVal pa As CPrintersAbilities)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PrintersAbilities = pa
    End Sub

    Private Sub SetLicense()
        If Not m_bInitialized Then
            EO.Pdf.Runtime.AddLicense("YOUR-EO-PDF-LICENSE-KEY")
            EO.WebBrowser.Runtime.AddLicense("YOUR-EO-WEBBROWSER-LICENSE-KEY")
        End If
        m_bInitialized = True
    End Sub

    ''' <summary>
    ''' Reads the file with the default encoding and scans for the first case-sensitive "charset=".
    ''' Returns Nothing when it is absent, empty or not a known encoding name.
    ''' </summary>
    Private Function GetHTMLFileEncoding(ByVal sFile As String) As System.Text.Encoding
        Dim sContent As String = IO.File.ReadAllText(sFile)

        Dim aFileLead As Char() = New Char() {""""c}
        Dim aFileEnd As Char() = New Char() {ControlChars.Cr, ","c, ";"c, ">"c, ")"c, "?"c, "/"c, " "c}
        Const sCharSet As String = "charset="

        Dim nIndex As Integer = sContent.IndexOf(sCharSet)
        If nIndex < 0 Then Return Nothing

        ' Example: <meta charset="utf-8"> leaves "utf-8">. The first terminator is > at index 7,
        ' which gives "utf-8", and trimming the quotes gives utf-8. For content="text/html;
        ' charset=windows-1251" the closing quote is not a terminator but is trimmed away.
        sContent = sContent.Substring(nIndex + sCharSet.Length)

        Dim sEncoding As String = sContent.Substring(0, sContent.IndexOfAny(aFileEnd))
        sEncoding = sEncoding.Trim(aFileLead)
        If String.IsNullOrEmpty(sEncoding) Then Return Nothing

        Try
            Return System.Text.Encoding.GetEncoding(sEncoding)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID

            ' All six procedures accept only Html and produce only Pdf.
            Case ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintDuplex, ITaskProc.EProcID.PrintSelectSrcTray, ITaskProc.EProcID.PrintInGrayscale, ITaskProc.EProcID.PrintPaperSizeID
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Html})
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Pdf})

                Return ERetCode.rc_Ok

            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function

#Region "IConverterHandler"
    ''' <summary>
    ''' Convert given file to pdf format
    ''' </summary>
    ''' <param name="dataExchange">Contains all needed for current task information</param>
    ''' <returns>Return code - rc_Ok if the file is successfully converted to pdf format</returns>
    ''' <remarks>Inplace is forbidden</remarks>
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CEOPdfHelper::ConvertFile() entry point")

        m_LoadingSettings = ls

        SetLicense() 'should be executed before any eo routine call

        Dim sOutExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sOutExt) Then Return ERetCode.rc_UnsupportedFileType

        ' This is an exact type comparison, so a type derived from CPDFSaveSettings is also
        ' rejected.
        If dataExchange.SaveSettings.GetType() IsNot GetType(ITaskProc.CPDFSaveSettings) Then
            Return ERetCode.rc_UnsupportedFeature
        End If

        Dim pageCreationWidth As Object = dataExchange.SaveSettings.pageCreationWidth
        Dim pageCreationHeight As Object = dataExchange.SaveSettings.pageCreationHeight

        'External defined value IsInvalid merely if dataExchange object contains wrong input data
        Dim pageSize As ITaskProc.CPageSize = m_LoadingSettings.GetValue("PDF.FromHtmlPageSize")
        Dim pageMargins As ITaskProc.CPageMargins = ls.GetValue("HTML.PageMargins")

        ' A non-positive requested dimension falls back to the PDF.FromHtmlPageSize setting. If
        ' that is also non-positive, it falls back to A4.
        If pageCreationWidth <= 0 Then pageCreationWidth = If(pageSize.width <= 0, a4PageSize.width, pageSize.width)
        If pageCreationHeight <= 0 Then pageCreationHeight = If(pageSize.height <= 0, a4PageSize.height, pageSize.height)

        ' Margins are divided by 100 to match the page units. With an A4 page and left and right
        ' margins of 50, the output area starts 0.5 from the left edge and is 8.27 - 1.0 = 7.27
        ' wide. BaseUrl is the file's folder, so relative resources resolve.
        Dim options As New HtmlToPdfOptions() With {
            .PageSize = New SizeF(CSng(pageCreationWidth), CSng(pageCreationHeight)),
            .MaxLoadWaitTime = m_nTimeoutInMilliseconds,
            .OutputArea = New RectangleF(pageMargins.left / 100.0,
                                        pageMargins.top / 100.0,
                                        CSng(pageCreationWidth - (pageMargins.left + pageMargins.right) / 100.0),
                                        CSng(pageCreationHeight - (pageMargins.top + pageMargins.bottom) / 100.0)),
            .BaseUrl = CFileTools.GetFileDirectory(dataExchange.sFile)
        }

        Try
            ' A declared charset is honoured; otherwise ReadAllText uses its default handling.
            Dim encoding As System.Text.Encoding = GetHTMLFileEncoding(dataExchange.sFile)
            Dim sHtml As String = Nothing
            If IsNothing(encoding) Then
                sHtml = System.IO.File.ReadAllText(dataExchange.sFile)
            Else
                sHtml = System.IO.File.ReadAllText(dataExchange.sFile, encoding)
            End If

            Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutExt,
                                              0, dataExchange.SaveSettings.sOutFolder, 0, "")
            Dim sOutFile As String = Nothing
            ' When no output path is generated, the conversion is skipped, but an entry with
            ' length 0 is still added and rc_Ok is returned.
            If CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)
                HtmlToPdf.ConvertHtml(sHtml, sOutFile, options)
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
            Else
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
            End If
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CEOPdfHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        End Try

    End Function
#End Region

#Region "IPrintingHandler"
    ''' <summary>
    ''' Send a file to printer using EOPdfHelper
    ''' </summary>
    ''' <param name="dataExchange">Contains all needed for current task information</param>
    ''' <returns>Return code - rc_Ok if the file is successfully sent to the printer</returns>
    ''' <remarks></remarks>
    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CEOPdfHelper::PrintFile() entry point")

        m_LoadingSettings = ls

        SetLicense() 'should be executed before any eo routine call

        ' The runner and view persist across calls, so a second print reuses the view and only
        ' loads the new file.
        If IsNothing(m_ThreadRunner) Then m_ThreadRunner = New ThreadRunner()

        If IsNothing(m_WebView) Then m_WebView = m_ThreadRunner.CreateWebView()
        ' Waits for the load to finish so that printing sees the rendered page.
        m_WebView.LoadUrlAndWait(dataExchange.sFile)

        ' Unlike in ConvertFile, these margins go unscaled into Printing.Margins, whose units are
        ' hundredths of an inch; its constructor order is left, right, top, bottom.
        Dim marginsSize As ITaskProc.CPageMargins = ls.GetValue("HTML.PageMargins")

        Dim psPrinterSettings As New Printing.PrinterSettings With {
            .PrinterName = dataExchange.PrintSettings.sPrinterName,
            .Copies = dataExchange.PrintSettings.nCopies,
            .Collate = dataExchange.PrintSettings.nCollate,
            .Duplex = m_PrintersAbilities.GetDuplex(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nDuplexMode)
        }
        ' Color is off only for Grayscale. Orientation, paper size, tray and resolution are
        ' resolved per printer name through CPrintersAbilities. The same PrinterSettings object is
        ' attached, so both objects describe one printer.
        Dim pageSettings As New Printing.PageSettings With {
            .Color = (dataExchange.PrintSettings.nColorMode <> ITaskProc.EPrinterColorMode.Grayscale),
            .Landscape = m_PrintersAbilities.GetLandscape(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nPageOrientation),
            .PaperSize = m_PrintersAbilities.GetPageSize(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nPaperSizeID),
            .PaperSource = m_PrintersAbilities.GetPaperSource(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nSourceTrayID),
            .PrinterResolution = m_PrintersAbilities.GetResolution(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nResolutionID),
            .Margins = New Printing.Margins(marginsSize.left, marginsSize.right, marginsSize.top, marginsSize.bottom),
            .PrinterSettings = psPrinterSettings
        }
        m_WebView.Print(psPrinterSettings, pageSettings)

        ' rc_Ok is returned once Print returns; no printed-page count is set here.
        Return ERetCode.rc_Ok
    End Function

#End Region
End Class
