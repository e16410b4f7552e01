''' <summary>
''' The print half of CSolidWorksHelper: prints the sheets of the open drawing to the printer of
''' the print settings.
''' </summary>
Partial Friend Class CSolidWorksHelper

    ''' <summary>
    ''' Each selected sheet is printed in list order, scaled to the paper. nPrintedPages counts the
    ''' selected sheets times the copies.
    ''' </summary>
    Private Function PrintFileInternal(ByRef swDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Try
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(Math.Max(1, GetSheetCount(swDoc)), ps.sPageRange, CBool(ps.nReverseOrder), ps.nPageRangeSelection, 1)
            If IsNothing(pages) OrElse pages.Count = 0 Then Return ERetCode.rc_EmptyRange

            For Each nSheet As Integer In pages
                ' PrintOut2(FromPage, ToPage, NumCopies, Collate, Printer, Scale (0 = fit), PrintToFile)
                swDoc.PrintOut2(nSheet, nSheet, ps.nCopies, CBool(ps.nCollate), If(ps.sPrinterName, ""), 0, False)
            Next
            dataExchange.nPrintedPages = pages.Count * ps.nCopies
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::PrintFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_PrintError
        End Try
    End Function

End Class
