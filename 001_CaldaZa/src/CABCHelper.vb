' Opens one source file into an ABCpdf Doc and runs one operation on it: counting total or colour
' pages, listing or extracting embedded files, converting to PDF, XPS, TIFF, PNG, JPEG or text, or
' printing. Each public override stores the loading settings (and usually the macros wrapper),
' then hands a worker function to ProcessFile. ProcessFile installs the licence, sets up progress
' grains, opens the file through OpenFile and ReadFile, runs the worker and closes the document.
' ReadFile picks a loader by extension and sends unlisted types through a password loop. Printing
' keeps the document and page list in fields because QueryPageSettings and PrintPage run as print
' events, so PrintFileInternal must set those fields before it starts the print.
Imports FCUtils
Imports System.Drawing
Imports System.Drawing.Printing

''' <summary>
''' One instance carries state from call to call (loading settings, the source password, the print
''' document and position), so its entry points are meant to run one at a time on a given instance.
''' </summary>
Class CABCHelper
Inherits CPrintingBase
    ''' <summary>
    ''' Shared by every instance and passed to XSettings.InstallLicense by SetLicense; it is
    ''' declared without a type, so it is held as Object.
    ''' </summary>
    Public Shared m_sLicenseKey = "YOUR-ABCPDF-LICENSE-KEY"
    ''' <summary>
    ''' Folder where ReadFile writes the temporary HTML copy of a plain-text source before LoadHTML
    ''' renders it.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Milliseconds taken from the global settings at construction; applied both to the HTML engine
    ''' timeout in LoadHTML and to XReadOptions.Timeout in LoadDoc.
    ''' </summary>
    Private m_nABCTimeout As Integer = 0
    ''' <summary>
    ''' Every log message from this class goes to this path through CLogging.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Set by SetLicense so the licence is installed at most once per instance; Dispose clears it,
    ''' so the next call installs it again.
    ''' </summary>
    Dim m_bInitialized As Boolean = False
    ''' <summary>
    ''' Replaced by every public entry point before ProcessFile runs; ReadFile reads "TEXT.CodePage"
    ''' from it, and IsPageColor, SavePDFFile and PrintPage read "PDF.DrawAnnotations", so it must
    ''' be set before any of them run.
    ''' </summary>
    Dim m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    ''' <summary>
    ''' Document being printed, stored by PrintFileInternal so that the QueryPageSettings and
    ''' PrintPage event handlers can reach it; it is typed Object, so calls on it are late bound.
    ''' </summary>
    Private m_PRN_abcDoc As Object = Nothing

    ''' <summary>
    ''' Password that actually opened the source, recorded by OpenEncriptedFile and cleared by
    ''' OpenFile; ConvertFileInternal uses it when the destination password is "{*SrcPwd}".
    ''' </summary>
    Private m_sSrcPwdValue As String = Nothing
    ''' <summary>
    ''' Macros wrapper from the latest ConvertFile, GetEmbeddedFilesList, ExtractEmbeddedFiles or
    ''' PrintFile call; PrintPage passes it to DrawTextWatermark.
    ''' </summary>
    Private m_MacrosWrapper0 As Utils.MacrosWrapper = Nothing

    '---------------------------------------------------------------------------
    Public Sub New(sHelperFolder As String, _
                   gs As ITaskProc.CGlobalSettings, _
                   sLogFilePath As String, _
                   pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        ' The timeout is read once here, so a later change to the global settings does not reach
        ' this instance.
        m_nABCTimeout = gs.nTimeoutInMilliseconds
        m_sHelperFolder = sHelperFolder
        ' Printer abilities are used when counting paper sheets, laying out print geometry and
        ' running the print itself.
        m_PrintersAbilities = pa
    End Sub
    '---------------------------------------------------------------------------
    Public Overrides Sub Dispose()
        ' Only the licence flag is reset here; documents are released per call by CloseDoc, not by
        ' Dispose.
        m_bInitialized = False
    End Sub
    '---------------------------------------------------------------------------
    Private Function LoadHTML(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, _
                              sFile As String, _
                              nEngineType As Integer) As ERetCode
        ' The new Doc is assigned to the ByRef argument before the Try, so on success the caller
        ' owns it; on any failure it is disposed below and rc_FileLoadingFailed is returned.
        abcDoc = New WebSupergoo.ABCpdf10.Doc
        Try
            abcDoc.Rect.SetRect(abcDoc.MediaBox) '// for incorrect MEDIABOX in saved webpage
            ' System.Uri turns a local absolute path into a file URI string for AddImageUrl; a
            ' relative path throws a UriFormatException, which ends in the Catch below.
            Dim uri As New System.Uri(sFile)
            Dim nTheID As Integer
            ' Every caller in this file passes 0 as the engine type, for both web pages and
            ' converted text.
            abcDoc.HtmlOptions.Engine = nEngineType
            abcDoc.HtmlOptions.Timeout = m_nABCTimeout
            ' AddImageUrl renders only as much of the page as fits the current rect and returns
            ' the id of that first piece; the loop below continues the chain onto new pages.
            nTheID = abcDoc.AddImageUrl(uri.ToString)
            ' Chainable stays true while rendered content remains; for content three page-heights
            ' tall the loop runs twice and the document ends with three pages.
            Do While abcDoc.Chainable(nTheID)
                abcDoc.Page = abcDoc.AddPage()
                nTheID = abcDoc.AddImageToChain(nTheID)
            Loop
            Return ERetCode.rc_Ok
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::LoadHTML('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        abcDoc.Dispose()
        Return ERetCode.rc_FileLoadingFailed
    End Function
    '---------------------------------------------------------------------------
    Private Function LoadDoc(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, _
                             sFile As String, _
                             xr As WebSupergoo.ABCpdf10.XReadOptions) As ERetCode
        ' xr comes from the caller and is changed here, so the timeout and any ExtraChecks change
        ' are seen by later calls that reuse it, such as each password attempt in
        ' OpenEncriptedFile.
        xr.Timeout = m_nABCTimeout
        abcDoc = New WebSupergoo.ABCpdf10.Doc
        Try
            ' Any read error lands in the Catch, where the lowercased exception message decides
            ' which code is returned.
            abcDoc.Read(sFile, xr)
            Return ERetCode.rc_Ok
        Catch ex As System.Exception
            ' Matching is on the exact message text: only these two messages map to specific
            ' codes; any other text falls through to one retry with extra checks.
            Select Case ex.Message.ToLower
                Case "pdf password is incorrect."
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::LoadDoc('" & sFile & "') throws an exception: '" & ex.Message & "'")
                    abcDoc.Dispose()
                    Return ERetCode.rc_IncorrectPassword
                Case "application did not respond within timeout."
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::LoadDoc('" & sFile & "') throws an exception: '" & ex.Message & "'")
                    abcDoc.Dispose()
                    Return ERetCode.rc_PluginTimeout
                Case Else
                    ' The retry happens only if ExtraChecks was off on entry, and ExtraChecks is
                    ' set back to False afterwards on both outcomes, so the next password attempt
                    ' starts without it.
                    If Not xr.ExtraChecks Then
                        xr.ExtraChecks = True
                        Try
                            ' The retry reads into the same Doc object created above.
                            abcDoc.Read(sFile, xr)
                            xr.ExtraChecks = False
                            Return ERetCode.rc_Ok
                        Catch ex2 As System.Exception
                            xr.ExtraChecks = False
                            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::LoadDoc('" & sFile & "') throws an exception: '" & ex2.Message & "'")
                        End Try
                    End If
            End Select
        End Try
        ' Reached after a failed retry, or when ExtraChecks was already on and no retry was made.
        abcDoc.Dispose()
        Return ERetCode.rc_FileLoadingFailed
    End Function
    '---------------------------------------------------------------------------
    Private Function ReadFile(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, sFile As String, saPassword As HashSet(Of String)) As ERetCode
        ' Existence and length are checked before choosing a loader, so a missing or empty file
        ' gets its own code and no load is attempted.
        If Not CFileTools.IsFileExists(sFile) Then
            Return ERetCode.rc_FileNotFound
        ElseIf CFileTools.GetFileLength(sFile) = 0 Then
            Return ERetCode.rc_FileHasZeroLength
        End If
        ' The extension is compared in lower case, so ".PDF" and ".pdf" are the same; any
        ' extension not listed here, ".pdf" and ".xps" included, goes to OpenEncriptedFile.
        Select Case CFileTools.GetFileExt(sFile).ToLower
            Case ".htm", ".html", ".mht", ".mhtml"
                Return LoadHTML(abcDoc, sFile, 0)

            Case ".psd", ".pdd", ".emf", ".wmf", ".png", ".gif", ".tif", ".tiff", _
                 ".bmp", ".swf", ".jpg", ".jpeg", ".jpe"
                ' Every frame of the image becomes one page, so a multi-frame TIFF or GIF yields
                ' as many pages as it has frames.
                Using XImg As WebSupergoo.ABCpdf10.XImage = New WebSupergoo.ABCpdf10.XImage()
                    XImg.SetFile(sFile)
                    abcDoc = New WebSupergoo.ABCpdf10.Doc()
                    ' Frames are numbered from 1; each frame is selected before its size is read,
                    ' so pages may differ in size.
                    For nFrame As Integer = 1 To XImg.FrameCount
                        XImg.Frame = nFrame
                        ' Pixels become PDF points by pixels times 72 over dots per inch: 2480
                        ' pixels at 300 dpi gives 595.2 points. The MediaBox is set before
                        ' AddPage, so the new page takes this size.
                        abcDoc.MediaBox.Height = XImg.Height * 72 / XImg.VRes
                        abcDoc.MediaBox.Width = XImg.Width * 72 / XImg.HRes
                        abcDoc.Page = abcDoc.AddPage()
                        ' Rect is set to the whole page so the frame fills it.
                        abcDoc.Rect.SetRect(abcDoc.MediaBox)
                        abcDoc.AddImageObject(XImg, True)
                    Next
                    Return ERetCode.rc_Ok
                End Using

            Case ".txt", ".php", ".vbs", ".vb", ".cmd", ".bat", ".cpp", ".h", ".java"
                ' The code page from the loading settings is passed to GetPlainTextFileEncoding
                ' together with the file, and that function picks the encoding used to read it.
                Dim nCodePageValue As Integer = CInt(m_LoadingSettings.GetValue("TEXT.CodePage"))
                Dim sHTMLData As String
                Using oStreamReader As IO.StreamReader = New IO.StreamReader(sFile, CTEXTHelper.GetPlainTextFileEncoding(sFile, nCodePageValue))
                    sHTMLData = oStreamReader.ReadToEnd
                    ' A non-empty file can still decode to an empty string, for example one
                    ' holding only a byte-order mark; a single space keeps the HTML file from
                    ' being empty.
                    If sHTMLData.Length = 0 Then
                        sHTMLData = " "
                    End If
                    ' HTML-encoding makes characters such as < and & show as text instead of being
                    ' parsed as markup.
                    sHTMLData = CCommon.HtmlEncode(sHTMLData)

                    ' The temporary HTML file lives in m_sHelperFolder; its name goes through
                    ' CreateUnicueFileName before it is written.
                    Dim sTempFilePath As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName("temp") & ".html")
                    Dim sTempFileName As String = CFileTools.CreateUnicueFileName(sTempFilePath, False)
                    ' StreamWriter with only a path writes UTF-8, so the encoded text is stored in
                    ' UTF-8 whatever encoding the source used.
                    Using oStreamWriter As New IO.StreamWriter(sTempFileName)
                        oStreamWriter.Write(sHTMLData)
                    End Using
                    ' The temporary file is loaded like any web page, so the text branch shares
                    ' LoadHTML's paging and timeout.
                    Return LoadHTML(abcDoc, sTempFileName, 0)
                End Using

            ' Presentation files go straight to LoadDoc with fresh options and no password,
            ' bypassing the password loop.
            Case ".ppt", ".pptx"
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions
                Return LoadDoc(abcDoc, sFile, xr)
            Case Else
                ' Every remaining type is read by Doc.Read, trying the passwords supplied with the
                ' task.
                Return OpenEncriptedFile(sFile, saPassword, abcDoc)
        End Select
    End Function
    '---------------------------------------------------------------------------
    Private Function OpenEncriptedFile(sFile As String, _
                                      saPassword As HashSet(Of String), _
                                      ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As ERetCode
        Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()

        ' Portfolios are not opened as portfolios, so the read does not descend into the
        ' separately encrypted files inside them.
        xr.OpenPortfolios = False 'file can be Portfolio, portfolio has ordinary files which can be encrypted with password for each separate files

        ' With no passwords one attempt is made with an empty password, and its result is returned
        ' as it is.
        If Not saPassword.Any Then
            xr.Password = ""
            Return LoadDoc(abcDoc, sFile, xr)
        Else
            Dim retCode As ERetCode = ERetCode.rc_UndefinedError
            ' Passwords are tried in the set's enumeration order, and the loop stops at the first
            ' result other than rc_IncorrectPassword. For {a, b, c} with a wrong and b right,
            ' rc_Ok is returned, b is recorded and c is never tried; if all are wrong,
            ' rc_IncorrectPassword from the last attempt is returned.
            For Each sPassword As String In saPassword
                xr.Password = sPassword
                retCode = LoadDoc(abcDoc, sFile, xr)
                If retCode <> ERetCode.rc_IncorrectPassword Then
                    ' Only a successful open records the password, so a timeout or load failure
                    ' leaves m_sSrcPwdValue as OpenFile cleared it.
                    If retCode = ERetCode.rc_Ok Then
                        m_sSrcPwdValue = sPassword
                    End If
                    Return retCode
                End If
            Next
            Return retCode
        End If

    End Function
    '---------------------------------------------------------------------------
    Private Function IsPageColor(abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, minColorThresold As Decimal) As Boolean
        Dim bIsColor As Boolean = False
        'AbcDoc.Page may be swapped, so use PageNumber property instead.
        abcDoc.PageNumber = nPage
        ' At 10 dpi an A4 page of 595 by 842 points renders to about 83 by 117 pixels, enough to
        ' judge colour quickly.
        abcDoc.Rendering.DotsPerInch = 10 'low resolution, need for fast using
        abcDoc.Rendering.ColorSpace = 0
        abcDoc.Rendering.BitsPerChannel = 8
        abcDoc.Rendering.DrawAnnotations = CBool(m_LoadingSettings.GetValue("PDF.DrawAnnotations"))
        ' The page is rendered to BMP bytes in memory; no file is written.
        Dim tmp() As Byte = abcDoc.Rendering.GetData(".bmp")
        ' When rendering returns no data the page counts as grey.
        If IsNothing(tmp) Then
            Return False
        End If
        Using mem As IO.MemoryStream = New IO.MemoryStream(tmp)
            Using bmp As Bitmap = New Bitmap(mem)
                ' The threshold from the caller is passed straight to IsColorBitmap, which decides
                ' whether the bitmap counts as colour.
                bIsColor = CGDIImageHelper.IsColorBitmap(bmp, minColorThresold)
            End Using
        End Using
        Return bIsColor
    End Function
    '---------------------------------------------------------------------------
    Private Overloads Function CalculateColorPagesQuantityInternal(abcDoc As WebSupergoo.ABCpdf10.Doc, _
                                        sPageRange As String, _
                                        ByRef nColorPages As Integer, _
                                        ByRef nGrayPages As Integer, _
                                        minColorThresold As Decimal) As ERetCode
        ' Both counters are zeroed first, so an early exception leaves them at 0 rather than at
        ' values from a previous call.
        nColorPages = 0
        nGrayPages = 0
        Dim ht As Hashtable = New Hashtable
        Dim pagesList As List(Of Integer) = New List(Of Integer)
        Dim nTotalPages As Integer = abcDoc.PageCount
        Dim rgDoc As CRange = New CRange(1, nTotalPages)
        ' An empty range string is read as the whole document.
        If sPageRange.Length = 0 Then
            sPageRange = "all"
        End If
        Dim rc As CRangesCollection = New CRangesCollection
        ' The range is first adapted to the real page count and then parsed into CRange items.
        Dim tmpRange As String = CCommon.GetAdoptedPageRange(sPageRange, nTotalPages, 1)
        rc.Add(tmpRange)
        For i As Integer = 0 To rc.GetItemsQuantity() - 1
            Dim range As CRange = rc.GeItem(i)
            ' A range of first 0 and last -1 stands for the whole document; any other range is
            ' clipped to 1..PageCount, so on a 10-page file "8-15" contributes pages 8, 9 and 10.
            If range.m_nFirst = 0 And range.m_nLast = -1 Then
                CCommon.AddRangeToList(rgDoc, pagesList)
            Else
                CCommon.AddRangeToList(range.IntersectionWith(rgDoc), pagesList)
            End If
        Next
        ' A page may appear more than once in pagesList; the hashtable caches each page's result,
        ' so a page listed twice is rendered once but counted twice.
        For Each nPageNum As Integer In pagesList
            ' A Hashtable returns Nothing for a missing key, which marks a page not yet rendered.
            If (IsNothing(ht(nPageNum))) Then
                ht.Add(nPageNum, IsPageColor(abcDoc, nPageNum, minColorThresold))
            End If
            If CBool(ht(nPageNum)) Then
                nColorPages += 1
            Else
                nGrayPages += 1
            End If
        Next
        Return ERetCode.rc_Ok
    End Function
    '---------------------------------------------------------------------------
    Private Sub SetLicense()
        ' A failed licence install is only written to the console, and the flag is set anyway, so
        ' no second attempt is made until Dispose resets it.
        If Not m_bInitialized Then
            If Not WebSupergoo.ABCpdf10.XSettings.InstallLicense(m_sLicenseKey) Then
                Console.WriteLine("Sub New(): XSettings.InstallLicense(...) failed!")
            End If
        End If
        m_bInitialized = True
    End Sub
    '---------------------------------------------------------------------------
    Private Overloads Sub CloseDoc(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc)
        ' The ByRef variable is set to Nothing after disposing, so the caller's reference is
        ' cleared; if Dispose throws, the error is logged and the reference is kept.
        If Not IsNothing(abcDoc) Then
            Try
                abcDoc.Dispose()
                abcDoc = Nothing
            Catch ex As System.Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub
    '---------------------------------------------------------------------------
    Private Overloads Function OpenFile(sFile As String, saPassword As HashSet(Of String), ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CABCHelper::OpenFile() entry point")

        ' The output document and the recorded source password are cleared before each open, so
        ' nothing from a previous file carries over.
        abcDoc = Nothing
        m_sSrcPwdValue = Nothing
        Try
            ' Branches of ReadFile without their own handler, such as the image and text loaders,
            ' have their exceptions turned into rc_FileLoadingFailed here.
            Return ReadFile(abcDoc, sFile, saPassword)
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileLoadingFailed
    End Function
    '---------------------------------------------------------------------------
    Private Overloads Function CalculateTotalPagesQuantityInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        ' nPages is reset first so a failure reports 0 pages.
        dataExchange.nPages = 0
        Try
            ' The count covers only the pages selected by sPageRange out of the document's
            ' PageCount, with page numbers starting at 1.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(abcDoc.PageCount, dataExchange.sPageRange, 1)
            ' The sheet count comes from the page count, the duplex mode and what the named
            ' printer can do.
            dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, _
                                                                       dataExchange.nDuplexMode, _
                                                                       dataExchange.sPrinterName, _
                                                                       m_PrintersAbilities)
            Return ERetCode.rc_Ok
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::CalculateTotalPagesQuantityInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileLoadingFailed
    End Function
    '---------------------------------------------------------------------------
    Private Overloads Function CalculateColorPagesQuantityInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        ' All three outputs are zeroed; nPages is not set by the inner overload, so it stays 0
        ' after a colour count.
        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0
        Try
            ' The overload is chosen by argument types; this call reaches the one that renders
            ' pages, passing the caller's percentage threshold through.
            Return CalculateColorPagesQuantityInternal(abcDoc, dataExchange.sPageRange, dataExchange.nColorPages, dataExchange.nGrayPages, dataExchange.minColorPixelPercentThresold)
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::CalculateColorPagesQuantityInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileLoadingFailed
    End Function
    '---------------------------------------------------------------------------
    Private Overloads Function GetEmbeddedFilesListInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode
        ' The list is emptied first so it describes only this document's attachments.
        dataExchange.saEmbeddedFilesList.Clear()

        Try
            ' Every entry of the catalog's embedded-files collection is visited; entries without
            ' embedded data are skipped.
            For Each entry As KeyValuePair(Of String, WebSupergoo.ABCpdf10.Objects.FileSpecification) In abcDoc.ObjectSoup.Catalog.GetEmbeddedFiles()
                Dim fs As WebSupergoo.ABCpdf10.Objects.FileSpecification = entry.Value
                Dim ef As WebSupergoo.ABCpdf10.Objects.EmbeddedFile = fs.EmbeddedFile
                If Not IsNothing(ef) Then
                    ' An entry is listed only when Decompress returns True, and the size recorded
                    ' is the length of the data returned by GetData after that.
                    If ef.Decompress Then
                        Select Case CFileTools.GetFileExt(fs.Uri).ToLower
                            ' Attachments ending in ".joboptions" or ".xml" are left out of the
                            ' list; every other extension is added.
                            Case ".joboptions", ".xml"
                            Case Else
                                dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(fs.Uri, ef.GetData.Length, Nothing, dataExchange.mw.Clone, 0, Nothing))
                        End Select
                    End If
                End If
            Next

            Return ERetCode.rc_Ok
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::GetEmbeddedFilesListInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileLoadingFailed
    End Function
    '---------------------------------------------------------------------------
    Private Function StampAnnotations(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As ERetCode
        Try
            ' Each page's annotations are stamped into its content, so SavePDFFile's page copy for
            ' PDF/A and PDF/X output keeps them; the first exception stops the loop and returns
            ' rc_FileConvertingFailed.
            For nPage As Integer = 1 To abcDoc.PageCount
                abcDoc.PageNumber = nPage
                ' The current page id indexes ObjectSoup, and the object is cast to Page to reach
                ' its annotations.
                Dim annots() As WebSupergoo.ABCpdf10.Objects.Annotation = CType(abcDoc.ObjectSoup(abcDoc.Page), WebSupergoo.ABCpdf10.Objects.Page).GetAnnotations()
                For Each annot As WebSupergoo.ABCpdf10.Objects.Annotation In annots
                    annot.Stamp()
                Next
            Next
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::StampAnnotations() throws an exception: '" & ex.Message & "'")
            Return ERetCode.rc_FileConvertingFailed
        End Try
        Return ERetCode.rc_Ok
    End Function
    '---------------------------------------------------------------------------
    Private Function AppendPages(srcDoc As WebSupergoo.ABCpdf10.Doc, _
                                 dstDoc As WebSupergoo.ABCpdf10.Doc, _
                                 Optional sPageRange As String = "all") As ERetCode
        Dim nRootPages As Integer
        Dim nRotate1, nRotate2 As Integer
        Try
            'grab the Pages object
            nRootPages = srcDoc.GetInfoInt(srcDoc.Root, "Pages")
            nRotate1 = srcDoc.GetInfoInt(nRootPages, "/Rotate")
            For nPage As Integer = 1 To srcDoc.PageCount
                srcDoc.PageNumber = nPage
                ' The destination Rect and MediaBox are set to the source page's box before
                ' AddPage, so each new page matches the source size and the drawn page fills it.
                dstDoc.Rect.String = srcDoc.MediaBox.String
                dstDoc.MediaBox.String = srcDoc.MediaBox.String
                dstDoc.Page = dstDoc.AddPage()
                ' AddImageDoc draws the source page into the destination rect; the destination
                ' gets a drawing of the page, not the page object.
                dstDoc.AddImageDoc(srcDoc, srcDoc.PageNumber, dstDoc.Rect, False)
                nRotate2 = srcDoc.GetInfoInt(srcDoc.Page, "/Rotate")
                'make sure rotation is copied
                If nRotate1 <> 0 Then
                    dstDoc.SetInfo(dstDoc.Page, "/Rotate", nRotate1)
                End If
                ' The page's own Rotate is applied after the root value and overrides it: root 90
                ' with page 180 gives 180, root 90 with page 0 gives 90.
                If nRotate2 <> 0 Then
                    dstDoc.SetInfo(dstDoc.Page, "/Rotate", nRotate2)
                End If
            Next
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::AppendPages() throws an exception: '" & ex.Message & "'")
            ' Pages added before the error stay in dstDoc; the caller decides what to do with it.
            Return ERetCode.rc_FileConvertingFailed
        End Try
        Return ERetCode.rc_Ok
    End Function
    '---------------------------------------------------------------------------
    Private Overloads Function ConvertFileInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, _
                                                   ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode
        Dim retCode As ERetCode = ERetCode.rc_UndefinedError
        ' The output mask or extension comes from the save settings; Nothing means the settings
        ' type has no output format here.
        Dim sOutFileMask4MultiplyFilesByPages As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sOutFileMask4MultiplyFilesByPages) Then
            Return ERetCode.rc_UnsupportedFileType
        End If
        Dim nTotalPages As Integer = abcDoc.PageCount
        ' The list follows the range, reverse-order flag and selection mode, and holds source page
        ' numbers in output order; Nothing means the range selects no pages.
        Dim pagesList As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1)
        If IsNothing(pagesList) Then
            Return ERetCode.rc_EmptyRange
        End If
        Dim sRange As String = CCommon.ListToString(pagesList)
        ' RemapPages keeps and reorders only the listed pages, so afterwards page n of abcDoc is
        ' source page pagesList(n-1): on a 5-page file "3,1" leaves 2 pages, the first being
        ' source page 3. nTotalPages still holds the count from before the remap.
        abcDoc.RemapPages(sRange)

        ' Text is turned into curves only for XPS and PDF targets; raster and text outputs skip
        ' this step.
        Select Case dataExchange.SaveSettings.GetType
            Case GetType(ITaskProc.CXPSSaveSettings), GetType(ITaskProc.CPDFSaveSettings)
                If dataExchange.SaveSettings.bText2Curves Then 'convert text to path
                    Try
                        ' GetPageArrayAll walks every page object in the catalog, and
                        ' VectorizeText is called on each.
                        For Each pg As WebSupergoo.ABCpdf10.Objects.Page In abcDoc.ObjectSoup.Catalog.Pages.GetPageArrayAll()
                            pg.VectorizeText()
                        Next
                    Catch ex As System.Exception
                        CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
                        Return ERetCode.rc_FileConvertingFailed
                    End Try
                End If
        End Select

        Try
            Dim sOutFile As String = Nothing
            Select Case dataExchange.SaveSettings.GetType
                Case GetType(ITaskProc.CXPSSaveSettings)
                    ' GenerateFilePath decides the output path; when it returns False the entry is
                    ' still added, with length 0, and the result is rc_Ok.
                    If CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileMask4MultiplyFilesByPages, _
                                                                       0, dataExchange.SaveSettings.sOutFolder, nTotalPages, ""), m_sLogFilePath, dataExchange.mw, sOutFile) Then
                        ' The whole remapped document goes into one file.
                        abcDoc.Save(sOutFile)
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                CFileTools.GetFileLength(sOutFile), _
                                                                                Nothing, dataExchange.mw.Clone, 0, Nothing))
                    Else
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                0, _
                                                                                Nothing, _
                                                                                dataExchange.mw.Clone, 0, Nothing))
                    End If
                    retCode = ERetCode.rc_Ok
                Case GetType(ITaskProc.CPDFSaveSettings)
                    Dim cpi As CPathGeneratorInfo = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileMask4MultiplyFilesByPages, _
                                                                           0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sPdfPassword = dataExchange.SaveSettings.sDstPassword
                    ' "{*SrcPwd}" is matched without regard to case and means reuse the password
                    ' that opened the source; if the source opened without one, m_sSrcPwdValue is
                    ' Nothing and the output is saved unencrypted.
                    If String.Compare(sPdfPassword, "{*SrcPwd}", True) = 0 Then
                        sPdfPassword = m_sSrcPwdValue
                    End If

                    If CCommon.GenerateFilePath(cpi, m_sLogFilePath, dataExchange.mw, sOutFile) Then
                        ' Append (a combine file): the pages already in the file come first, then this document's.
                        ' The file was saved with the same destination password, which opens it again.
                        If dataExchange.SaveSettings.nMultipageMode = ITaskProc.EMultipageMode.Append AndAlso CFileTools.IsFileExists(sOutFile) Then
                            ' The existing output is opened with the destination password, and
                            ' this document's pages are drawn after its own.
                            Dim combineDoc As New WebSupergoo.ABCpdf10.Doc
                            combineDoc.Read(sOutFile, New WebSupergoo.ABCpdf10.XReadOptions With {.Password = sPdfPassword})
                            If AppendPages(abcDoc, combineDoc) <> ERetCode.rc_Ok Then Return ERetCode.rc_FileConvertingFailed
                            ' The source document is closed and the combined one takes its place
                            ' in the ByRef variable, so saving below writes the combined pages.
                            CloseDoc(abcDoc)
                            abcDoc = combineDoc
                        End If
                        ' PDF/A output goes through a conformity operation in SavePDFFile, which
                        ' refuses a non-empty password; in that case no output entry is added.
                        If dataExchange.SaveSettings.nPDFType = ITaskProc.PDFType.pdfa Then
                            retCode = SavePDFFile(abcDoc, sOutFile, sPdfPassword, WebSupergoo.ABCpdf10.Operations.PdfConformance.PdfA)
                        Else
                            retCode = SavePDFFile(abcDoc, sOutFile, sPdfPassword, WebSupergoo.ABCpdf10.Operations.PdfConformance.None)
                        End If

                        ' Only a successful save adds an entry, with the file's real length.
                        If retCode = ERetCode.rc_Ok Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile,
                                                                                    CFileTools.GetFileLength(sOutFile),
                                                                                    Nothing, dataExchange.mw.Clone, 0, Nothing))
                        End If
                    Else
                        ' When no output path is produced the result is still rc_Ok, and an entry
                        ' of length 0 is recorded.
                        retCode = ERetCode.rc_Ok
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                0, _
                                                                                Nothing, _
                                                                                dataExchange.mw.Clone, 0, Nothing))
                    End If

                Case GetType(ITaskProc.CTIFFSaveSettings)
                    If CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileMask4MultiplyFilesByPages, _
                                                                       0, dataExchange.SaveSettings.sOutFolder, nTotalPages, ""), m_sLogFilePath, dataExchange.mw, sOutFile) Then
                        ' All pages go to one TIFF file: page 1 is saved with SaveAppend off and
                        ' later pages with it on, so a 5-page document becomes one file of 5
                        ' frames.
                        For nPage As Integer = 1 To abcDoc.PageCount
                            abcDoc.PageNumber = nPage
                            abcDoc.Rendering.SaveAppend = nPage > 1
                            abcDoc.Rect.String = abcDoc.MediaBox.String
                            ' Horizontal and vertical resolution both take nResolution from the
                            ' save settings.
                            abcDoc.Rendering.DotsPerInchX = dataExchange.SaveSettings.nResolution
                            abcDoc.Rendering.DotsPerInchY = dataExchange.SaveSettings.nResolution
                            abcDoc.Rendering.ColorSpace = 0
                            abcDoc.Rendering.SaveAlpha = True
                            abcDoc.Rendering.BitsPerChannel = 8
                            abcDoc.Rendering.SaveCompression = WebSupergoo.ABCpdf10.XRendering.Compression.Deflate
                            abcDoc.Rendering.Save(sOutFile)
                        Next
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                CFileTools.GetFileLength(sOutFile), _
                                                                                Nothing, dataExchange.mw.Clone, 0, Nothing))
                    Else
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                0, _
                                                                                Nothing, _
                                                                                dataExchange.mw.Clone, 0, Nothing))
                    End If
                    retCode = ERetCode.rc_Ok
                Case GetType(ITaskProc.CPNGSaveSettings)
                    ' Each page gets its own PNG; the name uses pagesList(nPage - 1), the source
                    ' page number, so with range "3,1" the first file is named for page 3.
                    For nPage As Integer = 1 To abcDoc.PageCount
                        abcDoc.PageNumber = nPage
                        abcDoc.Rendering.SaveAppend = False
                        abcDoc.Rect.String = abcDoc.MediaBox.String
                        abcDoc.Rendering.DotsPerInchX = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.DotsPerInchY = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.ColorSpace = 0
                        ' PNG keeps alpha; the JPEG branch below sets SaveAlpha to False.
                        abcDoc.Rendering.SaveAlpha = True
                        abcDoc.Rendering.BitsPerChannel = 8
                        abcDoc.Rect.String = abcDoc.MediaBox.String
                        ' Every page reaches GenerateFilePath on its own, so one page can be
                        ' skipped, with a length-0 entry, while others are written.
                        If CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileMask4MultiplyFilesByPages, _
                                                                           pagesList(nPage - 1), dataExchange.SaveSettings.sOutFolder, nTotalPages, ""), m_sLogFilePath, dataExchange.mw, sOutFile) Then
                            abcDoc.Rendering.Save(sOutFile)
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                    CFileTools.GetFileLength(sOutFile), _
                                                                                    Nothing, dataExchange.mw.Clone, 0, Nothing))
                        Else
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                    0, _
                                                                                    Nothing, _
                                                                                    dataExchange.mw.Clone, 0, Nothing))
                        End If
                    Next
                    retCode = ERetCode.rc_Ok
                Case GetType(ITaskProc.CJPEGSaveSettings)
                    ' Each page is saved as its own JPEG, named by its source page number as in
                    ' the PNG branch.
                    For nPage As Integer = 1 To abcDoc.PageCount
                        abcDoc.PageNumber = nPage
                        abcDoc.Rendering.SaveAppend = False
                        abcDoc.Rect.String = abcDoc.MediaBox.String
                        abcDoc.Rendering.DotsPerInchX = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.DotsPerInchY = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.ColorSpace = 0
                        ' Alpha is turned off because JPEG output carries no transparency.
                        abcDoc.Rendering.SaveAlpha = False
                        abcDoc.Rendering.BitsPerChannel = 8
                        abcDoc.Rect.String = abcDoc.MediaBox.String
                        If CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileMask4MultiplyFilesByPages, _
                                                                           pagesList(nPage - 1), dataExchange.SaveSettings.sOutFolder, nTotalPages, ""), m_sLogFilePath, dataExchange.mw, sOutFile) Then
                            abcDoc.Rendering.Save(sOutFile)
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                    CFileTools.GetFileLength(sOutFile), _
                                                                                    Nothing, dataExchange.mw.Clone, 0, Nothing))
                        Else
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                    0, _
                                                                                    Nothing, _
                                                                                    dataExchange.mw.Clone, 0, Nothing))
                        End If
                    Next
                    retCode = ERetCode.rc_Ok

                Case GetType(ITaskProc.CTEXTSaveSettings)
                    ' Text output supports only AsIs (one file for all pages) and Split (one file
                    ' per page); any other mode returns rc_UnsupportedFeature.
                    Select Case dataExchange.SaveSettings.nMultipageMode
                        Case ITaskProc.EMultipageMode.AsIs
                            If CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileMask4MultiplyFilesByPages, _
                                                                               0, dataExchange.SaveSettings.sOutFolder, nTotalPages, ""), m_sLogFilePath, dataExchange.mw, sOutFile) Then
                                ' The file is created new, not appended, in UTF-8, and each page's
                                ' text is followed by a line break.
                                Using oStreamWriter As IO.StreamWriter = New IO.StreamWriter(sOutFile, False, System.Text.Encoding.UTF8)
                                    For nPage As Integer = 1 To abcDoc.PageCount
                                        abcDoc.PageNumber = nPage
                                        oStreamWriter.WriteLine(abcDoc.GetText(0))
                                    Next
                                End Using
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                        CFileTools.GetFileLength(sOutFile), _
                                                                                        Nothing, dataExchange.mw.Clone, 0, Nothing))
                            Else
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                        0, _
                                                                                        Nothing, _
                                                                                        dataExchange.mw.Clone, 0, Nothing))
                            End If
                            retCode = ERetCode.rc_Ok
                        Case ITaskProc.EMultipageMode.Split
                            For nPage As Integer = 1 To abcDoc.PageCount
                                abcDoc.PageNumber = nPage
                                ' In split mode each page's file is named by its source page
                                ' number from pagesList, as in the image branches.
                                If CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileMask4MultiplyFilesByPages, _
                                                                                   pagesList(nPage - 1), dataExchange.SaveSettings.sOutFolder, nTotalPages, ""), m_sLogFilePath, dataExchange.mw, sOutFile) Then
                                    Using oStreamWriter As IO.StreamWriter = New IO.StreamWriter(sOutFile, False, System.Text.Encoding.UTF8)
                                        oStreamWriter.WriteLine(abcDoc.GetText(0))
                                    End Using
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                            CFileTools.GetFileLength(sOutFile), _
                                                                                            Nothing, dataExchange.mw.Clone, 0, Nothing))
                                Else
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, _
                                                                                            0, _
                                                                                            Nothing, _
                                                                                            dataExchange.mw.Clone, 0, Nothing))
                                End If
                            Next
                            retCode = ERetCode.rc_Ok
                        Case Else
                            retCode = ERetCode.rc_UnsupportedFeature
                    End Select
                Case Else
                    retCode = ERetCode.rc_UnsupportedFileType
            End Select
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ' Outputs written and listed before the exception stay in saOutFilesList even though
            ' the result is rc_FileConvertingFailed.
            retCode = ERetCode.rc_FileConvertingFailed
        End Try
        Return retCode
    End Function
    '---------------------------------------------------------------------------
    Private Function SavePDFFile(abcDoc As WebSupergoo.ABCpdf10.Doc, sOutFileName As String, Optional sPassword As String = Nothing, Optional nConf As WebSupergoo.ABCpdf10.Operations.PdfConformance = WebSupergoo.ABCpdf10.Operations.PdfConformance.None) As ERetCode
        ' A missing document or an empty output name is rejected before anything is written.
        If IsNothing(abcDoc) Or String.IsNullOrEmpty(sOutFileName) Then
            Return ERetCode.rc_InvalidParameter
        End If
        Try
            Select Case nConf
                ' PDF/A and PDF/X output is never encrypted: a non-empty password returns
                ' rc_InvalidParameter and no file is written.
                Case WebSupergoo.ABCpdf10.Operations.PdfConformance.PdfA, WebSupergoo.ABCpdf10.Operations.PdfConformance.PdfX
                    If Not String.IsNullOrEmpty(sPassword) AndAlso sPassword.Any Then
                        CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::SavePDFFile() error: PDF/A file cannot be password protected!")
                        Return ERetCode.rc_InvalidParameter
                    End If

                    ' With "PDF.DrawAnnotations" on, annotations are stamped into page content
                    ' first so the page copy below keeps them.
                    If CBool(m_LoadingSettings.GetValue("PDF.DrawAnnotations")) Then
                        Dim retCode As ERetCode = StampAnnotations(abcDoc)
                        If retCode <> ERetCode.rc_Ok Then
                            Return retCode
                        End If
                    End If

                    ' The pages are copied into a new document and the conformity operation saves
                    ' that copy; abcDoc itself is not saved in this branch.
                    Using dstDoc As WebSupergoo.ABCpdf10.Doc = New WebSupergoo.ABCpdf10.Doc
                        Dim retCode As ERetCode = AppendPages(abcDoc, dstDoc, "all")
                        If retCode <> ERetCode.rc_Ok Then
                            Return retCode
                        End If
                        Using op As WebSupergoo.ABCpdf10.Operations.PdfConformityOperation = New WebSupergoo.ABCpdf10.Operations.PdfConformityOperation()
                            op.Conformance = nConf
                            op.Save(dstDoc, sOutFileName)
                            Return ERetCode.rc_Ok
                        End Using
                    End Using
            End Select

            ' An empty or missing password picks the first encryption setup with empty passwords;
            ' any other value becomes both the owner and the open password with AES.
            If String.IsNullOrEmpty(sPassword) OrElse Not sPassword.Any Then
                abcDoc.Encryption.Type = 0
                abcDoc.Encryption.SetCryptMethods(WebSupergoo.ABCpdf10.CryptMethodType.RC4)
                abcDoc.Encryption.OwnerPassword = ""
                abcDoc.Encryption.Password = ""
            Else
                abcDoc.Encryption.Type = 4
                abcDoc.Encryption.SetCryptMethods(WebSupergoo.ABCpdf10.CryptMethodType.AES)
                abcDoc.Encryption.OwnerPassword = sPassword
                abcDoc.Encryption.Password = sPassword
            End If
            ' Only the non-conformance path reaches this save.
            abcDoc.Save(sOutFileName)
            Return ERetCode.rc_Ok
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::SavePDFFile('" & sOutFileName & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return ERetCode.rc_FileConvertingFailed
    End Function
    '---------------------------------------------------------------------------
    Private Function IsPathInsideFolder(sPath As String, sFolder As String) As Boolean
        ' An empty folder means the current directory; GetFullPath resolves ".." segments, so
        ' "out\..\x" no longer counts as inside "out".
        Dim sBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        ' A trailing separator is added so that a folder "C:\out" does not match
        ' "C:\outside\a.pdf" by prefix.
        If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) AndAlso Not sBase.EndsWith(IO.Path.AltDirectorySeparatorChar.ToString()) Then
            sBase &= IO.Path.DirectorySeparatorChar
        End If
        Dim sFull As String = IO.Path.GetFullPath(sPath)
        ' The comparison ignores case, so paths that differ only in letter case count as inside.
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function
    '---------------------------------------------------------------------------
    Private Function ExtractEmbeddedFilesInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.Extract_DataExchange) As ERetCode
        Try
            For Each entry As KeyValuePair(Of String, WebSupergoo.ABCpdf10.Objects.FileSpecification) In abcDoc.ObjectSoup.Catalog.GetEmbeddedFiles()
                Dim fs As WebSupergoo.ABCpdf10.Objects.FileSpecification = entry.Value
                Dim ef As WebSupergoo.ABCpdf10.Objects.EmbeddedFile = fs.EmbeddedFile
                If Not IsNothing(ef) Then
                    If ef.Decompress Then
                        ' Only attachments that pass the include masks and are not caught by the
                        ' exclude masks are written out.
                        If CCommon.CheckFileByMasks(fs.Uri, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
                            Dim fileName As String = CFileTools.GetFileName(fs.Uri)
                            Dim ext As String = CFileTools.GetFileExt(fs.Uri)
                            ' An attachment name without an extension is saved with ".pdf".
                            If String.IsNullOrEmpty(ext) Then
                                ext = ".pdf"
                            End If
                            ' The output name comes from the macros wrapper, given the source path
                            ' and the attachment's file name.
                            Dim outFileName As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, fileName & ext)
                            Dim uniqueFilePath As String = CFileTools.CombinePath(dataExchange.sOutFolder, outFileName)
                            ' A name that resolves outside sOutFolder is logged and skipped, and
                            ' extraction carries on with the next attachment.
                            If Not IsPathInsideFolder(uniqueFilePath, dataExchange.sOutFolder) Then
                                CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') skips '" & fs.Uri & "': target path is outside the output folder")
                                Continue For
                            End If
                            ' CreateUnicueFileName produces the final path, so two attachments
                            ' with the same name are both written.
                            Dim sNewFilePath As String = CFileTools.CreateUnicueFileName(uniqueFilePath, False)
                            Dim data() As Byte = ef.GetData

                            System.IO.File.WriteAllBytes(sNewFilePath, data)
                            ' The recorded size is the byte count written.
                            dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sNewFilePath, data.Length, Nothing, dataExchange.mw.Clone, 0, Nothing))
                        End If
                    End If
                End If
            Next
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ' Files already written, and their list entries, remain when a later attachment fails.
            Return ERetCode.rc_FileConvertingFailed
        End Try

        Return ERetCode.rc_Ok
    End Function
    '---------------------------------------------------------------------------
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, _
                                 fpf As CCOMHelper.FileProcessingFunc _
                                 ) As ERetCode
        ' The licence is installed before any document is opened.
        SetLicense()

        '-------- init ZENLANIX callback data --------
        m_cbData = New ITaskProc.CDataCallback
        Select Case dataExchange.GetType
            Case GetType(ITaskProc.Convert_DataExchange)
                Select Case CType(dataExchange, ITaskProc.Convert_DataExchange).SaveSettings.GetType
                    ' Raster conversions get two progress grains of half the run each; every other
                    ' conversion gets one full grain.
                    Case GetType(ITaskProc.CPNGSaveSettings), GetType(ITaskProc.CTIFFSaveSettings), GetType(ITaskProc.CJPEGSaveSettings)
                        m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
                        m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
                    Case Else
                        m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 1D})
                End Select
            Case GetType(ITaskProc.Print_DataExchange)
                Dim data As ITaskProc.Print_DataExchange = DirectCast(dataExchange, ITaskProc.Print_DataExchange)
                ' A print with a page collage gets a conversion grain and a print grain, half
                ' each; a plain print gets one full grain.
                If IsPagesCollageConfigured(data.PrintSettings) Then
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.Print, .duration = 0.5D})
                Else
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.Print, .duration = 1D})
                End If
        End Select

        ' The holder wraps m_Callback and the grains, and the Using disposes it on every return
        ' path below.
        Using callbackHolder As CHelperCallbackBase.CDocumentCallbackHolder = New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)

            Dim abcDoc As WebSupergoo.ABCpdf10.Doc = Nothing
            ' OpenFile clears abcDoc and the recorded password first, then fills abcDoc on
            ' success.
            Dim retCode As ERetCode = OpenFile(dataExchange.sFile, dataExchange.saPassword, abcDoc)
            If ERetCode.rc_Ok = retCode Then
                ' Without a job ini the source path is the file itself; with one, "Query/Filepath"
                ' and "Query/OutFormat" supply the path and output extension shown in watermarks
                ' and names.
                If IsNothing(dataExchange.jobIniFile) Then
                    m_sSrcFilePath = dataExchange.sFile
                Else
                    m_sSrcFilePath = dataExchange.jobIniFile.GetString("Query", "Filepath", dataExchange.sFile, 0)
                    m_sOutFileExt = dataExchange.jobIniFile.GetString("Query", "OutFormat", "", 0)
                End If

                ' The worker runs only on a successful open; CloseDoc then disposes whatever
                ' document abcDoc holds.
                retCode = fpf(abcDoc, dataExchange)
                CloseDoc(abcDoc)
            Else
                ' A failed open marks the task so the caller may try another helper, and the open
                ' error code is returned.
                dataExchange.bCanTryAnotherHelper = True
            End If
            Return retCode

        End Using
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        ' Settings are stored before ProcessFile because ReadFile and the workers read them while
        ' the file is processed.
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        ' The worker named here is resolved to the overload taking the document and the data
        ' exchange, which unpacks the range and threshold.
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateColorPagesQuantityInternal)
    End Function
    '---------------------------------------------------------------------------
    Private Sub AddItem2Dict(dict As Dictionary(Of ITaskProc.EFileType, ITaskProc.EFileType), item As ITaskProc.EFileType)
        ' Duplicates are ignored, so a type added by several branches, such as Ods or Odt, is
        ' listed once.
        If Not dict.ContainsKey(item) Then
            dict.Add(item, item)
        End If
    End Sub
    '---------------------------------------------------------------------------
    Protected Sub QueryPageSettings(ByVal sender As Object, ByVal ev As QueryPageSettingsEventArgs)
        ' A False from the page callback cancels the print job before the page is set up.
        If Not StartPageCallback(m_Callback, m_cbData, 1) Then
            ev.Cancel = True
            Return
        End If
        ' The list position maps the next printed page to a document page number.
        m_PRN_nActualPageNum = m_PRNpagesList(m_PRN_nActualPagesListPos)
        m_PRN_abcDoc.PageNumber = m_PRN_nActualPageNum
        ' The rect is built from the page's CropBox and then applied to both Rect and CropBox.
        Dim rc As WebSupergoo.ABCpdf10.XRect = New WebSupergoo.ABCpdf10.XRect(m_PRN_abcDoc.CropBox.ToString)
        m_PRN_abcDoc.Rect.SetRect(rc) '// for incorrect CROPBOX in PDF files - cropped black stripes
        m_PRN_abcDoc.CropBox.SetRect(rc) '// for incorrect MEDIABOX in PDF files (scaled down)

        ' The page size in points feeds InitPageSettings and the print geometry.
        m_fSrcPageWidth = CCommon.PDF2Points(rc.Width)
        m_fSrcPageHeight = CCommon.PDF2Points(rc.Height)

        InitPageSettings(ev, m_PRN_nActualPageNum, m_sLogFilePath)
    End Sub
    '---------------------------------------------------------------------------
    Public Function DOCPage2GDIStream(fmt As String) As System.IO.MemoryStream
        Try
            Dim tmp() As Byte = Nothing
            ' "emf" renders vector output, with RenderTextAsText set from bVectorizeText; any
            ' other format renders PNG.
            Select Case fmt
                Case "emf"
                    m_PRN_abcDoc.SetInfo(0, "RenderTextAsText", If(m_PrintSettings.bVectorizeText, "0", "1"))
                    tmp = m_PRN_abcDoc.Rendering.GetData(".emf")
                Case Else
                    tmp = m_PRN_abcDoc.Rendering.GetData(".png")
            End Select
            ' No rendered data, or an exception, gives Nothing, and PrintPage then prints nothing
            ' for the page.
            If IsNothing(tmp) Then
                Return Nothing
            End If
            Return New IO.MemoryStream(tmp)
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::DOCPage2GDIStream() throws an exception: '" & ex.Message & "'")
        End Try
        Return Nothing
    End Function
    '---------------------------------------------------------------------------
    Protected Sub PrintPage(sender As Object, ev As PrintPageEventArgs)

        m_PRN_abcDoc.Rendering.AutoRotate = False 'need for some PDF files with media rotation
        ' Grey rendering is used only when the print is grayscale and as an image; vector output
        ' is always rendered as RGB.
        m_PRN_abcDoc.Rendering.ColorSpace = If(m_PrintSettings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale And m_PrintSettings.bPrintAsImage, WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Gray, WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb)
        m_PRN_abcDoc.Rendering.BitsPerChannel = 8
        ' Rendering uses the higher of the device's two resolutions and never less than 72: a 600
        ' by 300 dpi device renders at 600.
        m_PRN_abcDoc.Rendering.DotsPerInch = Math.Max(72, Math.Max(ev.Graphics.DpiX, ev.Graphics.DpiY))
        m_PRN_abcDoc.Rendering.DrawAnnotations = m_LoadingSettings.GetValue("PDF.DrawAnnotations")

        Dim geom As Drawing2D.Matrix = Nothing
        Dim rcMargins, rectNominal As New RectangleF
        Dim pageRotate As Integer = 0
        ' Margins, transform, nominal rect and page rotation are worked out from the page's Rotate
        ' value and the print settings.
        GetPagePrintingGeometry(m_PRN_abcDoc.GetInfoInt(m_PRN_abcDoc.Page, "Rotate"), _
                                rcMargins, _
                                geom, _
                                rectNominal, _
                                pageRotate, _
                                m_PrintSettings, _
                                Me, _
                                m_PrintersAbilities)

        '------- graphics begin ------- 
        Dim gfx As Graphics = ev.Graphics
        'save old state
        gfx.PageUnit = GraphicsUnit.Display

        ' The current transform is kept so it can be restored after the watermark, print-area
        ' frames and cut marks, which are drawn in the same transformed space as the page.
        Dim oldGeom As Drawing2D.Matrix = Nothing
        If Not IsNothing(geom) Then
            oldGeom = gfx.Transform()
            gfx.MultiplyTransform(geom)
            geom.Dispose()
            geom = Nothing
        End If
        gfx.SetClip(rcMargins) 'inside of margins - visible area !!!

        ' Printing as an image draws a PNG bitmap; otherwise the page is drawn as an EMF metafile.
        Using mems As IO.MemoryStream = DOCPage2GDIStream(If(m_PrintSettings.bPrintAsImage, "png", "emf"))
            If Not IsNothing(mems) Then
                Dim gp As Object = Nothing
                If m_PrintSettings.bPrintAsImage Then
                    gp = New CBitmapObject(mems)
                Else
                    gp = New CMetaFileObject(mems)
                End If
                If Not IsNothing(gp) Then
                    Using image As Object = gp.GetImage
                        If Not IsNothing(image) Then
                            ' The page image is stretched into rcMargins, the clipped printable
                            ' area.
                            gfx.DrawImage(image, rcMargins)
                        End If
                    End Using

                    gp.Dispose()
                    gp = Nothing
                End If
            End If
        End Using
        gfx.ResetClip()

        ' A text watermark is drawn only when its font size is above zero, with the printer's hard
        ' margins passed along.
        If m_PrintSettings.printTextWatermark.nFontSize > 0 Then
            Dim hardMargins As New ITaskProc.CPageMargins(m_fHardMarginXLeft, _
                                                            m_fHardMarginYTop, _
                                                            m_fHardMarginXRight, _
                                                            m_fHardMarginYBottom)
            DrawTextWatermark(gfx, m_PRN_nActualPageNum, m_PRN_abcDoc.PageCount(), m_sSrcFilePath, m_PrintSettings.printTextWatermark, rectNominal, m_MacrosWrapper0, hardMargins)
        End If

        ' The blue frame marks the printable area and the red one the nominal page rect.
        If m_PrintSettings.bDisplayPrintArea Then
            Using penBlue As New Pen(Color.Blue), penRed As New Pen(Color.Red)
                gfx.DrawRectangle(penBlue, rcMargins.X, rcMargins.Y, rcMargins.Width, rcMargins.Height)
                gfx.DrawRectangle(penRed, rectNominal.X, rectNominal.Y, rectNominal.Width, rectNominal.Height)
            End Using
        End If

        If m_PrintSettings.bPrintCutMarks Then
            Using penBlack As New Pen(Color.Black)
                DrawCutMarks(gfx, penBlack, rcMargins)
            End Using
        End If

        If Not IsNothing(oldGeom) Then
            gfx.Transform = oldGeom
            oldGeom.Dispose()
            oldGeom = Nothing
        End If
        '------- graphics end ------- 

        m_PRN_nProcessedPagesCounter += m_PrintSettings.nCopies
        ' The processed counter grows by the copy count per page (3 pages at 2 copies make 6); the
        ' list position moves on, and HasMorePages turns False after the last entry, so a 3-entry
        ' list prints 3 pages.
        m_PRN_nActualPagesListPos += 1
        ev.HasMorePages = (m_PRN_nActualPagesListPos < m_PRNpagesList.Count)
    End Sub
    '---------------------------------------------------------------------------
    Private Function StrToSingleLine(str As String) As String
        If String.IsNullOrEmpty(str) Then
            Return Nothing
        End If
        ' The string is cut at its first CR or LF: "A\r\nB" becomes "A"; an empty or missing
        ' string gives Nothing.
        Dim nPos As Integer = str.IndexOfAny(New Char() {Chr(13), Chr(10), Chr(&HD)})
        If nPos < 0 Then
            Return str
        End If
        Return str.Substring(0, nPos)
    End Function
    '---------------------------------------------------------------------------
    Private Function ABCDocumentToCollage(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, _
                                          dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        'http://docs.websupergoo.com/abcpdf/help/eng/index.htm?commands/impose.htm
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CABCHelper::DocumentToCollage() entry point")

        ' A grid of one cell or fewer means no collage; the document and page list stay as they
        ' are.
        If 1 >= dataExchange.PrintSettings.PagesCollage.nHorPagesOnTheSheet * _
                dataExchange.PrintSettings.PagesCollage.nVerPagesOnTheSheet Then
            Return ERetCode.rc_Ok
        End If
        Dim newDocPageWidth, newDocPageHeight, pageCellWidth, pageCellHeight, framesBound, lineSpacing As Decimal
        ' Page size, cell size, frame inset and line spacing come back in PDF points; if they
        ' cannot be worked out the print fails with rc_Error.
        If Not GetCollageGeometryInPDFPoints(dataExchange.PrintSettings, newDocPageWidth, newDocPageHeight, pageCellWidth, pageCellHeight, framesBound, lineSpacing) Then
            Return ERetCode.rc_Error
        End If
        Dim nCurPageNoInTheList As Integer = 0
        Dim nPrintingListLength As Integer = m_PRNpagesList.Count()
        ' The grain is sized to the number of listed pages, and a False from the callback aborts
        ' the print.
        If Not StartGrainCallback(m_Callback, m_cbData, nPrintingListLength) Then
            Return ERetCode.rc_UserAbort
        End If
        Dim clrWatermark As Color = dataExchange.PrintSettings.PagesCollage.printTextWatermark.sbFontBrush.Color
        Dim clrFrameRect As Color = dataExchange.PrintSettings.PagesCollage.sbFrameRectBrush.Color
        Dim font As Font = GetPNFont(dataExchange.PrintSettings.PagesCollage.printTextWatermark)

        Dim newDocPageNumber As Integer = 1

        Dim resultDoc As WebSupergoo.ABCpdf10.Doc = New WebSupergoo.ABCpdf10.Doc()

        '------- graphics begin ------- 
        resultDoc.MediaBox.String = "0, 0, " + _
                                    Decimal.ToInt32(newDocPageWidth).ToString() + ", " + _
                                    Decimal.ToInt32(newDocPageHeight).ToString()
        ' Rect starts as the full sheet and Magnify scales it to one cell of the grid.
        resultDoc.Rect.String = resultDoc.MediaBox.String
        resultDoc.Rect.Magnify(1 / dataExchange.PrintSettings.PagesCollage.nHorPagesOnTheSheet, 1 / dataExchange.PrintSettings.PagesCollage.nVerPagesOnTheSheet)

        If Not IsNothing(font) Then
            resultDoc.Font = resultDoc.AddFont(font.Name)
            resultDoc.FontSize = font.Size
        End If

        ' Cells fill row by row from the top left, and the loop ends right after the last listed
        ' page, so 5 pages on a 2 by 2 grid give 2 sheets, the second with one filled cell.
        While True
            resultDoc.Page = resultDoc.AddPage()
            For y As Integer = 0 To dataExchange.PrintSettings.PagesCollage.nVerPagesOnTheSheet - 1
                For x As Integer = 0 To dataExchange.PrintSettings.PagesCollage.nHorPagesOnTheSheet - 1
                    If Not StartPageCallback(m_Callback, m_cbData, newDocPageNumber) Then
                        resultDoc.Dispose()
                        Return ERetCode.rc_UserAbort
                    End If

                    ' Pages are taken in print-list order, so range and reverse order carry into
                    ' the collage.
                    abcDoc.PageNumber = m_PRNpagesList(nCurPageNoInTheList)

                    Dim fSrcWidth, fSrcHeight As Decimal
                    fSrcWidth = abcDoc.MediaBox.Width
                    fSrcHeight = abcDoc.MediaBox.Height

                    Dim fTransfRatio As Decimal
                    ' The page is scaled to fit its cell keeping its shape: a 595 by 842 page in a
                    ' 297 by 420 cell uses min(0.499, 0.4988) = 0.4988, giving about 296.8 by 420.
                    fTransfRatio = Math.Min(pageCellWidth / fSrcWidth, pageCellHeight / fSrcHeight)

                    Dim dstImgWidth, dstImgHeight, fDeltaX, fDeltaY As Decimal
                    dstImgWidth = fSrcWidth * fTransfRatio
                    dstImgHeight = fSrcHeight * fTransfRatio

                    ' The leftover space is split evenly so the page sits centred; in the example
                    ' above that is about 0.1 points on each side and none above or below.
                    fDeltaX = (pageCellWidth - dstImgWidth) / 2
                    fDeltaY = (pageCellHeight - dstImgHeight) / 2

                    ' PDF y grows upward, so row 0 sits at the top: its bottom edge is the sheet
                    ' height minus one cell height, plus the vertical centring offset.
                    resultDoc.Rect.Position(x * pageCellWidth + fDeltaX, _
                                    newDocPageHeight - ((y + 1) * pageCellHeight - fDeltaY))
                    resultDoc.Rect.Resize(dstImgWidth, dstImgHeight)
                    ' Inset shrinks the rect by framesBound horizontally and lineSpacing
                    ' vertically before the page is drawn.
                    resultDoc.Rect.Inset(framesBound, lineSpacing)

                    resultDoc.AddImageDoc(abcDoc, abcDoc.PageNumber, Nothing)

                    If dataExchange.PrintSettings.PagesCollage.bDrawFrameRect Then
                        ' The frame colour is set as "R,G,B" from the configured brush, ignoring
                        ' its alpha.
                        resultDoc.Color.String = clrFrameRect.R.ToString() + "," + _
                                                 clrFrameRect.G.ToString() + "," + _
                                                 clrFrameRect.B.ToString()
                        resultDoc.FrameRect()
                    End If

                    If Not IsNothing(font) Then
                        ' The path info carries the source path, output extension, page number and
                        ' page count so the watermark template can use them.
                        Dim genInfo As CPathGeneratorInfo = New CPathGeneratorInfo( _
                            -1, _
                            m_sSrcFilePath, _
                            m_sOutFileExt, _
                            abcDoc.PageNumber, _
                            "", _
                            abcDoc.PageCount, _
                            "")

                        Dim printingString As String = CCommon.RenderWatermarkString( _
                                                        dataExchange.PrintSettings.PagesCollage.printTextWatermark.sTemplate, _
                                                        genInfo, _
                                                        Nothing, _
                                                        dataExchange.mw)
                        ' Only the first line of the rendered watermark is printed in the cell.
                        printingString = StrToSingleLine(printingString)

                        If Not String.IsNullOrEmpty(printingString) Then
                            Dim textWidth, textHeight As Decimal
                            textWidth = resultDoc.MeasureText(printingString)
                            ' The text height is the font size plus one point.
                            textHeight = resultDoc.FontSize + 1

                            ' The watermark's horizontal place is taken inside the cell rect; an
                            ' alignment not listed here keeps the previous position.
                            Select Case dataExchange.PrintSettings.PagesCollage.printTextWatermark.nHorPosition
                                Case ITaskProc.EHAlign.Left
                                    resultDoc.Pos.X = resultDoc.Rect.Left
                                Case ITaskProc.EHAlign.Center
                                    resultDoc.Pos.X = resultDoc.Rect.Left + (resultDoc.Rect.Width - textWidth) / 2
                                Case ITaskProc.EHAlign.Right
                                    resultDoc.Pos.X = resultDoc.Rect.Left + (resultDoc.Rect.Width - textWidth)
                            End Select

                            ' Vertical placement counts down from the cell's top because PDF y
                            ' grows upward.
                            Select Case dataExchange.PrintSettings.PagesCollage.printTextWatermark.nVertPosition
                                Case ITaskProc.EVAlign.Top
                                    resultDoc.Pos.Y = resultDoc.Rect.Top
                                Case ITaskProc.EVAlign.Center
                                    resultDoc.Pos.Y = resultDoc.Rect.Top - (resultDoc.Rect.Height - textHeight) / 2
                                Case ITaskProc.EVAlign.Bottom
                                    resultDoc.Pos.Y = resultDoc.Rect.Top - (resultDoc.Rect.Height - textHeight)
                            End Select
                            resultDoc.Color.String = clrWatermark.R.ToString() + "," + _
                                                     clrWatermark.G.ToString() + "," + _
                                                     clrWatermark.B.ToString()
                            resultDoc.AddText(printingString)
                        End If
                    End If

                    nCurPageNoInTheList += 1
                    If nCurPageNoInTheList >= nPrintingListLength Then
                        Exit While
                    End If
                Next
            Next
        End While

        '------- graphics end ------- 

        abcDoc.Dispose()
        ' The collage replaces the source in the ByRef variable, so later printing uses the
        ' collage pages.
        abcDoc = resultDoc
        ' The print list is rebuilt as every collage page in order, since source page numbers no
        ' longer apply: 5 source pages on a 2 by 2 grid give the list 1, 2.
        m_PRNpagesList = CCommon.GetPagesListFromRanges(abcDoc.PageCount, "all", False, ITaskProc.EPageRangeSelection.All, 1)

        Return ERetCode.rc_Ok
    End Function
    '---------------------------------------------------------------------------
    Private Function PrintFileInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CABCHelper::PrintFileInternal() entry point")

        ' This code stays the result unless at least one page is counted as printed.
        Dim retCode As ERetCode = ERetCode.rc_UndefinedAction
        Try
            ' The print list is built before the collage, which reads it to pick source pages.
            m_PRNpagesList = CCommon.GetPagesListFromRanges(abcDoc.PageCount, dataExchange.PrintSettings.sPageRange, dataExchange.PrintSettings.nReverseOrder, dataExchange.PrintSettings.nPageRangeSelection, 1)
            If IsNothing(m_PRNpagesList) Then
                Return ERetCode.rc_EmptyRange
            End If
            ' PrintPage and DOCPage2GDIStream read the print settings from this field.
            m_PrintSettings = dataExchange.PrintSettings

            ' The collage step may replace abcDoc and m_PRNpagesList, so the fields below are set
            ' from the result.
            Dim collageRetCode As ERetCode = ABCDocumentToCollage(abcDoc, dataExchange)
            If collageRetCode <> ERetCode.rc_Ok Then
                Return collageRetCode
            End If
            m_PRN_nActualPagesListPos = 0
            m_PRN_nProcessedPagesCounter = 0
            dataExchange.nPrintedPages = 0
            ' The printer name is stored in the document under "EmfDeviceName" before any page is
            ' rendered.
            abcDoc.SetInfo(0, "EmfDeviceName", dataExchange.PrintSettings.sPrinterName)
            m_PRN_abcDoc = abcDoc
            m_PRN_nTotalPageNum = m_PRN_abcDoc.PageCount
            ' Tray IDs are prepared for the full page count of the document being printed.
            FillCustomTrayIDForPages(m_PRN_nTotalPageNum)

            If Not StartGrainCallback(m_Callback, m_cbData, m_PRNpagesList.Count) Then
                Return ERetCode.rc_UserAbort
            End If
            ' The two handlers are passed to m_PrintersAbilities.Print with the settings; they
            ' read and advance the m_PRN fields set above.
            Dim qpsep As New QueryPageSettingsEventHandler(AddressOf QueryPageSettings)
            Dim psep As New PrintPageEventHandler(AddressOf PrintPage)
            m_PrintersAbilities.Print(dataExchange.PrintSettings, CFileTools.GetFileNameExt(m_sSrcFilePath), qpsep, psep, m_sLogFilePath)
            ' Success is judged by the page counter the handlers advanced; if none were counted,
            ' rc_UndefinedAction is returned.
            If m_PRN_nProcessedPagesCounter > 0 Then
                dataExchange.nPrintedPages = m_PRN_nProcessedPagesCounter
                retCode = ERetCode.rc_Ok
            End If
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper::PrintFileInternal() throws an exception: '" & ex.Message & "'")
            retCode = ERetCode.rc_FileConvertingFailed
        End Try
        Return retCode
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        ' The macros wrapper is kept in a field alongside the settings before the file is
        ' processed.
        m_MacrosWrapper0 = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        m_MacrosWrapper0 = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        m_MacrosWrapper0 = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        m_LoadingSettings = ls
        m_MacrosWrapper0 = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo) As ERetCode
        ' Only these six procedures report capabilities; any other returns rc_UnsupportedFeature.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile, _
                 ITaskProc.EProcID.Print, _
                 ITaskProc.EProcID.GetTotalPageCount, _
                 ITaskProc.EProcID.GetColorPageCount, _
                 ITaskProc.EProcID.GetEmbeddedFilesList, _
                 ITaskProc.EProcID.ExtractEmbeddedFiles

                Dim dictFilesCanBeProcessed As Dictionary(Of ITaskProc.EFileType, ITaskProc.EFileType) = New Dictionary(Of ITaskProc.EFileType, ITaskProc.EFileType)
                Dim filesList As List(Of KeyValuePair(Of ITaskProc.EFileType, ITaskProc.EFileType))
                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Pdf)
                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Xps)
                ' Both If True blocks always run, so image types and web pages are always listed.
                If True Then 'PDF2Image-Engine
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Png)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Gif)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Tiff)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Bmp)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Jpeg)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Wmf)
                End If
                If True Then '"Whole-Page-Capture"-Engine
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Html)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Mht)
                End If
                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Psd)
                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Ps)
                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Swf)

                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Text)

                ' With app checking on, office types are added only for apps whose status is
                ' CanUsed and, except for the office-suite entry, whose version is above 12.0, or
                ' equals 12.0 with service pack 2 or later: version 12.0 with pack 1 is refused,
                ' 14.0 with any pack is accepted.
                If dataExchange.checkInstalledApps Then
                    Dim wordAppInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Word)
                    Dim excelAppInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Excel)
                    Dim powerpointAppInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.PowerPoint)
                    Dim libreAppInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.OpenOffice)
                    Dim minOfficeVersion As Version = New Version(12, 0)
                    Dim minOfficeServicePack As Integer = 2
                    If Not IsNothing(wordAppInfo) Then
                        If Utils.AppStatus.CanUsed = wordAppInfo.status Then
                            If minOfficeVersion < wordAppInfo.version Or (minOfficeVersion = wordAppInfo.version AndAlso minOfficeServicePack <= wordAppInfo.servicePack) Then
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Doc)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.DocX)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Rtf)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Wpd)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odt)
                            End If
                        End If
                    End If
                    If Not IsNothing(excelAppInfo) Then
                        If Utils.AppStatus.CanUsed = excelAppInfo.status Then
                            If minOfficeVersion < excelAppInfo.version Or (minOfficeVersion = excelAppInfo.version AndAlso minOfficeServicePack <= excelAppInfo.servicePack) Then
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Xls)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.XlsX)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Csv)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Ods)
                            End If
                        End If
                    End If
                    If Not IsNothing(powerpointAppInfo) Then
                        If Utils.AppStatus.CanUsed = powerpointAppInfo.status Then
                            If minOfficeVersion < powerpointAppInfo.version Or (minOfficeVersion = powerpointAppInfo.version AndAlso minOfficeServicePack <= powerpointAppInfo.servicePack) Then
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Ppt)
                                AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.PptX)
                            End If
                        End If
                    End If
                    ' The office-suite entry has no version test; a usable status alone adds its
                    ' document, presentation and spreadsheet types.
                    If Not IsNothing(libreAppInfo) Then
                        If Utils.AppStatus.CanUsed = libreAppInfo.status Then
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odf)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odg)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odp)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Ods)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odt)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Doc)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.DocX)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Rtf)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Ppt)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.PptX)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Xls)
                            AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.XlsX)
                        End If
                    End If
                Else
                    ' Without app checking the office types are listed without looking at
                    ' installed apps.
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Doc)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.DocX)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Rtf)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Wpd)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Xls)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.XlsX)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Csv)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Ppt)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.PptX)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odf)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odg)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odp)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Ods)
                    AddItem2Dict(dictFilesCanBeProcessed, ITaskProc.EFileType.Odt)
                End If

                ' The dictionary's values become the source type list, each type once.
                filesList = dictFilesCanBeProcessed.ToList
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)
                For Each f As KeyValuePair(Of ITaskProc.EFileType, ITaskProc.EFileType) In filesList
                    dataExchange.srcFilesList.Add(f.Value)
                Next

                ' Output types are the same six whatever source types were found.
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From
                                            {ITaskProc.EFileType.Pdf,
                                             ITaskProc.EFileType.Xps,
                                             ITaskProc.EFileType.Tiff,
                                             ITaskProc.EFileType.Png,
                                             ITaskProc.EFileType.Jpeg,
                                             ITaskProc.EFileType.Text}
                Return ERetCode.rc_Ok

            Case Else
                Return ERetCode.rc_UnsupportedFeature
        End Select
    End Function
    '---------------------------------------------------------------------------
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As ERetCode
        ' Combining files always returns rc_UnsupportedFeature.
        Return ERetCode.rc_UnsupportedFeature
    End Function
    '---------------------------------------------------------------------------
End Class
