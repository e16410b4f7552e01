''' <summary>
''' Mathcad Prime worksheets through its COM server: conversion by SaveAs to the target's
''' extension (PDF, XPS, RTF).
''' </summary>
Friend Class CMCADHelper
    Inherits CCOMDocHelperBase

    Public Sub New(ByVal sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
    End Sub

    Protected Overrides ReadOnly Property COMServerID As String = "MathcadPrime.Application"

    Protected Overrides Function OpenDoc(ByVal sFile As String, ByVal sPassword As String) As Object
        Return m_COMSrv.Open(sFile)
    End Function

    Private Function ConvertFileInternal(ByRef wsDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Select Case dataExchange.SaveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings), GetType(ITaskProc.CXPSSaveSettings), GetType(ITaskProc.CRTFSaveSettings)
            Case Else
                Return ERetCode.rc_UnsupportedFileType
        End Select
        Dim sOutFile As String = Nothing
        If Not GetOutputFile(dataExchange, sOutFile) Then Return ERetCode.rc_Ok
        wsDoc.SaveAs(sOutFile)
        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
        Return ERetCode.rc_Ok
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.MathCADPrime,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Mcdx, ITaskProc.EFileType.Xmcd},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps, ITaskProc.EFileType.Rtf}, False)
    End Function

End Class
