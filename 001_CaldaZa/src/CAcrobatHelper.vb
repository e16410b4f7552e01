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

    Private Function ConvertFileInternal(ByRef pdDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim sConvID As String
        Select Case dataExchange.SaveSettings.GetType()
            Case GetType(ITaskProc.CDOCXSaveSettings)
                sConvID = "com.adobe.acrobat.docx"
            Case GetType(ITaskProc.CRTFSaveSettings)
                sConvID = "com.adobe.acrobat.rtf"
            Case GetType(ITaskProc.CTEXTSaveSettings)
                sConvID = "com.adobe.acrobat.plain-text"
            Case GetType(ITaskProc.CXLSXSaveSettings)
                sConvID = "com.adobe.acrobat.xlsx"
            Case Else
                Return ERetCode.rc_UnsupportedFileType
        End Select
        Dim sOutFile As String = Nothing
        If Not GetOutputFile(dataExchange, sOutFile) Then Return ERetCode.rc_Ok
        pdDoc.GetJSObject().SaveAs(sOutFile, sConvID)
        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
        Return ERetCode.rc_Ok
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.Acrobat,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.DocX, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text, ITaskProc.EFileType.XlsX}, False)
    End Function

End Class
