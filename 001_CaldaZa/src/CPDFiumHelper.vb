''' <summary>
''' PDF files through Pdfium.Net: page count and attached files. The other helpers hand it the PDFs they export to
''' count their pages.
''' </summary>
Friend Class CPDFiumHelper
    Inherits CHelperCallbackBase

    ''' <summary>The Pdfium.Net licence key, also used by CTEXTHelper.</summary>
    Public Shared m_sLicenseKey As String = "YOUR-PDFIUM-LICENSE-KEY"

    Protected m_sHelperFolder As String = Nothing
    Protected m_sLogFilePath As String = Nothing
    Protected m_PrintersAbilities As CPrintersAbilities = Nothing
    Protected m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_bInitialized As Boolean = False

    Public Sub New(ByVal sHelperFolder As String, ByVal cb As ITaskProc.TPCallback, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        m_sHelperFolder = sHelperFolder
        m_Callback = cb
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    Public Overrides Sub Dispose()
        m_bInitialized = False
    End Sub

    Private Sub SetLicense()
        If Not m_bInitialized Then
            Patagames.Pdf.Net.PdfCommon.Initialize(m_sLicenseKey, Nothing, Nothing)
        End If
        m_bInitialized = True
    End Sub

    ''' <summary>
    ''' Opens sFile with each password in turn; without passwords, with none.
    ''' </summary>
    Protected Function OpenFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef pdfDoc As Patagames.Pdf.Net.PdfDocument) As ERetCode
        SetLicense()
        pdfDoc = Nothing
        Dim saTry As IEnumerable(Of String) = If(saPassword.Any(), saPassword, {CType(Nothing, String)})
        For Each sPassword As String In saTry
            Try
                pdfDoc = Patagames.Pdf.Net.PdfDocument.Load(sFile, sPassword)
                Return ERetCode.rc_Ok
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            End Try
        Next
        Return If(saPassword.Any(), ERetCode.rc_IncorrectPassword, ERetCode.rc_FileLoadingFailed)
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Dim pdfDoc As Patagames.Pdf.Net.PdfDocument = Nothing
        Dim rc As ERetCode = OpenFile(dataExchange.sFile, dataExchange.saPassword, pdfDoc)
        If rc <> ERetCode.rc_Ok Then
            dataExchange.bCanTryAnotherHelper = True
            Return rc
        End If
        Using pdfDoc
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pdfDoc.Pages.Count, dataExchange.sPageRange, 1)
            dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
        End Using
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' The files attached to the document (its embedded files), with their sizes.
    ''' </summary>
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        dataExchange.saEmbeddedFilesList.Clear()
        Dim pdfDoc As Patagames.Pdf.Net.PdfDocument = Nothing
        Dim rc As ERetCode = OpenFile(dataExchange.sFile, dataExchange.saPassword, pdfDoc)
        If rc <> ERetCode.rc_Ok Then
            dataExchange.bCanTryAnotherHelper = True
            Return rc
        End If
        Using pdfDoc
            For Each att As Patagames.Pdf.Net.PdfAttachment In pdfDoc.Attachments
                Dim ef As Patagames.Pdf.Net.PdfFile = att.FileSpecification.EmbeddedFile
                If Not IsNothing(ef) Then
                    dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(att.Name, ef.Stream.DecodedData.Length, Nothing, dataExchange.mw.Clone, 0, Nothing))
                End If
            Next
        End Using
        Return ERetCode.rc_Ok
    End Function

    ''' <summary>
    ''' PDF metadata has no FileMetadataBase kind yet, so none is read.
    ''' </summary>
    Public Function GetFileMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        Return ERetCode.rc_UnsupportedFeature
    End Function

    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetTotalPageCount, ITaskProc.EProcID.GetEmbeddedFilesList
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                Return ERetCode.rc_Ok
        End Select
        Return ERetCode.rc_UnsupportedFeature
    End Function

End Class
