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
        ' pjDoNotSave (0)
        m_COMSrv.FileCloseEx(0)
    End Sub

    Private Function CalculateTotalPagesQuantityInternal(ByRef mppDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        Dim sPdfFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(dataExchange.sFile) & ".pdf"), False)
        ' pjPDF (0)
        m_COMSrv.DocumentExport(sPdfFile, 0)
        Dim pdfInfo As New ITaskProc.GetInfo_DataExchange(dataExchange) With {.sFile = sPdfFile, .sPageRange = dataExchange.sPageRange,
                                                                              .nDuplexMode = dataExchange.nDuplexMode, .sPrinterName = dataExchange.sPrinterName}
        Dim rc As ERetCode = m_PDFHelper.CalculateTotalPagesQuantity(pdfInfo, m_LoadingSettings)
        dataExchange.nPages = pdfInfo.nPages
        dataExchange.nPaperSheets = pdfInfo.nPaperSheets
        Return rc
    End Function

    Private Function ConvertFileInternal(ByRef mppDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        ' pjPDF = 0, pjXPS = 1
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
        m_COMSrv.DocumentExport(sOutFile, nFormat)
        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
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

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.MsProject,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Mpp},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}, False)
    End Function

End Class
