Partial Class CWordHelper
    ''' <summary>
    ''' Prints the open document with Word on the printer the settings name: the page range (all,
    ''' odd or even pages of it), copies, collation and, when one is chosen, the source tray for every
    ''' page. The printed page count is the document's pages in the range times the copies.
    ''' </summary>
    Private Function PrintFileInternal(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Try
            m_COMSrv.ActivePrinter = ps.sPrinterName
            If ps.nSourceTrayID >= 0 Then
                wordDoc.PageSetup.FirstPageTray = ps.nSourceTrayID
                wordDoc.PageSetup.OtherPagesTray = ps.nSourceTrayID
            End If
            Dim bAll As Boolean = String.IsNullOrEmpty(ps.sPageRange) OrElse ps.sPageRange.ToLower() = "all"
            ' Range 0 is wdPrintAllDocument and 4 wdPrintRangeOfPages; PageType 0 prints all pages,
            ' 1 the odd and 2 the even ones.
            Dim nPageType As Integer = If(ps.nPageRangeSelection = ITaskProc.EPageRangeSelection.Odd, 1, If(ps.nPageRangeSelection = ITaskProc.EPageRangeSelection.Even, 2, 0))
            wordDoc.PrintOut(False, False, If(bAll, 0, 4), , , , , ps.nCopies, If(bAll, "", ps.sPageRange), nPageType, False, CBool(ps.nCollate))
            dataExchange.nPrintedPages = CCommon.CalculateTotalPagesQuantity(GetPagesCount(wordDoc), ps.sPageRange, 1) * ps.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::PrintFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_PrintError
        End Try
        Return ERetCode.rc_Ok
    End Function
End Class
