Partial Friend Class CSolidWorksHelper
    ''' <summary>
    ''' Prints the open model or drawing with SolidWorks on the printer the settings name: the sheets
    ''' of the range (a part or assembly has one), with the copies and collation asked for. The
    ''' printed page count is the sheets in the range times the copies.
    ''' </summary>
    Private Function PrintFileInternal(ByRef swDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        Try
            Dim nSheets As Integer = If(CFileTools.GetFileExt(dataExchange.sFile).ToLower() = ".slddrw", GetSheetCount(swDoc), 1)
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(nSheets, ps.sPageRange, CBool(ps.nReverseOrder), ps.nPageRangeSelection, 1)
            If IsNothing(pages) Then
                Return ERetCode.rc_EmptyRange
            End If
            ' PrintOut2 takes the pages as from/to pairs.
            Dim pageArray As Integer() = pages.SelectMany(Function(n) {n, n}).ToArray()
            swDoc.Extension.PrintOut2(pageArray, ps.nCopies, CBool(ps.nCollate), ps.sPrinterName, "")
            dataExchange.nPrintedPages = pages.Count * ps.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper::PrintFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_PrintError
        End Try
        Return ERetCode.rc_Ok
    End Function
End Class
