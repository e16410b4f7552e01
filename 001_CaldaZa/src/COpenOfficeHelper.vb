' Drives an OpenOffice instance over COM to count pages, convert documents to PDF, plain text or
' RTF, and print them. Each public entry point stores the loading settings and hands ProcessFile a
' worker method. ProcessFile creates the service manager and desktop on first use, opens the
' source hidden and read-only, runs the worker on the loaded document and then closes it. The COM
' server stays alive between calls and is released by Dispose, which a failed creation also calls.
' Converters append each produced file to the exchange object's output list. When the document
' view cannot report pages, page counting exports a temporary PDF and asks the PDF helper instead.
Option Explicit On
Imports FCUtils
Imports System.Runtime.InteropServices

''' <summary>
''' Holds one OpenOffice COM session across many files, so create one instance per worker and
''' dispose it to shut the office process's desktop down.
''' </summary>
Friend Class COpenOfficeHelper
    Implements IDisposable
#Region "Variables"
    ''' <summary>
    ''' Nothing means no COM session exists yet; ProcessFile uses that test to decide whether
    ''' CreateCOMServer must run first.
    ''' </summary>
    Private m_ServiceManager As Object = Nothing
    ''' <summary>
    ''' The frame desktop that loads every document; it is created from the service manager and is
    ''' valid only while the manager is.
    ''' </summary>
    Private m_Desktop As Object = Nothing
    ''' <summary>
    ''' Folder that receives the temporary PDFs which GetPagesCount writes when it cannot count
    ''' pages from the document view.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Counts pages in those temporary PDFs during the page-count fallback.
    ''' </summary>
    Private m_PDFHelper As CHelperBase = Nothing
    ''' <summary>
    ''' Set by each public entry point before ProcessFile runs and read only by the PDF page-count
    ''' fallback, so it reflects the most recent call.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Passed to the paper-sheet calculation so duplex handling can depend on the chosen printer.
    ''' </summary>
    Public m_PrintersAbilities As CPrintersAbilities = Nothing
#End Region

#Region "Constructor & destructor"
    Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
        m_PrintersAbilities = pa
    End Sub
    ''' <summary>
    ''' Terminates the desktop before releasing anything, then releases the service manager. Each
    ''' stage has its own Try, so a dead office process in the first stage does not stop the second.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Only real COM wrappers are terminated and released, because FinalReleaseComObject
            ' throws on a plain managed object.
            If Not IsNothing(m_Desktop) AndAlso Marshal.IsComObject(m_Desktop) Then
                m_Desktop.terminate()
                Marshal.FinalReleaseComObject(m_Desktop)
                m_Desktop = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If Not IsNothing(m_ServiceManager) AndAlso Marshal.IsComObject(m_ServiceManager) Then
                Marshal.FinalReleaseComObject(m_ServiceManager)
            End If
            ' Collecting and waiting for finalizers lets any runtime callable wrappers still held
            ' elsewhere release their COM references now rather than at some later collection.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            m_ServiceManager = Nothing
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Binds late to the office service manager by ProgID, then asks it for the desktop. On any
    ''' failure it calls Dispose, so a half-built session is torn down and m_ServiceManager returns
    ''' to Nothing, and the next ProcessFile call retries creation.
    ''' </summary>
    Private Function CreateCOMServer() As ERetCode
        Try
            m_ServiceManager = CreateObject("com.sun.star.ServiceManager")
            m_Desktop = m_ServiceManager.createInstance("com.sun.star.frame.Desktop")
            Return ERetCode.rc_Ok
        Catch ex As Exception
            Dispose()
        End Try
        Return ERetCode.rc_COMServerCreationFailed
    End Function
    ''' <summary>
    ''' Builds a com.sun.star.beans.PropertyValue struct through the COM bridge, because UNO methods
    ''' take their options as arrays of such name/value pairs rather than as named arguments.
    ''' </summary>
    Private Function MakePropertyValue(cName As Object, uValue As Object, ByRef serviceManager As Object) As Object
        Dim oStruct As Object = Nothing
        oStruct = serviceManager.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        oStruct.Name = cName
        oStruct.Value = uValue
        Return oStruct
    End Function
    ''' <summary>
    ''' Loads the file into a new hidden, read-only frame and returns it through ooDoc. It returns
    ''' rc_FileLoadingFailed when loading throws or when the returned object fails validation, and
    ''' ooDoc is reset first so callers never see a stale document.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef ooDoc As Object) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper::OpenFile() entry point")
        ooDoc = Nothing
        Try
            Dim args(1) As Object
            args(0) = MakePropertyValue("ReadOnly", True, m_ServiceManager)
            args(1) = MakePropertyValue("Hidden", True, m_ServiceManager)
            Dim uri As New Uri(sFile)
            ' The "_blank" target opens the document in a new frame, and the search flags are 0.
            ooDoc = m_Desktop.loadComponentFromURL(uri.AbsoluteUri, "_blank", 0, args)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "OpenFile() failed! Exception message: " & ex.Message)
            Return ERetCode.rc_FileLoadingFailed
        End Try
        If Not CCOMHelper.ValidateObject(ooDoc) Then
            Return ERetCode.rc_FileLoadingFailed
        End If
        Return ERetCode.rc_Ok
    End Function
    ''' <summary>
    ''' Closes the document and drops its COM reference. Errors are only logged, so a failed close
    ''' never changes the result that ProcessFile returns.
    ''' </summary>
    Private Sub CloseDoc(ByRef ooDoc As Object)
        If CCOMHelper.ValidateObject(ooDoc) Then
            Try
                ' Passing True to Close lets the document hand ownership to whoever vetoes the
                ' close, so the call does not fail while the office is still busy with it.
                ooDoc.Close(True)
                Marshal.FinalReleaseComObject(ooDoc) : GC.Collect() : GC.WaitForPendingFinalizers() : ooDoc = Nothing
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper::CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Picks the PDF export filter that matches the source's document family. The extension is
    ''' lowercased first, so "Sheet.XLSX" maps to calc_pdf_Export. Any extension not listed, such as
    ''' .doc or .odt, falls back to the Writer filter.
    ''' </summary>
    Private Function GetPDFExporterName(ByVal sFile As String) As String
        Dim DefaultName As String = "writer_pdf_Export"
        Dim FileExt As String = CFileTools.GetFileExt(sFile).ToLower
        Select Case FileExt
            Case ".ots", ".ods", ".xlsx", ".xls"
                Return "calc_pdf_Export"
            Case ".odg", ".png", ".tif", ".tiff", ".jpeg", ".jpg", ".wmf", ".emf", ".pcx", ".tga", ".bmp", ".gif", ".svg"
                Return "draw_pdf_Export"
            Case ".odp", ".ppt", ".pptx", ".pps"
                Return "impress_pdf_Export"
            Case ".odf"
                Return "math_pdf_Export"
            Case Else
                Return DefaultName
        End Select
    End Function
    ''' <summary>
    ''' Writes the loaded document to sOutFile with the "Rich Text Format" filter, overwriting an
    ''' existing file. It returns rc_Ok or rc_FileConvertingFailed and never throws.
    ''' </summary>
    Private Function ExportToRTF(ByVal ooDoc As Object, ByVal sOutFile As String) As ERetCode
        ' The work paths are written with "\"; a file URI takes the platform's separator.
        Dim uri As New Uri(sOutFile.Replace("\"c, IO.Path.DirectorySeparatorChar))
        Try
            Dim args(1) As Object
            args(0) = MakePropertyValue("Overwrite", True, m_ServiceManager)
            args(1) = MakePropertyValue("FilterName", "Rich Text Format", m_ServiceManager)
            ooDoc.storeToURL(uri.AbsoluteUri, args)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper::ExportToDOCX() throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileConvertingFailed
    End Function
    ''' <summary>
    ''' Stores the document to sOutFile as PDF with the given export filter, overwriting an existing
    ''' file. It is used both for conversion and for the temporary PDF in the page-count fallback.
    ''' </summary>
    Private Function ExportToPDF(ByVal ooDoc As Object, ByVal sOutFile As String, ByVal sPDFExporter As String) As ERetCode
        Dim uri As New Uri(sOutFile.Replace("\"c, IO.Path.DirectorySeparatorChar))
        Try
            Dim args(1) As Object
            args(0) = MakePropertyValue("FilterName", sPDFExporter, m_ServiceManager)
            args(1) = MakePropertyValue("Overwrite", True, m_ServiceManager)
            ooDoc.storeToURL(uri.AbsoluteUri, args)
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper::ExportToPDF() throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileConvertingFailed
    End Function
    ''' <summary>
    ''' Writes the document's text as UTF-8 .txt files, either one file per page (Split) or one file
    ''' for the whole document (AsIs). It builds its own output paths and adds its own entries to
    ''' saOutFilesList, which is why ConvertFileInternal skips adding an entry for text output. Any
    ''' other multipage mode falls out of the Select and returns rc_FileConvertingFailed.
    ''' </summary>
    Private Function ExportToTXT(ByVal ooDoc As Object, ByVal dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Try
            Dim oCursor As Object = ooDoc.CurrentController.getViewCursor()
            ' Jumping to the last page makes getPage return the page count, which is passed to the
            ' path generator as the total. The cursor is then moved back to the start for the text
            ' walk.
            oCursor.jumpToLastPage()
            Dim iLPIdx As Integer = oCursor.getPage()
            oCursor.gotoStart(False)
            Select Case dataExchange.SaveSettings.nMultipageMode
                Case ITaskProc.EMultipageMode.Split
                    Dim PgIdx As Integer = 0
                    Do
                        ' A text cursor is anchored at the view cursor's current position. The
                        ' view cursor then moves to the end of the page, and gotoRange with True
                        ' expands the text cursor to that point, so the cursor spans exactly one
                        ' page.
                        Dim oLtrText As Object = ooDoc.Text.createTextCursorByRange(oCursor)
                        oCursor.jumpToEndOfPage()
                        oLtrText.gotoRange(oCursor, True)
                        ' Page numbers in file names are 1-based; a three-page document produces
                        ' files for indices 1, 2 and 3, each generated with the total of 3.
                        PgIdx += 1
                        Dim aof As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, ".txt", PgIdx, CStr(dataExchange.SaveSettings.sOutFolder), iLPIdx, "")
                        Dim sOF As String = Nothing
                        ' When no path is generated, the page is recorded with zero length and no
                        ' file is written, and the loop moves on to the next page.
                        If Not CCommon.GenerateFilePath(aof, m_sLogFilePath, dataExchange.mw, sOF) Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOF, 0, #12:00:00 AM#, dataExchange.mw.Clone(), 0, #12:00:00 AM#))
                        Else
                            Using outFile As New System.IO.StreamWriter(path:=sOF, append:=False, encoding:=System.Text.Encoding.UTF8)
                                outFile.Write(oLtrText.String)
                            End Using
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOF, CFileTools.GetFileLength(sOF), #12:00:00 AM#, dataExchange.mw.Clone(), 0, #12:00:00 AM#))
                        End If
                    Loop While oCursor.jumpToNextPage()
                    Return ERetCode.rc_Ok
                Case ITaskProc.EMultipageMode.AsIs
                    ' A page index of 0 asks for a single, unnumbered output file for the whole
                    ' document.
                    Dim aof As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, ".txt", 0, CStr(dataExchange.SaveSettings.sOutFolder), iLPIdx, "")
                    Dim sOF As String = Nothing
                    If Not CCommon.GenerateFilePath(aof, m_sLogFilePath, dataExchange.mw, sOF) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOF, 0, #12:00:00 AM#, dataExchange.mw.Clone(), 0, #12:00:00 AM#))
                        Return ERetCode.rc_Ok
                    End If
                    ' The range runs from the start of the document to the end of the last page,
                    ' so all text goes into the one file.
                    Dim oLText As Object = ooDoc.Text.createTextCursorByRange(oCursor)
                    oCursor.jumpToLastPage()
                    oCursor.jumpToEndOfPage()
                    oLText.gotoRange(oCursor, True)
                    Using outFile As New System.IO.StreamWriter(path:=sOF, append:=False, encoding:=System.Text.Encoding.UTF8)
                        outFile.Write(oLText.String)
                    End Using
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOF, CFileTools.GetFileLength(sOF), #12:00:00 AM#, dataExchange.mw.Clone(), 0, #12:00:00 AM#))
                    Return ERetCode.rc_Ok
            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper::ExportToTXT() throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileConvertingFailed
    End Function
    ''' <summary>
    ''' Returns the document's page count, or 0 when there is no document or the fallback fails.
    ''' Raster image types count as 1 without asking the document. Other files use the view cursor's
    ''' last page number, and if that throws, the document is exported to a uniquely named PDF in
    ''' the helper folder and that PDF's pages are counted by the PDF helper.
    ''' </summary>
    Private Function GetPagesCount(ByVal ooDoc As Object, ByVal sSrcFilePath As String) As Integer
        If IsNothing(ooDoc) Then
            Return 0
        End If
        Select Case CFileTools.GetFileExt(sSrcFilePath).ToLower
            Case ".jpg", ".jpeg", ".png", ".bmp", ".wmf", ".emf", ".pcx", ".tga"
                Return 1
            Case Else
                Try
                    Dim oCursor As Object = ooDoc.currentController.getViewCursor()
                    oCursor.jumpToLastPage()
                    Return CInt(oCursor.getPage())
                Catch ex As Exception
                    Dim f As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(sSrcFilePath) & ".pdf")
                    Dim sOF As String = CFileTools.CreateUnicueFileName(f, False)
                    Dim rc As ERetCode = ExportToPDF(ooDoc, sOF, GetPDFExporterName(sSrcFilePath))
                    If (rc <> ERetCode.rc_Ok) Then
                        Return 0
                    End If
                    ' The exchange object asks the PDF helper for the page count of the whole
                    ' temporary file, and the result comes back in its nPages field.
                    Dim saInfo As ITaskProc.GetInfo_DataExchange = New ITaskProc.GetInfo_DataExchange(Nothing) With {.nMode = ITaskProc.EGetInfoMode.GetPages, .sFile = sOF, .sPageRange = "all"}
                    rc = m_PDFHelper.CalculateTotalPagesQuantity(saInfo, m_LoadingSettings)
                    If (rc <> ERetCode.rc_Ok) Then
                        Return 0
                    End If
                    Return saInfo.nPages
                End Try
        End Select
    End Function
    ''' <summary>
    ''' Worker for page counting. The raw count is narrowed by the requested page range, and the
    ''' resulting page count is turned into paper sheets for the duplex mode and printer. It reports
    ''' success even when the count is 0.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef ooDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(GetPagesCount(ooDoc, dataExchange.sFile), dataExchange.sPageRange, 1)
        dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, m_PrintersAbilities)
        Return ERetCode.rc_Ok
    End Function
#End Region

#Region "Convert file"
    ''' <summary>
    ''' Worker for conversion. It resolves the target extension from the save-settings type,
    ''' generates the output path, then dispatches on the exact settings type to the PDF, text or
    ''' RTF exporter. A settings type outside those three leaves the result at rc_UndefinedError.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef ooDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper::ConvertFileInternal() entry point")
        Dim RetCode As ERetCode = ERetCode.rc_UndefinedError
        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sFileExt) Then
            Return ERetCode.rc_UnsupportedFileType
        End If
        Dim f As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sFileExt, 0, CStr(dataExchange.SaveSettings.sOutFolder), 0, "")
        Dim sOF As String = Nothing
        ' When no path is generated, the file is recorded with zero length and counted as success,
        ' without exporting.
        If Not CCommon.GenerateFilePath(f, m_sLogFilePath, dataExchange.mw, sOF) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOF, 0, #12:00:00 AM#, dataExchange.mw.Clone(), 0, #12:00:00 AM#))
            Return ERetCode.rc_Ok
        End If
        Try
            Select Case dataExchange.SaveSettings.GetType
                Case GetType(ITaskProc.CPDFSaveSettings)
                    RetCode = ExportToPDF(ooDoc, sOF, GetPDFExporterName(dataExchange.sFile))

                Case GetType(ITaskProc.CTEXTSaveSettings)
                    RetCode = ExportToTXT(ooDoc, dataExchange)

                Case GetType(ITaskProc.CRTFSaveSettings)
                    RetCode = ExportToRTF(ooDoc, sOF)
            End Select


        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper::ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            RetCode = ERetCode.rc_FileConvertingFailed
        End Try
        ' The entry is added only after a successful export, so its length comes from the file
        ' that now exists. Text output is excluded because ExportToTXT has already listed each
        ' file it wrote.
        If RetCode = ERetCode.rc_Ok AndAlso dataExchange.SaveSettings.GetType IsNot GetType(ITaskProc.CTEXTSaveSettings) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOF, CFileTools.GetFileLength(sOF), #12:00:00 AM#, dataExchange.mw.Clone(), 0, #12:00:00 AM#))
        End If
        Return RetCode
    End Function
    ''' <summary>
    ''' Shared pipeline for all public operations. It ensures the COM session exists, opens the
    ''' file, runs the worker and closes the document. Failures in creating the session or loading
    ''' the file set bCanTryAnotherHelper, which lets the caller hand the file to a different
    ''' helper. A worker's own failure does not set that flag.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper::ProcessFile() entry point")
        Dim RetCode As ERetCode = ERetCode.rc_UndefinedError
        If IsNothing(m_ServiceManager) Then
            RetCode = CreateCOMServer()
            If Not (RetCode = ERetCode.rc_Ok) Then
                dataExchange.bCanTryAnotherHelper = True
                Return RetCode
            End If
        End If
        Dim ooDoc As Object = Nothing
        RetCode = OpenFile(dataExchange.sFile, ooDoc)
        If Not (RetCode = ERetCode.rc_Ok) Then
            dataExchange.bCanTryAnotherHelper = True
            Return RetCode
        End If
        ' The document is closed whether the worker succeeded or not; the worker's return code is
        ' passed through unchanged.
        RetCode = fpf(ooDoc, dataExchange)
        CloseDoc(ooDoc)
        Return RetCode
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        ' AddressOf resolves to the private overload that takes the open document, because that is
        ' the one whose signature matches the delegate.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function
    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function
#End Region

#Region "Print file"
    ''' <summary>
    ''' Worker for printing. It checks the copy count, the printer name and the page range, then
    ''' narrows the requested range to the pages that exist. It selects the printer and prints. It
    ''' also reports printed pages as the number of selected pages times the copy count, so a range
    ''' that yields 3 pages with 2 copies reports 6.
    ''' </summary>
    Private Function PrintFileInternal(ByRef ooDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper::PrintFileInternal() entry point")
        If dataExchange.PrintSettings.nCopies < 1 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
            Return ERetCode.rc_InvalidParameter
        End If
        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: Invalid printer name")
            Return ERetCode.rc_InvalidParameter
        End If
        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
            Return ERetCode.rc_EmptyRange
        End If
        ' A count below 1 is treated as an empty range, so a document whose pages cannot be
        ' counted is never printed.
        Dim iTotalPgsCount As Integer = GetPagesCount(ooDoc, dataExchange.sFile)
        If iTotalPgsCount < 1 Then
            Return ERetCode.rc_EmptyRange
        End If
        Dim sAdoptedPagesRange As String = CCommon.GetAdoptedPageRange(dataExchange.PrintSettings.sPageRange, iTotalPgsCount, 1)
        If Not sAdoptedPagesRange.Any Then
            Return ERetCode.rc_EmptyRange
        End If
        Try
            Dim p As Object()
            Dim pv1(1) As Object
            pv1(0) = MakePropertyValue("Name", dataExchange.PrintSettings.sPrinterName, m_ServiceManager)
            ' setPrinter takes a PropertyValue array; the printer is chosen by its Name.
            ooDoc.setPrinter(pv1)
            ReDim p(4)
            ' With Wait set to True, Print returns only after the job has been handed to the
            ' printer, so the page count below follows a completed call.
            p(0) = MakePropertyValue("Wait", True, m_ServiceManager)
            p(1) = MakePropertyValue("CopyCount", dataExchange.PrintSettings.nCopies, m_ServiceManager)
            p(2) = MakePropertyValue("Collate", CBool(dataExchange.PrintSettings.nCollate), m_ServiceManager)
            ' String.Compare returns 0 when the range equals "all" ignoring case, and any other
            ' result converts to True. The Pages property is therefore set only for an explicit
            ' range, and "all" prints the whole document.
            If String.Compare(dataExchange.PrintSettings.sPageRange, "all", True) Then
                p(3) = MakePropertyValue("Pages", sAdoptedPagesRange, m_ServiceManager)
            End If
            ooDoc.Print(p)
            Dim aPagesToPrint As List(Of Integer) = CCommon.GetPagesListFromRanges(iTotalPgsCount, sAdoptedPagesRange, CBool(dataExchange.PrintSettings.nReverseOrder), dataExchange.PrintSettings.nPageRangeSelection, 1)
            ' When no page list comes back, one page per copy is counted.
            dataExchange.nPrintedPages = If(IsNothing(aPagesToPrint), 1, aPagesToPrint.Count)
            dataExchange.nPrintedPages *= dataExchange.PrintSettings.nCopies
            Return ERetCode.rc_Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): Printing failed! Exception message: " & ex.Message)
            Return ERetCode.rc_PrintError
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reports which procedures, source types and target types this helper supports. Only
    ''' conversion and printing are accepted, and any other procedure returns rc_UnsupportedFeature.
    ''' When checkInstalledApps is set, OpenOffice must be present with a usable status.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo) As ERetCode
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print
                ' The external-app list is filled before the installation check, so it is set even
                ' when the check fails.
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.OpenOffice}
                If (dataExchange.checkInstalledApps) Then
                    Dim aii As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.OpenOffice)
                    If (IsNothing(aii) OrElse aii.status <> Utils.AppStatus.CanUsed) Then
                        Return ERetCode.rc_ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Doc, ITaskProc.EFileType.DocX _
                                                                                  , ITaskProc.EFileType.Rtf _
                                                                                  , ITaskProc.EFileType.Text _
                                                                                  , ITaskProc.EFileType.Wpd _
                                                                                  , ITaskProc.EFileType.Odf _
                                                                                  , ITaskProc.EFileType.Odg _
                                                                                  , ITaskProc.EFileType.Odp _
                                                                                  , ITaskProc.EFileType.Ods _
                                                                                  , ITaskProc.EFileType.Odt _
                                                                                  , ITaskProc.EFileType.Ppt _
                                                                                  , ITaskProc.EFileType.PptX _
                                                                                  , ITaskProc.EFileType.Xls _
                                                                                  , ITaskProc.EFileType.XlsX _
                                                                                  , ITaskProc.EFileType.Png, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Jpeg _
                                                                                  , ITaskProc.EFileType.Wmf, ITaskProc.EFileType.Pcx, ITaskProc.EFileType.Tga _
                                                                                  , ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Gif _
                                                                                  , ITaskProc.EFileType.Svg}
                ' These three targets match the PDF, text and RTF settings types that
                ' ConvertFileInternal dispatches on.
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Text, ITaskProc.EFileType.Rtf}
                Return ERetCode.rc_Ok
        End Select
        Return ERetCode.rc_UnsupportedFeature
    End Function
End Class
