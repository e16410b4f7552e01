''' <summary>
''' Excel workbooks through the Excel COM server: page count (the print pages of every worksheet),
''' conversion to PDF and XPS, and printing.
''' </summary>
Friend Class CExcelHelper
    Inherits CCOMDocHelperBase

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

    Protected Overrides Function CalculateTotalPagesQuantityInternal(ByRef xlsDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Return SetPagesQuantity(dataExchange, CountPages(xlsDoc))
    End Function

    Protected Overrides Function GetExportFormat(ByVal saveSettings As Object) As Object
        Select Case saveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings)
                Return Constants.xlTypePDF
            Case GetType(ITaskProc.CXPSSaveSettings)
                Return Constants.xlTypeXPS
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub ExportDoc(ByVal xlsDoc As Object, ByVal format As Object, ByVal sOutFile As String)
        xlsDoc.ExportAsFixedFormat(format, sOutFile)
    End Sub

    Protected Overrides Function PrintFileInternal(ByRef xlsDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        xlsDoc.PrintOut(, , ps.nCopies, False, ps.sPrinterName, False, CBool(ps.nCollate))
        dataExchange.nPrintedPages = CountPages(xlsDoc) * ps.nCopies
        Return ERetCode.rc_Ok
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.Excel,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Xls, ITaskProc.EFileType.XlsX, ITaskProc.EFileType.Csv},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}, True)
    End Function

End Class
