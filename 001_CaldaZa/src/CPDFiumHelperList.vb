''' <summary>
''' The PDFium helper registered for lists of files (EHelperID.PatagamesPdfiumList): combines PDFs.
''' </summary>
Friend Class CPDFiumHelperList
    Inherits CPDFiumHelper

    Public Sub New(ByVal sHelperFolder As String, ByVal cb As ITaskProc.TPCallback, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        MyBase.New(sHelperFolder, cb, sLogFilePath, pa)
    End Sub

    ''' <summary>
    ''' The PDFs of saFilesList, page by page in list order, into one PDF written to sFile.
    ''' </summary>
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        ' The sources stay open until the combined document is saved: it takes their pages.
        Dim srcDocs As New List(Of Patagames.Pdf.Net.PdfDocument)
        Try
            Using outDoc = Patagames.Pdf.Net.PdfDocument.CreateNew(Nothing)
                For Each f As ITaskProc.CFileData In dataExchange.saFilesList
                    Dim srcDoc As Patagames.Pdf.Net.PdfDocument = Nothing
                    Dim rc As ERetCode = OpenFile(f.m_sFileName, dataExchange.saPassword, srcDoc)
                    If rc <> ERetCode.rc_Ok Then Return rc
                    srcDocs.Add(srcDoc)
                    outDoc.Pages.ImportPages(srcDoc, Nothing, outDoc.Pages.Count)
                Next
                outDoc.Save(dataExchange.sFile, Patagames.Pdf.Enums.SaveFlags.NoIncremental, 0)
            End Using
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelperList::CombineFilesList('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        Finally
            For Each srcDoc In srcDocs
                srcDoc.Dispose()
            Next
        End Try
        Return ERetCode.rc_Ok
    End Function

End Class
