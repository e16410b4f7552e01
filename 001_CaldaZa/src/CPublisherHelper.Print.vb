''' <summary>
''' The print half of CPublisherHelper: prints the pages of the open publication to the printer of
''' the print settings.
''' </summary>
Partial Friend Class CPublisherHelper

    ''' <summary>
    ''' Each selected page is printed in list order. nPrintedPages counts the selected pages times
    ''' the copies.
    ''' </summary>
    Private Function PrintFileInternal(ByRef pubDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Try
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(pubDoc.Pages.Count, ps.sPageRange, CBool(ps.nReverseOrder), ps.nPageRangeSelection, 1)
            If IsNothing(pages) OrElse pages.Count = 0 Then Return ERetCode.rc_EmptyRange

            If Not String.IsNullOrEmpty(ps.sPrinterName) Then pubDoc.ActivePrinter = ps.sPrinterName
            For Each nPage As Integer In pages
                pubDoc.PrintOutEx(nPage, nPage, "", ps.nCopies, CBool(ps.nCollate), Constants.pbPrintStyleDefault)
            Next
            dataExchange.nPrintedPages = pages.Count * ps.nCopies
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPublisherHelper::PrintFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_PrintError
        End Try
    End Function

End Class
