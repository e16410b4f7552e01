''' <summary>
''' Mail files (MSG, EML) through the Outlook COM server: the message is saved as a Word document
''' in the work folder, and Word counts and converts that.
''' </summary>
Friend Class COutlookHelper
    Inherits CCOMDocHelperBase

    Dim m_sHelperFolder As String = Nothing
    ''' <summary>CWordHelper, called late-bound.</summary>
    Dim m_WordHelper As Object = Nothing
    Dim m_PDFHelper As CHelperBase = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal wordHelper As Object, ByVal pdfHelper As CHelperBase, ByVal sLogFilePath As String)
        m_sHelperFolder = sHelperFolder
        m_WordHelper = wordHelper
        m_PDFHelper = pdfHelper
        m_sLogFilePath = sLogFilePath
    End Sub

    Protected Overrides ReadOnly Property COMServerID As String = "Outlook.Application"

    Protected Overrides Sub ConfigureServer(ByVal appServer As Object)
    End Sub

    Protected Overrides Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object
        Return m_COMSrv.Session.OpenSharedItem(sFile)
    End Function

    Protected Overrides Sub CloseDoc(ByVal doc As Object)
        doc.Close(Constants.olDiscard)
    End Sub

    Private Function SaveAsDOC(ByVal mailDoc As Object, ByVal sFile As String) As String
        Dim sDocFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(sFile) & ".doc"), False)
        mailDoc.SaveAs(sDocFile, Constants.olDOC)
        Return sDocFile
    End Function

    Protected Overrides Function CalculateTotalPagesQuantityInternal(ByRef mailDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Dim docInfo As New ITaskProc.GetInfo_DataExchange(dataExchange) With {.sFile = SaveAsDOC(mailDoc, dataExchange.sFile), .sPageRange = dataExchange.sPageRange,
                                                                              .nDuplexMode = dataExchange.nDuplexMode, .sPrinterName = dataExchange.sPrinterName}
        Dim rc As ERetCode = m_WordHelper.CalculateTotalPagesQuantity(docInfo, m_LoadingSettings)
        dataExchange.nPages = docInfo.nPages
        dataExchange.nPaperSheets = docInfo.nPaperSheets
        Return rc
    End Function

    Private Function ConvertFileInternal(ByRef mailDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim docConvert As New ITaskProc.Convert_DataExchange(dataExchange) With {.sFile = SaveAsDOC(mailDoc, dataExchange.sFile)}
        Dim rc As ERetCode = m_WordHelper.ConvertFile(docConvert, m_LoadingSettings)
        ' Word filled the list of the document copy; the caller gets its files.
        For Each fd As ITaskProc.CFileData In docConvert.saOutFilesList
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(fd))
        Next
        Return rc
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.Outlook,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Msg, ITaskProc.EFileType.Eml},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps, ITaskProc.EFileType.DocX}, False)
    End Function

End Class
