Partial Class CPublisherHelper
    ''' <summary>
    ''' Prints the open publication with Publisher on the printer the settings name: each page of the
    ''' range in turn, with the copies and collation asked for. The printed page count is the pages
    ''' in the range times the copies.
    ''' </summary>
    Private Function PrintFileInternal(ByRef pubDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Try
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(pubDoc.Pages.Count, ps.sPageRange, CBool(ps.nReverseOrder), ps.nPageRangeSelection, 1)
            If IsNothing(pages) Then
                Return ERetCode.rc_EmptyRange
            End If
            pubDoc.ActivePrinter = ps.sPrinterName
            For Each n As Integer In pages
                pubDoc.PrintOut(n, n, "", ps.nCopies, CBool(ps.nCollate))
            Next
            dataExchange.nPrintedPages = pages.Count * ps.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPublisherHelper::PrintFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_PrintError
        End Try
        Return ERetCode.rc_Ok
    End Function
End Class
