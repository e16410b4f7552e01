''' <summary>
''' Excel workbooks through the Excel COM server: page count (the print pages of every worksheet),
''' conversion to PDF and XPS, and printing.
''' </summary>
Friend Class CExcelHelper
    Inherits CCOMDocHelperBase

    Dim m_PrintersAbilities As CPrintersAbilities = Nothing

    Public Sub New(ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings, ByVal pdfHelper As CHelperBase, ByVal pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    Protected Overrides ReadOnly Property COMServerID As String = "Excel.Application"

    Protected Overrides Sub ConfigureServer(ByVal appServer As Object)
        appServer.DisplayAlerts = False
        appServer.Visible = False
    End Sub

    Protected Overrides Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object
        Return m_COMSrv.Workbooks.Open(sFile, 0, True, , sPassword)
    End Function

    Private Shared Function CountPages(ByVal xlsDoc As Object) As Integer
        Dim nPages As Integer = 0
        For Each ws As Object In xlsDoc.Worksheets
            nPages += ws.PageSetup.Pages.Count
        Next
        Return nPages
    End Function

    Private Function CalculateTotalPagesQuantityInternal(ByRef xlsDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(CountPages(xlsDoc), dataExchange.sPageRange, 1)
        dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
        Return ERetCode.rc_Ok
    End Function

    Private Function ConvertFileInternal(ByRef xlsDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        ' xlTypePDF = 0, xlTypeXPS = 1
        Dim nFormat As Integer
        Select Case dataExchange.SaveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings)
                nFormat = 0
            Case GetType(ITaskProc.CXPSSaveSettings)
                nFormat = 1
            Case Else
                Return ERetCode.rc_UnsupportedFileType
        End Select
        Dim sOutFile As String = Nothing
        If Not GetOutputFile(dataExchange, sOutFile) Then Return ERetCode.rc_Ok
        xlsDoc.ExportAsFixedFormat(nFormat, sOutFile)
        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
        Return ERetCode.rc_Ok
    End Function

    Private Function PrintFileInternal(ByRef xlsDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        xlsDoc.PrintOut(, , ps.nCopies, False, ps.sPrinterName, False, CBool(ps.nCollate))
        dataExchange.nPrintedPages = CountPages(xlsDoc) * ps.nCopies
        Return ERetCode.rc_Ok
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.Excel,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Xls, ITaskProc.EFileType.XlsX, ITaskProc.EFileType.Csv},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}, True)
    End Function

End Class
