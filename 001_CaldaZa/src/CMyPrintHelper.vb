' Supplies a printing helper in which every overridden operation (page counting, conversion,
' printing, extraction and combining) returns rc_UnsupportedFeature without reading its arguments.
' Callers therefore get a refusal code rather than an exception, and no state is kept between
' calls.
Imports CaldaZa.ITaskProc

Imports FCUtils

Friend Class CMyPrintHelper
    Inherits CPrintingBase

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The class holds no fields or resources, so there is nothing to release.
    ''' </summary>
    Public Overrides Sub Dispose()

    End Sub

    ''' <summary>
    ''' The ByRef dataExchange is never assigned, so the caller's object is left as it was passed
    ''' in.
    ''' </summary>
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    ''' <summary>
    ''' dataExchange is left untouched, so only the returned code tells the caller that no helper
    ''' details were provided.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As CHelperInfo) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As Combine_DataExchange, ByVal ls As CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
