''' <summary>
''' PDF files through Adobe Acrobat's COM server: conversion to Word, RTF, text and Excel by the
''' document's JavaScript SaveAs.
''' </summary>
Friend Class CAcrobatHelper
    Inherits CCOMDocHelperBase

    Dim m_sHelperFolder As String = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal sLogFilePath As String)
        m_sHelperFolder = sHelperFolder
        m_sLogFilePath = sLogFilePath
    End Sub

    Protected Overrides ReadOnly Property COMServerID As String = "AcroExch.App"

    Protected Overrides Sub ConfigureServer(ByVal appServer As Object)
        appServer.Hide()
    End Sub

    Protected Overrides Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object
        Dim pdDoc As Object = CreateObject("AcroExch.PDDoc")
        If pdDoc.Open(sFile) Then Return pdDoc
        CCOMHelper.ReleaseCOMServer(pdDoc)
        Return Nothing
    End Function

    Protected Overrides Sub CloseDoc(ByVal doc As Object)
        doc.Close()
    End Sub

    Protected Overrides Function GetExportFormat(ByVal saveSettings As Object) As Object
        Select Case saveSettings.GetType()
            Case GetType(ITaskProc.CDOCXSaveSettings)
                Return "com.adobe.acrobat.docx"
            Case GetType(ITaskProc.CRTFSaveSettings)
                Return "com.adobe.acrobat.rtf"
            Case GetType(ITaskProc.CTEXTSaveSettings)
                Return "com.adobe.acrobat.plain-text"
            Case GetType(ITaskProc.CXLSXSaveSettings)
                Return "com.adobe.acrobat.xlsx"
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub ExportDoc(ByVal pdDoc As Object, ByVal format As Object, ByVal sOutFile As String)
        pdDoc.GetJSObject().SaveAs(sOutFile, format)
    End Sub

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.Acrobat,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.DocX, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text, ITaskProc.EFileType.XlsX}, False)
    End Function

End Class
