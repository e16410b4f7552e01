Partial Class CPowerPointHelper
    ''' <summary>
    ''' Prints the open presentation with PowerPoint on the printer the settings name: the slide
    ''' range, copies, collation and, for grayscale, PowerPoint's grayscale colour type. The printed
    ''' page count is the slides in the range times the copies.
    ''' </summary>
    Private Function PrintFileInternal(ByRef pptDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Try
            Dim nSlides As Integer = pptDoc.Slides.Count()
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(nSlides, ps.sPageRange, CBool(ps.nReverseOrder), ps.nPageRangeSelection, 1)
            If IsNothing(pages) Then
                Return ERetCode.rc_EmptyRange
            End If
            With pptDoc.PrintOptions
                .ActivePrinter = ps.sPrinterName
                .NumberOfCopies = ps.nCopies
                .Collate = CBool(ps.nCollate)
                ' PpPrintColorType: 1 is ppPrintColor, 2 ppPrintBlackAndWhite (shades of gray).
                .PrintColorType = If(ps.nColorMode = ITaskProc.EPrinterColorMode.Grayscale, 2, 1)
                .OutputType = Constants.PpPrintOutputType.ppPrintOutputSlides
                ' 4 is ppPrintSlideRange; the ranges take the selected slides one by one.
                .RangeType = 4
                .Ranges.ClearAll()
                For Each n As Integer In pages
                    .Ranges.Add(n, n)
                Next
            End With
            pptDoc.PrintOut()
            dataExchange.nPrintedPages = pages.Count * ps.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper::PrintFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_PrintError
        End Try
        Return ERetCode.rc_Ok
    End Function
End Class
