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

    ''' <summary>SaveAs takes the target type from the file extension.</summary>
    Protected Overrides Function GetExportFormat(ByVal saveSettings As Object) As Object
        Select Case saveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings), GetType(ITaskProc.CXPSSaveSettings), GetType(ITaskProc.CRTFSaveSettings)
                Return CCommon.GetFileExt(saveSettings)
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub ExportDoc(ByVal wsDoc As Object, ByVal format As Object, ByVal sOutFile As String)
        wsDoc.SaveAs(sOutFile)
    End Sub

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return FillConvertPrintInfo(appInfo, dataExchange, ITaskProc.EAppID.MathCADPrime,
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Mcdx, ITaskProc.EFileType.Xmcd},
                                    New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps, ITaskProc.EFileType.Rtf}, False)
    End Function

End Class
