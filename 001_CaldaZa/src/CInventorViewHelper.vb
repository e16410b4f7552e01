''' <summary>
''' Inventor drawings, parts and assemblies printed through Inventor View's COM server.
''' </summary>
Friend Class CInventorViewHelper
    Inherits CCOMDocHelperBase

    Public Sub New(ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings)
        m_sLogFilePath = sLogFilePath
    End Sub

    Protected Overrides ReadOnly Property COMServerID As String = "InventorView.Application"

    Protected Overrides Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object
        Return m_COMSrv.Documents.Open(sFile, False)
    End Function

    Protected Overrides Sub CloseDoc(ByVal doc As Object)
        doc.Close(True)
    End Sub

    Protected Overrides Function PrintFileInternal(ByRef invDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Dim pm As Object = invDoc.PrintManager
        If Not String.IsNullOrEmpty(ps.sPrinterName) Then pm.Printer = ps.sPrinterName
        pm.NumberOfCopies = ps.nCopies
        ' kPrintGrayScale (13314), kPrintColorPalette (13313)
        If ps.nColorMode = ITaskProc.EPrinterColorMode.Grayscale Then pm.ColorMode = 13314
        pm.SubmitPrint()
        dataExchange.nPrintedPages = ps.nCopies
        Return ERetCode.rc_Ok
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.AutodeskInventorView,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Idw, ITaskProc.EFileType.Ipt, ITaskProc.EFileType.Iam, ITaskProc.EFileType.Ipn},
                                    Nothing, True)
    End Function

End Class
