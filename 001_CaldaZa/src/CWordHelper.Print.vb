''' <summary>
''' The print half of CWordHelper: prints the open document with Word to the printer of the print
''' settings.
''' </summary>
Partial Class CWordHelper

    ''' <summary>
    ''' Paper (by the printer's paper id) and tray are set on the document's page setup; range,
    ''' even/odd pages, copies and collation go to PrintOut. nPrintedPages counts the selected pages
    ''' times the copies.
    ''' </summary>
    Private Function PrintFileInternal(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Try
            Dim nTotalPages As Integer = GetPagesCount(wordDoc)
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, ps.sPageRange, CBool(ps.nReverseOrder), ps.nPageRangeSelection, 1)
            If IsNothing(pages) OrElse pages.Count = 0 Then Return ERetCode.rc_EmptyRange

            If Not String.IsNullOrEmpty(ps.sPrinterName) Then m_COMSrv.ActivePrinter = ps.sPrinterName
            m_COMSrv.Options.PrintReverse = CBool(ps.nReverseOrder)
            If ps.nPaperSizeID >= 0 Then
                ' Page sizes are in points; the printer's paper in 1/100 inch.
                Dim paper As Drawing.Printing.PaperSize = m_PrintersAbilities.GetPageSize(ps.sPrinterName, ps.nPaperSizeID)
                wordDoc.PageSetup.PageWidth = paper.Width * 0.72F
                wordDoc.PageSetup.PageHeight = paper.Height * 0.72F
            End If
            If ps.nSourceTrayID >= 0 Then
                wordDoc.PageSetup.FirstPageTray = ps.nSourceTrayID
                wordDoc.PageSetup.OtherPagesTray = ps.nSourceTrayID
            End If

            Dim nPageType As Integer = Constants.wdPrintAllPages
            If ps.nPageRangeSelection = ITaskProc.EPageRangeSelection.Even Then nPageType = Constants.wdPrintEvenPagesOnly
            If ps.nPageRangeSelection = ITaskProc.EPageRangeSelection.Odd Then nPageType = Constants.wdPrintOddPagesOnly
            Dim bWhole As Boolean = String.IsNullOrEmpty(ps.sPageRange) OrElse String.Compare(ps.sPageRange, Constants.sAllPages, True) = 0
            wordDoc.PrintOut(Background:=False,
                             Range:=If(bWhole, Constants.wdPrintWholeDocument, Constants.wdPrintRangeOfPages),
                             Copies:=ps.nCopies,
                             Pages:=If(bWhole, "", CCommon.GetAdoptedPageRange(ps.sPageRange, nTotalPages, 1)),
                             PageType:=nPageType,
                             Collate:=CBool(ps.nCollate))
            dataExchange.nPrintedPages = pages.Count * ps.nCopies
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper::PrintFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_PrintError
        End Try
    End Function

End Class
