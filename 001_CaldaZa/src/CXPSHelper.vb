''' <summary>
''' XPS documents, read as the ZIP package they are: the page count is the number of fixed pages
''' the package's documents list.
''' </summary>
Friend Class CXPSHelper
    Inherits CHelperCallbackBase

    Private m_sLogFilePath As String = Nothing
    Private m_PrintersAbilities As CPrintersAbilities = Nothing

    Public Sub New(ByVal sLogFilePath As String, ByVal gs As ITaskProc.CGlobalSettings, ByVal cb As ITaskProc.TPCallback, ByVal pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_Callback = cb
        m_PrintersAbilities = pa
    End Sub

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Try
            Dim nPages As Integer = 0
            Using zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(dataExchange.sFile)
                ' Each FixedDocument (*.fdoc) names its pages in PageContent elements.
                For Each entry As IO.Compression.ZipArchiveEntry In zip.Entries
                    If Not entry.FullName.EndsWith(".fdoc", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Using strm As IO.Stream = entry.Open()
                        nPages += XDocument.Load(strm).Descendants().Count(Function(e) e.Name.LocalName = "PageContent")
                    End Using
                Next
            End Using
            If nPages = 0 Then Return ERetCode.rc_FileLoadingFailed
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nPages, dataExchange.sPageRange, 1)
            dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CXPSHelper::CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileLoadingFailed
        End Try
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetTotalPageCount
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Xps}
                Return ERetCode.rc_Ok
        End Select
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
