''' <summary>
''' Base of the helpers that CDIHelper keeps one of per EHelperID. An operation a helper doesn't
''' override answers rc_UnsupportedFeature.
''' </summary>
Friend MustInherit Class CHelperBase
    Implements IDisposable

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Overridable Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overridable Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overridable Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overridable Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overridable Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overridable Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overridable Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    ''' <summary>
    ''' Fills the source and target types of dataExchange.procedureID and the programs it needs.
    ''' </summary>
    Public Overridable Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
