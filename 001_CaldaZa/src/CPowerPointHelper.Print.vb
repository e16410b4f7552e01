''' <summary>
''' The print half of CPowerPointHelper: prints the slides of the open presentation to the printer
''' of the print settings.
''' </summary>
Partial Class CPowerPointHelper

  ''' <summary>
  ''' The selected slides become the print ranges; grayscale prints black and white. nPrintedPages
  ''' counts the selected slides times the copies.
  ''' </summary>
  Private Function PrintFileInternal(ByRef pptDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
    Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
    Try
      Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(pptDoc.Slides.Count(), ps.sPageRange, CBool(ps.nReverseOrder), ps.nPageRangeSelection, 1)
      If IsNothing(pages) OrElse pages.Count = 0 Then Return ERetCode.rc_EmptyRange

      Dim po As Object = pptDoc.PrintOptions
      If Not String.IsNullOrEmpty(ps.sPrinterName) Then po.ActivePrinter = ps.sPrinterName
      po.NumberOfCopies = ps.nCopies
      po.Collate = If(CBool(ps.nCollate), Constants.msoTrue, Constants.msoFalse)
      po.OutputType = Constants.PpPrintOutputType.ppPrintOutputSlides
      po.PrintColorType = If(ps.nColorMode = ITaskProc.EPrinterColorMode.Grayscale, Constants.PpPrintColorType.ppPrintBlackAndWhite, Constants.PpPrintColorType.ppPrintColor)
      po.RangeType = Constants.ppPrintSlideRange
      po.Ranges.ClearAll()
      For Each nSlide As Integer In pages
        po.Ranges.Add(nSlide, nSlide)
      Next
      pptDoc.PrintOut()
      dataExchange.nPrintedPages = pages.Count * ps.nCopies
      Return ERetCode.rc_Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper::PrintFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      Return ERetCode.rc_PrintError
    End Try
  End Function

End Class
