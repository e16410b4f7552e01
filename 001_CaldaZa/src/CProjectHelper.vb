''' <summary>
''' Project plans through the MS Project COM server: conversion to PDF and XPS; the page count is
''' that of the PDF export, counted by the PDF helper.
''' </summary>
Friend Class CProjectHelper
    Inherits CCOMDocHelperBase

    Dim m_sHelperFolder As String = Nothing
    Dim m_PDFHelper As CHelperBase = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings)
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
        m_sLogFilePath = sLogFilePath
    End Sub

    Protected Overrides ReadOnly Property COMServerID As String = "MSProject.Application"

    Protected Overrides Sub ConfigureServer(ByVal appServer As Object)
        appServer.DisplayAlerts = False
        appServer.Visible = False
    End Sub

    Protected Overrides Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object
        If Not m_COMSrv.FileOpenEx(sFile, True, , , , , , sPassword) Then Return Nothing
        Return m_COMSrv.ActiveProject
    End Function

    Protected Overrides Sub CloseDoc(ByVal doc As Object)
        m_COMSrv.FileCloseEx(Constants.projDoNotSave)
    End Sub

    Protected Overrides Function CalculateTotalPagesQuantityInternal(ByRef mppDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Dim sPdfFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(dataExchange.sFile) & ".pdf"), False)
        m_COMSrv.DocumentExport(sPdfFile, Constants.projPDF)
        Dim pdfInfo As New ITaskProc.GetInfo_DataExchange(dataExchange) With {.sFile = sPdfFile, .sPageRange = dataExchange.sPageRange,
                                                                              .nDuplexMode = dataExchange.nDuplexMode, .sPrinterName = dataExchange.sPrinterName}
        Dim rc As ERetCode = m_PDFHelper.CalculateTotalPagesQuantity(pdfInfo, m_LoadingSettings)
        dataExchange.nPages = pdfInfo.nPages
        dataExchange.nPaperSheets = pdfInfo.nPaperSheets
        Return rc
    End Function

    Protected Overrides Function GetExportFormat(ByVal saveSettings As Object) As Object
        Select Case saveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings)
                Return Constants.projPDF
            Case GetType(ITaskProc.CXPSSaveSettings)
                Return Constants.projXPS
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub ExportDoc(ByVal mppDoc As Object, ByVal format As Object, ByVal sOutFile As String)
        m_COMSrv.DocumentExport(sOutFile, format)
    End Sub

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.MsProject,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Mpp},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}, False)
    End Function

End Class
