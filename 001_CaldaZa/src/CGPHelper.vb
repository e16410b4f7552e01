''' <summary>
''' Images read by the GP image engine (GPInterfaceNET): page count of multi-frame images (TIFF,
''' GIF).
''' </summary>
Friend Class CGPHelper
    Inherits CHelperCallbackBase

    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_PrintersAbilities As CPrintersAbilities = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal cb As ITaskProc.TPCallback, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        m_sHelperFolder = sHelperFolder
        m_Callback = cb
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Using img As New GPInterfaceNET.GPImageWrapper()
            Dim rc As Utils.ERetcode = img.Create()
            If rc = Utils.ERetcode.rc_Ok Then rc = img.LoadFromFile(dataExchange.sFile)
            If rc <> Utils.ERetcode.rc_Ok Then
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') error: '" & Utils.Func.GetErrorCodeString(rc) & "'")
                dataExchange.bCanTryAnotherHelper = True
                Return ERetCode.rc_FileLoadingFailed
            End If
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(img.Info.pages.ToInt32(), dataExchange.sPageRange, 1)
        End Using
        dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' The engine's metadata (EXIF, IPTC, XMP) has no FileMetadataBase kind yet, so none is read.
    ''' </summary>
    Public Function GetFileMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetTotalPageCount
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Gif}
                Return ERetCode.rc_Ok
        End Select
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
