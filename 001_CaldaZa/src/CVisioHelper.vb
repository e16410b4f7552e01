''' <summary>
''' Visio drawings through the Visio COM server (no window): page count (foreground pages),
''' conversion to PDF and XPS, and printing.
''' </summary>
Friend Class CVisioHelper
    Inherits CCOMDocHelperBase

    Public Sub New(ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    Protected Overrides ReadOnly Property COMServerID As String = "Visio.InvisibleApp"

    Protected Overrides Sub ConfigureServer(ByVal appServer As Object)
        ' 7 = IDOK: message boxes are answered without showing them.
        appServer.AlertResponse = 7
    End Sub

    Protected Overrides Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object
        Return m_COMSrv.Documents.OpenEx(sFile, Constants.visOpenRO + Constants.visOpenDontList)
    End Function

    Protected Overrides Sub CloseDoc(ByVal doc As Object)
        doc.Saved = True
        doc.Close()
    End Sub

    Private Shared Function CountPages(ByVal vsDoc As Object) As Integer
        Dim nPages As Integer = 0
        For Each pg As Object In vsDoc.Pages
            If pg.Background = 0 Then nPages += 1
        Next
        Return nPages
    End Function

    Protected Overrides Function CalculateTotalPagesQuantityInternal(ByRef vsDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Return SetPagesQuantity(dataExchange, CountPages(vsDoc))
    End Function

    Protected Overrides Function GetExportFormat(ByVal saveSettings As Object) As Object
        Select Case saveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings)
                Return Constants.visFixedFormatPDF
            Case GetType(ITaskProc.CXPSSaveSettings)
                Return Constants.visFixedFormatXPS
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub ExportDoc(ByVal vsDoc As Object, ByVal format As Object, ByVal sOutFile As String)
        vsDoc.ExportAsFixedFormat(format, sOutFile, Constants.visDocExIntentPrint, Constants.visPrintAll)
    End Sub

    Protected Overrides Function PrintFileInternal(ByRef vsDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        If Not String.IsNullOrEmpty(ps.sPrinterName) Then vsDoc.Printer = ps.sPrinterName
        For i As Integer = 1 To ps.nCopies
            vsDoc.Print()
        Next
        dataExchange.nPrintedPages = CountPages(vsDoc) * ps.nCopies
        Return ERetCode.rc_Ok
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.Visio,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Vsd, ITaskProc.EFileType.VsdX},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}, True)
    End Function

End Class
