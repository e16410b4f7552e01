Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32
Imports Patagames.Pdf

Friend Class CCommon

    ''' <summary>
    ''' Determines is a current environment 32-bit or 64-bit.
    ''' </summary>
    Public Shared Function Is32BitEnvironment() As Boolean
        Dim nPointerSize As Integer = IntPtr.Size
        ' IntPtr.Size reflects the process, not the OS, so a 32-bit process on 64-bit Windows
        ' returns True.
        Return nPointerSize = 4
    End Function

    ' compute total quantity of document pages using nTotalPages as doc pages quantity and sPageRange as page's ranges string
    Public Shared Function CalculateTotalPagesQuantity(ByVal nTotalPages As Integer, ByVal sPageRange As String, Optional ByVal nFirstDocPageNo As Integer = 1) As Integer
        Dim nPagesQuantity As Integer = 0
        Dim r_page As CRange
        Dim R As CRange
        Dim rc As New CRangesCollection
        Dim c_src As CRange = If(nFirstDocPageNo = 0, New CRange(0, nTotalPages - 1), New CRange(1, nTotalPages))
        ' An empty range means every page, the same as "all".
        If String.IsNullOrEmpty(sPageRange) Then
            sPageRange = "all"
        End If
        ' parse sPageRange to range collection 
        rc.Add(GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo))
        ' compute total pages
        For i As Integer = 0 To rc.GetItemsQuantity - 1
            r_page = rc.GeItem(i)
            If r_page.m_nFirst = 0 And r_page.m_nLast = -1 Then
                ' range = ALL - qty all pages
                nPagesQuantity += nTotalPages
            Else
                ' finds intersection of document's pages and pages in sPageRange
                R = r_page.IntersectionWith(c_src)
                If Not IsNothing(R) Then
                    ' positive intersect has been detected
                    ' add intersect page's quantity
                    nPagesQuantity += R.Length
                End If
            End If
        Next
        Return (nPagesQuantity)
    End Function    ' CalculateTotalPagesQuantity()

    ' Returns paper sheets quantity. 
    ' If nDuplexMode = 0 => sheets = doc pages quantity. 
    ' If nDuplexMode < 0 => utilizes printer's ability to determine duplex mode enabled for specified printer
    ' If pa is nothing or there is no duplex mode available(enabled) for specified printer, functions returns sheets = -1
    Public Shared Function GetPaperSheetsQuantity(ByVal nPages As Integer, ByVal nDuplexMode As ITaskProc.EDuplexMode, ByVal sPrinterName As String, ByVal pa As CPrintersAbilities) As Integer
        Dim nSheets As Integer
        Dim nDuplex As Drawing.Printing.Duplex
        ' -1 is returned only when pa or the printer name is missing. A printer without duplex
        ' still yields a sheet count.
        If IsNothing(pa) Or String.IsNullOrEmpty(sPrinterName) Then
            nSheets = -1    ' define printer's abilities failed
        Else
            nDuplex = pa.GetDuplex(sPrinterName, nDuplexMode)
            ' Any non-simplex result counts two pages per sheet, rounded up: 5 pages need 3 sheets
            ' and 4 pages need 2.
            If nDuplex = Drawing.Printing.Duplex.Simplex Then
                ' pages = sheets
                nSheets = nPages
            Else
                ' 3 => 2 sheets ; 4 => 2 sheets
                ' sides(sheets) = pages div 2 + pages mod 2
                nSheets = (nPages \ 2) + (nPages Mod 2)
            End If
        End If
        Return (nSheets)
    End Function    ' GetPaperSheetsQuantity()

    ''' <summary>
    ''' Builds the range list from specified range with adoption for nTotalPages.
    ''' Beside, prune range with upper level. 
    ''' </summary>
    Public Shared Function GetPagesListFromRanges(ByVal nTotalPages As Integer, _
                                                  ByVal sPageRange As String, _
                                                  ByVal bReverseOrder As Boolean, _
                                                  ByVal nPageRangeSelection As ITaskProc.EPageRangeSelection, _
                                                  ByVal nFirstDocPageNo As Integer) As List(Of Integer)
        Dim lstPages As List(Of Integer)
        Dim c_src As CRange
        Dim c_srcDoc As CRange
        Dim c_inter As CRange
        Dim rc As CRangesCollection
        Dim nItems As Integer
        ' Null means no selection, while an empty string means all pages.
        If IsNothing(sPageRange) Then
            Return (Nothing)
        End If
        If sPageRange.Length = 0 Then
            sPageRange = "all"  ' to avoid error in line below => all -> 0-pagesqty
        End If
        rc = New CRangesCollection
        ' convert page range to collection
        rc.Add(GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo))
        nItems = rc.GetItemsQuantity()
        If nItems < 1 Then
            Return (Nothing)
        End If
        lstPages = New List(Of Integer)
        ' build list
        c_src = If(nFirstDocPageNo = 0, New CRange(0, nTotalPages - 1), New CRange(1, nTotalPages))
        For i As Integer = 0 To nItems - 1
            ' A copy is taken so the -1 fixups below do not change the item held in the
            ' collection.
            c_srcDoc = New CRange(rc.GeItem(i))
            ' convert undefined last page to total page '
            If -1 = c_srcDoc.m_nFirst Then
                c_srcDoc.m_nFirst = nTotalPages
            End If
            If -1 = c_srcDoc.m_nLast Then
                c_srcDoc.m_nLast = nTotalPages
            End If
            c_inter = c_srcDoc.IntersectionWith(c_src)
            If Not IsNothing(c_inter) Then
                For nDocPageNo As Integer = c_inter.m_nFirst To c_inter.m_nLast
                    Select Case nPageRangeSelection
                        Case ITaskProc.EPageRangeSelection.Even
                            ' DivRemainder returns -1 or 1 for odd numbers, so only the zero test
                            ' is reliable here.
                            If DivRemainder(nDocPageNo, 2) = 0 Then
                                ' page № is even, add its to list
                                lstPages.Add(nDocPageNo)
                            End If
                        Case ITaskProc.EPageRangeSelection.Odd
                            If Not DivRemainder(nDocPageNo, 2) = 0 Then
                                ' page № is odd, add its to list
                                lstPages.Add(nDocPageNo)
                            End If
                        Case Else
                            ' add page to list
                            lstPages.Add(nDocPageNo)
                    End Select
                Next    ' next page
            End If  ' if intersection is not empty
        Next    ' next range
        ' Nothing is also returned when the filter leaves no pages, for example Even over the
        ' range "1".
        If lstPages.Count < 1 Then
            Return (Nothing)
        End If
        ' set page's order
        If Not bReverseOrder Then
            ' straight order
            Return (lstPages)
        End If
        ' The list is reversed in place and returned, so no separate copy exists.
        lstPages.Reverse()
        Return (lstPages)
    End Function    ' GetPagesListFromRanges()

    Public Shared Function ListToString(ByVal pagesList As List(Of Integer)) As String
        Dim ss As String = ""
        Dim comma As String = ","
        For Each element As Integer In pagesList
            ss &= element.ToString & comma
        Next
        ' Separators are only added between items, and an empty list gives "". For example,
        ' {1,2,3} gives "1,2,3".
        Return ss.TrimEnd(",")
    End Function    ' ListToString

    Public Shared Function AddRangeToList(ByVal r As CRange, _
                                          ByRef lstPages As List(Of Integer)) As ERetCode
        If IsNothing(r) Then
            Return (ERetCode.rc_EmptyRange)
        End If
        If IsNothing(lstPages) Then
            Return (ERetCode.rc_EmptyList)
        End If
        ' Both ends are included, and a range with m_nFirst greater than m_nLast adds nothing.
        For i As Integer = r.m_nFirst To r.m_nLast
            lstPages.Add(i)
        Next
        Return (ERetCode.rc_Ok)
    End Function    ' addRangeToList


    ' Converting plain text into HTML code
    Public Shared Function HtmlEncode(ByVal s As String) As String
        Dim nColumn As Integer

        If IsNothing(s) Then
            Return (Nothing)
        End If
        ' The capacity is only a starting size. The StringBuilder grows if the entities make the
        ' output longer.
        Dim sb As New StringBuilder(Convert.ToInt32(s.Length * 1.2 + 4))

        ' start of html-page
        sb.Append("<html><head><meta charset=""UTF-8""></head><body><pre>")

        nColumn = 0
        ' convert string itself
        For Each c As Char In s
            Select Case c
                Case "<"
                    sb.Append("&lt;")
                Case ">"
                    sb.Append("&gt;")
                Case """"
                    sb.Append("&quot;")
                Case "'"
                    sb.Append("&#39;")
                Case "&"
                    sb.Append("&amp;")
                Case " "
                    ' Past column 85, a space is replaced by a lone CR rather than written out.
                    ' The column counts source characters, not the length of the encoded output.
                    If nColumn > 85 Then
                        ' line treshhold is 85 chars
                        ' to cut
                        sb.Append(Convert.ToChar(13))
                        nColumn = 0
                    Else
                        sb.Append(" ")
                    End If
                Case Else
                    ' Codes 160..255 become decimal references, so a character with code 233
                    ' becomes "&#233;". Characters above 255 are copied as they are.
                    If c >= Convert.ToChar(160) And c < Convert.ToChar(256) Then
                        ' convert symbols with code > 160 to html dec character code
                        sb.Append("&#")
                        sb.Append(Convert.ToInt16(c).ToString(CultureInfo.InvariantCulture))
                        sb.Append(";")
                    Else
                        sb.Append(c)
                    End If
            End Select

            If (c <> Convert.ToChar(13)) And (c <> Convert.ToChar(10)) Then
                nColumn += 1
            Else
                nColumn = 0
            End If
        Next    ' symbol for enum

        ' end of page
        sb.Append("</pre></body></html>")
        Return (sb.ToString)
    End Function    ' HtmlEncode()

    ''' <summary>
    ''' Splits sMask by ';' char and delete duplicates
    ''' </summary>
    ''' <param name="sMask"></param>
    ''' <returns></returns>
    Public Shared Function SplitMask(sMask As String) As List(Of String)
        Dim l As New List(Of String)
        Dim saMasks() As String
        Dim s As String
        Dim d As DictionaryEntry
        Dim e As Hashtable
        Dim Ex As Exception

        If IsNothing(sMask) Then
            Return (l)
        End If
        saMasks = sMask.Split(New Char() {";"c})
        e = New Hashtable
        For Each s In saMasks   ' cycle by masks
            s = s.Trim(New Char() {" "c})
            Try
                ' Hashtable.Add throws on a key that already exists, which drops later duplicates.
                ' The comparison is case-sensitive, so "*.PDF" and "*.pdf" are both kept. An empty
                ' segment from ";;" or a trailing ';' is kept once as "".
                e.Add(s, s)
            Catch Ex
                ' it is duplicate? - ignore it
            End Try
        Next
        ' Hashtable enumeration order is not input order, so the returned masks may come out in
        ' any order.
        For Each d In e
            l.Add(CStr(d.Value))
        Next
        Return (l)
    End Function    ' SplitMask()

    ''' <summary>
    ''' Compares name file sFile and masks sets
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="saIncludeMasks"></param>
    ''' <param name="saExcludeMasks"></param>
    ''' <returns></returns>
    Public Shared Function CheckFileByMasks(ByVal sFile As String, _
                                            saIncludeMasks As HashSet(Of String), _
                                            saExcludeMasks As HashSet(Of String)) As Boolean
        Dim saMasks As HashSet(Of String)
        Dim s As String
        Dim se As String
        Dim sk As HashSet(Of String)
        If String.IsNullOrEmpty(sFile) Then
            Return (False)
        End If

        ' check - is a file path has any include masks?
        If IsNothing(saIncludeMasks) Then
            ' no mask - select ANY file
            Return (True)
        End If
        ' A null include set accepts every file, but an empty set rejects every file because the
        ' loop below never runs.
        saMasks = saIncludeMasks
        ' there are some mask(-s)
        ' cycle by include mask set
        For Each s In saMasks
            ' apply mask to file name
            If Utils.Func.IsMatchFilenameWithWildCards(sFile, s, False) Then
                ' positive 
                ' - check exclude set
                If IsNothing(saExcludeMasks) Then
                    Return (True)
                End If
                ' Exclude masks are checked only after some include mask has matched.
                sk = saExcludeMasks
                For Each se In sk
                    ' apply EXCLUDE mask to file name
                    If Utils.Func.IsMatchFilenameWithWildCards(sFile, se, False) Then
                        ' negative for exclude(filename matches with exclude mask)
                        Return (False)
                    End If
                Next    ' cycle by exclude masks
                Return (True)
            End If  ' condition is true
        Next    ' cycle by include mask
        Return (False)
    End Function    ' CheckFileByMasks

    Public Shared Function RenderWatermarkString(ByVal sTemplate As String,
                                             ByVal pgi As CPathGeneratorInfo,
                                             ByVal sLogFilePath As String,
                                             ByVal mw As Utils.MacrosWrapper) As String
        ' returns rendered watermark string
        Return RenderMacroString(sTemplate, pgi, sLogFilePath, mw)

    End Function    ' RenderWatermarkString

    Public Shared Function RenderOutputFilename(ByVal pgi As CPathGeneratorInfo,
                                                ByVal sLogFilePath As String,
                                                ByVal mw As Utils.MacrosWrapper) As String

        Dim s1 As String = RenderMacroString(mw.outFileNameTemplate, pgi, sLogFilePath, mw)
        Dim sFileName As String = CFileTools.GetFileName(s1)
        Dim sFileExt As String = CFileTools.GetFileExt(s1)
        ' An empty rendered name falls back to "noname" and keeps the rendered extension.
        If String.IsNullOrEmpty(sFileName) Then
            sFileName = "noname"
        End If
        Dim sOut As String = CFileTools.CombinePath(pgi.m_sOutFolderPath, sFileName & sFileExt)
        If IsNothing(sOut) Then
            Return (Nothing)
        End If

        ' A '*' left anywhere in the combined path, including in the output folder, is logged and
        ' raised.
        If sOut.Contains("*") Then
            CLogging.ErrorMsgToLog(sLogFilePath, String.Format("Error expand outFilename macros '{0}'", sOut))
            Throw New Exception("Error expand OutFilename macros")
        End If
        Return (sOut)

    End Function    ' RenderOutputFilename

    Public Shared Function RenderMacroString(ByVal sTemplate As String,
                                             ByVal pgi As CPathGeneratorInfo,
                                             ByVal sLogFilePath As String,
                                             ByVal mw As Utils.MacrosWrapper) As String

        ' define dst file extension
        mw.dstFileExt = pgi.m_sDstFileExt
        ' define worksheet
        If Not String.IsNullOrEmpty(pgi.m_sWorksheetName) Then
            ' The fields on mw are set in place and persist. The worksheet name and page fields
            ' keep earlier values when pgi lacks them, because they are only assigned when
            ' present.
            mw.worksheetName = pgi.m_sWorksheetName
        End If

        If pgi.m_nSrcPagesQty >= 1 Then
            mw.srcFilePages = pgi.m_nSrcPagesQty
            mw.srcFilePage = pgi.m_nSrcPageNumber
        End If

        ' returns rendered string
        Return mw.Expand(sTemplate, Nothing)

    End Function    ' RenderMacroString

    Public Shared Function CheckExistingFile(ByRef sFilePath As String, _
                                             ByVal nOverwriteExistingFile As ITaskProc.ExistingFileActions) As Boolean
        ' Values not listed here fall through and return True, which is the same as overwrite.
        Select Case nOverwriteExistingFile

            Case ITaskProc.ExistingFileActions.CreateNewFile
                ' action 2 - create new file w/ unique name
                sFilePath = CFileTools.CreateUnicueFileName(sFilePath, False)
                Return (True)
            Case ITaskProc.ExistingFileActions.Overwrite
                ' overwriting existing file
                Return (True)
            Case ITaskProc.ExistingFileActions.Skip
                ' in this case we are needed to check is file exists
                If CFileTools.IsFileExists(sFilePath) Then
                    ' file exists - skip saving
                    Return (False)
                End If
        End Select

        ' OK
        Return True

    End Function    ' CheckExistingFile()

    Public Shared Function GenerateFilePath(ByVal pgi As CPathGeneratorInfo,
                                            ByVal sLogFilePath As String,
                                            ByVal mw As Utils.MacrosWrapper,
                                            ByRef sFilePath As String) As Boolean

        ' Generate output file path
        sFilePath = RenderOutputFilename(pgi, sLogFilePath, mw)

        Return CheckExistingFile(sFilePath, pgi.m_nOverwriteExistingFile)

    End Function    ' GenerateFilePath()


    Public Shared Function GenerateFilePath(ByVal sTemplate As String,
                                            ByVal pgi As CPathGeneratorInfo,
                                            ByVal sLogFilePath As String,
                                            ByVal mw As Utils.MacrosWrapper,
                                            ByRef sFilePath As String) As Boolean

        ' Generate output file path
        Dim s1 As String = RenderMacroString(sTemplate, pgi, sLogFilePath, mw)

        ' In this case out = outfolderpath + macros of output file name
        sFilePath = CFileTools.CombinePath(pgi.m_sOutFolderPath, CFileTools.GetFileNameExt(s1))

        ' This overload has neither the "noname" fallback nor the '*' check of
        ' RenderOutputFilename.
        Return CheckExistingFile(sFilePath, pgi.m_nOverwriteExistingFile)

    End Function    ' GenerateFilePath()

    ''' <summary>
    ''' Converts PDF points(1/72 inch) to 1/100 inch points
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    Public Shared Function PDF2Points(ByVal src As Decimal) As Decimal
        ' 72 PDF points make one inch, which is 100 of these units, so 36 becomes 50. The
        ' arithmetic runs in Double before it is converted back.
        Return CType(src * 100.0 / 72, Decimal)
    End Function    ' PDF2Points()
    ''' <summary>
    ''' Converts points in 1/100 inch to PDF points(1/72)
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    Public Shared Function Points2PDF(ByVal src As Decimal) As Decimal
        Return CType((72.0 * src) / 100, Decimal)
    End Function    ' Points2PDF()

    ''' <summary>
    ''' Converts pixels in 1/dpi INCHES to pdf points
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    Public Shared Function Pixels2PDF(ByVal src As Decimal, ByVal dpi As Decimal) As Decimal
        If dpi <= 0 Then
            ' Nothing becomes 0 for Decimal, so a non-positive dpi returns 0.
            Return (Nothing)
        End If
        Return CType((72.0 * src) / dpi, Decimal)
    End Function    ' Pixels2PDF()
    ''' <summary>
    ''' Converts pdf points to pixels with resolution DPI
    ''' </summary>
    ''' <param name="src"></param>
    ''' <param name="dpi"></param>
    ''' <returns></returns>
    Public Shared Function PDF2Pixels(ByVal src As Decimal, ByVal dpi As Decimal) As Decimal
        Return CType((src * dpi) / 72.0, Decimal)
    End Function    ' PDF2Pixels()

    ''' <summary>
    ''' Converts MILLIMETER to INCH
    ''' </summary>
    ''' <param name="mm"></param>
    ''' <returns></returns>
    Public Shared Function MM2Inch(ByVal mm As Decimal) As Decimal
        Return CType((mm / 25.4), Decimal)
    End Function    ' MM2Inch()

    ''' <summary>
    ''' Converts mm to pixels
    ''' </summary>
    ''' <param name="src"></param>
    ''' <param name="dpi"></param>
    ''' <returns></returns>
    Public Shared Function MM2Pixels(ByVal src As Decimal, ByVal dpi As Decimal) As Decimal
        Return (Points2Pixels(MM2Points(src), dpi))
    End Function    ' MM2Pixels()

    ''' <summary>
    ''' Converts inches to pixels
    ''' </summary>
    ''' <param name="src"></param>
    ''' <param name="dpi"></param>
    ''' <returns></returns>
    Public Shared Function Inches2Pixels(ByVal src As Decimal, ByVal dpi As Decimal) As Decimal
        ' This converts inch to mm to 1/100 inch to pixels. For example, 1 inch at 300 dpi gives
        ' 25.4 mm, then 100, then 300.
        Return (MM2Pixels(Inch2MM(src), dpi))
    End Function    ' Inches2Pixels()

    ''' <summary>
    ''' Converts inches to twips: Twips = Inches * 72 * 20
    ''' </summary>
    ''' <param name="inches"></param>
    ''' <returns></returns>
    Public Shared Function InchesToTwips(inches As Decimal) As Integer
        ' 1 inch is 1440 twips. Fractional results round to the nearest integer, with ties to
        ' even.
        Return CType(inches * 72 * 20, Integer)
    End Function    ' InchesToTwips()

    ''' <summary>
    ''' Converts 1/100 inch points to pixels
    ''' </summary>
    ''' <param name="src"></param>
    ''' <param name="dpi"></param>
    ''' <returns></returns>
    Public Shared Function Points2Pixels(ByVal src As Decimal, ByVal dpi As Decimal) As Decimal
        Return CType((src * dpi) / 100.0, Decimal)
    End Function    ' Points2Pixels()

    ''' <summary>
    ''' Converts 1/dpi(inches) to 1/100 inch points
    ''' </summary>
    ''' <param name="src"></param>
    ''' <param name="dpi"></param>
    ''' <returns></returns>
    Public Shared Function Pixels2Points(ByVal src As Decimal, ByVal dpi As Decimal) As Decimal
        If dpi <= 0 Then
            Return (Nothing)
        End If
        Return CType((100.0 * src) / dpi, Decimal)
    End Function    ' Pixels2Points()

    ''' <summary>
    ''' Converts angle in degree into radian
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    Public Shared Function Gradus2Radian(ByVal src As Decimal) As Decimal
        Return CType((src * Math.PI) / 180, Decimal)
    End Function
    ''' <summary>
    ''' Converts mm to 1/100 inch points
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    Public Shared Function MM2Points(src As Decimal) As Decimal
        ' 0.254 mm is 1/100 inch, so 25.4 mm gives 100.
        Return CType((src / 0.254), Decimal)
    End Function    ' MM2Points()
    ''' <summary>
    ''' Converts INCH to MM
    ''' </summary>
    ''' <param name="inch"></param>
    ''' <returns></returns>
    Public Shared Function Inch2MM(inch As Decimal) As Decimal
        Return CType(inch * 25.4, Decimal)
    End Function    ' Inch2MM()

    ''' <summary>
    ''' Converts 1/100 inch points to mm
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    Public Shared Function Points2MM(src As Decimal) As Decimal
        Return CType(src * 0.254, Decimal)
    End Function
    ''' <summary>
    ''' Converts pixels into mm with dpi resolution
    ''' </summary>
    ''' <param name="src"></param>
    ''' <param name="dpi"></param>
    ''' <returns></returns>
    Public Shared Function Pixels2MM(src As Decimal, dpi As Decimal) As Decimal
        Return (Points2MM(Pixels2Points(src, dpi)))
    End Function
    ''' <summary>
    ''' returns DivRemainder
    ''' If a/b = n + r/b. where n = integer, r/b is integer then function
    ''' returns r
    ''' </summary>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns></returns>
    Public Shared Function DivRemainder(ByVal a As Integer, ByVal b As Integer) As Integer
        Dim d As Decimal
        Dim n As Integer

        If b = 0 Then
            Return 0
        End If
        d = CType(a / b, Decimal)
        ' CType from Decimal to Integer rounds to the nearest integer, with ties going to the even
        ' one. It does not truncate toward zero, so the result can be negative even for positive
        ' a, and it lies between -b/2 and b/2. For example, (3,2) gives d=1.5, n=2 and returns -1,
        ' while (5,2) returns 1 and (4,2) returns 0. Callers only test against zero or fold
        ' negatives back.
        n = CType(d, Integer)
        Return CType(((d - n) * b), Integer)
    End Function    ' DivRemainder()

    ''' <summary>
    ''' Translates angle into range 0..359
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    Public Shared Function AngleTo360(ByVal src As Integer) As Integer
        Dim a As Integer
        ' With b=360 the remainder lies in -180..180. Example: 270 gives 0.75, rounds to 1 and
        ' yields -90, which becomes 270. Likewise 540 yields -180, which becomes 180, and -90
        ' becomes 270.
        a = DivRemainder(src, 360)
        If a < 0 Then
            Return (360 + a)
        End If
        Return (a)
    End Function    ' AngleTo360()

    Public Shared Function IsPageInRange(ByVal nPage As Integer,
                                         ByVal sPageRange As String,
                                         ByVal nTotalPages As Integer,
                                         Optional ByVal nFirstDocPageNo As Integer = 1) As Boolean
        Dim rc As New CRangesCollection
        ' parse sPageRange to range collection 
        rc.Add(GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo))
        Return rc.IsItemInCollection(nPage)
    End Function    ' IsPageInRange

    ''' <summary>
    ''' Gets default file extension in dependence object type
    ''' </summary>
    ''' <param name="ss"></param>
    ''' <returns></returns>
    Public Shared Function GetFileExt(ByVal ss As Object) As String
        Dim t As Type

        If IsNothing(ss) Then
            Return Nothing
        End If
        t = ss.GetType
        ' The type must match exactly, so a subclass of a settings type gets Nothing.
        If t = GetType(ITaskProc.CPDFSaveSettings) Then
            Return ".pdf"
        End If
        If t = GetType(ITaskProc.CXPSSaveSettings) Then
            Return ".xps"
        End If
        If t = GetType(ITaskProc.CJPEGSaveSettings) Then
            Return ".jpg"
        End If
        If t = GetType(ITaskProc.CPNGSaveSettings) Then
            Return ".png"
        End If
        If t = GetType(ITaskProc.CTEXTSaveSettings) Then
            Return ".txt"
        End If
        If t = GetType(ITaskProc.CGIFSaveSettings) Then
            Return ".gif"
        End If
        If t = GetType(ITaskProc.CTIFFSaveSettings) Then
            Return ".tif"
        End If
        If t = GetType(ITaskProc.CXLSXSaveSettings) Then
            Return ".xlsx"
        End If
        If t = GetType(ITaskProc.CDOCXSaveSettings) Then
            Return ".docx"
        End If
        If t = GetType(ITaskProc.CMSGSaveSettings) Then
            Return ".msg"
        End If
        If t = GetType(ITaskProc.CPPTXSaveSettings) Then
            Return ".pptx"
        End If
        If t = GetType(ITaskProc.CRTFSaveSettings) Then
            Return ".rtf"
        End If
        If t = GetType(ITaskProc.CXMLSaveSettings) Then
            Return ".xml"
        End If

        Return (Nothing)
    End Function    ' GetFileExt()

    ''' <summary>
    ''' Checks is image pixel type format is grayscale
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <returns></returns>
    Public Shared Function IsGrayscaleCS(ByVal pt As ITaskProc.EPixelType) As Boolean
        Select Case pt
            Case ITaskProc.EPixelType.PT_MONO, ITaskProc.EPixelType.PT_GRAY_2, ITaskProc.EPixelType.PT_GRAY_3,
                ITaskProc.EPixelType.PT_GRAY_4, ITaskProc.EPixelType.PT_GRAY_5, ITaskProc.EPixelType.PT_GRAY_6,
                ITaskProc.EPixelType.PT_GRAY_7, ITaskProc.EPixelType.PT_GRAY_8, ITaskProc.EPixelType.PT_GRAY_12,
                ITaskProc.EPixelType.PT_GRAY_16, ITaskProc.EPixelType.PT_GRAYA_16, ITaskProc.EPixelType.PT_GRAYA_32,
                ITaskProc.EPixelType.PT_GRAY_32F, ITaskProc.EPixelType.PT_GRAYA_64F
                Return (True)
            Case Else
                Return (False)
        End Select
    End Function    ' IsGrayscaleCS()

    ''' <summary>
    ''' Checks that image pixel format has alpha channel
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <returns></returns>
    Public Shared Function HasAlphaChannel(ByVal pt As ITaskProc.EPixelType) As Boolean
        Select Case pt
            Case ITaskProc.EPixelType.PT_GRAYA_16,
                ITaskProc.EPixelType.PT_GRAYA_32,
                ITaskProc.EPixelType.PT_GRAYA_64F,
                ITaskProc.EPixelType.PT_RGBA_16,
                ITaskProc.EPixelType.PT_RGBA_32,
                ITaskProc.EPixelType.PT_RGBA_48,
                ITaskProc.EPixelType.PT_RGBA_64,
                ITaskProc.EPixelType.PT_RGBA_64H,
                ITaskProc.EPixelType.PT_RGBA_128F,
                ITaskProc.EPixelType.PT_CMYA_32,
                ITaskProc.EPixelType.PT_CMYA_64,
                ITaskProc.EPixelType.PT_CMYKA_40,
                ITaskProc.EPixelType.PT_CMYKA_80,
                ITaskProc.EPixelType.PT_YCbCrA_32,
                ITaskProc.EPixelType.PT_YCbCrA_128F

                Return (True)

            Case Else
                Return (False)
        End Select

    End Function    ' HasAlphaChannel()

    Public Shared Function GetPixelType(ByVal pf As System.Drawing.Imaging.PixelFormat) As ITaskProc.EPixelType
        Select Case pf
            Case Drawing.Imaging.PixelFormat.Format1bppIndexed
                Return (ITaskProc.EPixelType.PT_MONO)
            Case Drawing.Imaging.PixelFormat.Format4bppIndexed
                Return (ITaskProc.EPixelType.PT_INDEXED_4)
            Case Drawing.Imaging.PixelFormat.Format8bppIndexed
                Return (ITaskProc.EPixelType.PT_INDEXED_8)
            Case Drawing.Imaging.PixelFormat.Format24bppRgb
                Return (ITaskProc.EPixelType.PT_RGB_24)
            Case Else
                ' Every other format maps to PT_RGBA_32, including 32bpp RGB without alpha and the
                ' 16bpp formats.
                Return (ITaskProc.EPixelType.PT_RGBA_32)
        End Select
    End Function    ' GetPixelType()

    Public Shared Function CallExecutable(ByVal sExecutablePath As String,
                                          ByVal sArguments As String,
                                          ByVal bWaitForExit As Boolean,
                                          ByVal nTimeoutInMilliseconds As Integer) As Integer
        Dim psi As New System.Diagnostics.ProcessStartInfo() With {.FileName = sExecutablePath,
            .Arguments = sArguments,
            .UseShellExecute = True,
            .WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden,
            .CreateNoWindow = True,
            .ErrorDialog = False}

        Try
            Using nativeProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                If IsNothing(nativeProcess) Then
                    Return (Nothing)
                End If
                ' WaitForInputIdle throws for a process without a message loop. That is ignored
                ' so the wait for exit below still happens.
                Try
                    nativeProcess.WaitForInputIdle(nTimeoutInMilliseconds)
                Catch exIdle As InvalidOperationException
                    ' no message loop, e.g. a console process
                End Try
                If bWaitForExit Then
                    nativeProcess.WaitForExit(nTimeoutInMilliseconds)
                    ' If the timeout elapses before exit, reading ExitCode throws, and the result
                    ' is -1.
                    Return (CType(nativeProcess.ExitCode, Integer))
                End If
            End Using
        Catch ex As Exception
            Return (-1)
        End Try
        ' Nothing converts to 0 in an Integer function, so not waiting and a real exit code of 0
        ' look the same to callers.
        Return (Nothing)

    End Function    ' CallExecutable()


    Public Shared Function GetAppPath(sAppExecutable As String, _
                                      bIs64bit As Boolean) As String
        Dim sPath As String
        Dim rvReg As System.Object

        Try

            Dim regView As RegistryView = RegistryView.Registry32
            If bIs64bit Then
                regView = RegistryView.Registry64
            End If

            'read application entry from the registry
            Using hklm As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, regView)

                ' OpenSubKey returns Nothing for a missing key. The resulting
                ' NullReferenceException is caught and Nothing is returned.
                Using parentKey As RegistryKey = hklm.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths", False)

                    Dim subKeyNames() As String = parentKey.GetSubKeyNames

                    ' The executable name is the key, and its default value ("") holds the full
                    ' path.
                    Using appKey As RegistryKey = hklm.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & sAppExecutable, False)

                        'Retrieve the requested value
                        rvReg = appKey.GetValue("")
                        'determine path of application
                        sPath = CType(rvReg, String)
                        ' A registered path whose file is gone returns Nothing.
                        If CFileTools.IsFileExists(sPath) Then
                            Return (sPath)
                        End If
                    End Using   ' appKey

                End Using   ' parentKey

            End Using  ' hklm

        Catch Ex As Exception
            ' if loading application path is failed, then return Nothing
        End Try
        ' Loading application's info has been failed
        Return (Nothing)

    End Function    ' GetAppPath

    Public Shared Function GetAppUninstallString(sAppNamePart As String, _
                                                 bIs64bit As Boolean) As String
        Dim sPath As String = Nothing

        Try

            Dim regView As RegistryView = RegistryView.Registry32
            If bIs64bit Then
                regView = RegistryView.Registry64
            End If

            'read uninstall entries from the registry
            Using hklm As RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, regView)

                Using parentKey As RegistryKey = hklm.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", False)

                    Dim subKeyNames() As String = parentKey.GetSubKeyNames
                    Dim ver As Version = New Version
                    ' find sub key that contains sAppNamePart into key's name
                    For Each sk As String In subKeyNames
                        Dim nPos As Integer = sk.IndexOf(sAppNamePart, 0, StringComparison.CurrentCultureIgnoreCase)
                        If nPos > -1 Then
                            ' sAppNamePart comprised in name of subkey
                            ' therefore extract from subkey's name - version of application
                            Dim v As String = sk.Substring(nPos + sAppNamePart.Length)
                            ' The key matches on the name part anywhere, and the version is taken
                            ' from what follows it. For example, part "App" in key "App
                            ' 2.5" gives "2.5".
                            v = v.Trim(New Char() {" "c})
                            ' A suffix without at least major.minor does not parse, and that key
                            ' is skipped.
                            Dim appVer As Version = Nothing
                            ' ver starts at 0.0, so the UninstallString of the highest parsed
                            ' version wins.
                            If Version.TryParse(v, appVer) AndAlso appVer > ver Then
                                ' set max version
                                ver = appVer
                                Using hklmPath As RegistryKey = hklm.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sk, False)

                                    'Retrieve the requested value
                                    sPath = CType((hklmPath.GetValue("UninstallString")), String)
                                End Using
                            End If
                        End If
                    Next

                End Using   ' parentKey

            End Using  ' hklm

        Catch Ex As Exception
            ' if loading value is failed
        End Try

        Return (sPath)

    End Function    ' GetAppUninstallString

    ''' <summary>
    ''' Builds CRangesCollection from sPageRange String
    ''' </summary>
    ''' <param name="sPageRange"></param>
    ''' <param name="nTotalPages">Maximum documents page's quantity raw/original(doesn't match with FirstPageNo)</param>
    ''' <param name="nFirstDocPageNo"></param>
    ''' <returns>At sucess - CRangesCollection w/ at least 1 range. Error - Empty CRangesCollection</returns>
    Public Shared Function GetRange(sPageRange As String, nTotalPages As Integer, nFirstDocPageNo As Integer) As CRangesCollection
        Dim s As String
        Dim rc As New CRangesCollection
        s = GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo)
        ' An unparsable or wholly out-of-document range leaves the collection empty rather than
        ' failing.
        rc.Add(s)
        Return (rc)
    End Function    ' GetRange()

    ''' <summary>
    ''' Calculates raw range with last macros to absolute nums range
    ''' </summary>
    ''' <param name="sRange">Raw range with last macros</param>
    ''' <param name="nMaxDocPageNo">Maximum document's page number as absolute value of 1..DocPagesQty</param>
    ''' <param name="nFirstDocPageNo">First document's page number</param>
    ''' <returns>Calculated range </returns>
    Public Shared Function AdoptRangeMacros(ByVal sRange As String, ByVal nMaxDocPageNo As Integer, ByVal nFirstDocPageNo As Integer) As String
        Const sLast As String = "last"
        Dim rDoc As CRange
        Dim rUserRange As CRange
        Dim ri As CRange
        Dim rc As CRangesCollection
        Dim nCnt As Integer
        Dim sOut As String
        Dim n As Integer

        ' A zero maximum yields an empty result unless numbering starts at 0. GetAdoptedPageRange
        ' passes 0 when a one-page document is numbered from 0.
        If String.IsNullOrEmpty(sRange) Or (nMaxDocPageNo = 0 And nFirstDocPageNo <> 0) Then
            Return ("")
        End If
        sOut = ""
        While (True)
            Dim sPrevPart As String = ""
            ' IndexOf is case-sensitive, so only lowercase "last" is expanded. Every occurrence is
            ' replaced before the ranges are parsed.
            n = sRange.IndexOf(sLast)
            If (-1 = n) Then
                GoTo WHILE_EXIT_POINT
            End If
            sPrevPart = sRange.Substring(0, n)
            n += sLast.Length
            Dim sPostPart As String = sRange.Substring(n)
            If Not sPostPart.Any Then
                ' postpart is empty, e.g. raw = "10,last"
                sRange = sPrevPart & nMaxDocPageNo.ToString
            Else
                ' postpart isn't empty, e.g. raw = "18, last-15, 20"
                ' substitue lastNN for docpagesqty - NN
                ' search range's delimiters ',' or '-'
                nCnt = sPostPart.IndexOfAny(New Char() {","c, "-"c})
                If -1 = nCnt Then
                    ' delimiter not found - range ends
                    nCnt = sPostPart.Length
                End If
                ' "last" followed directly by digits NN becomes max - NN. For example, with max 20
                ' the text "last3-last" gives "17" and then "17-20". Empty or blank offset text
                ' counts as 0; other offset text must be numeric, or Convert.ToInt32 throws.
                Dim sOffset As String = sPostPart.Substring(0, nCnt).Trim()
                Dim nLastOffset As Integer = If(sOffset.Any, Convert.ToInt32(sOffset), 0)
                ' A large offset is clamped at the first page number, so with max 20 and first
                ' page 1, "last30" gives 1.
                Dim nRangeCalculated As Integer = Math.Max(nMaxDocPageNo - nLastOffset, nFirstDocPageNo)
                sRange = sPrevPart & nRangeCalculated.ToString & sPostPart.Substring(nCnt)
            End If
        End While

WHILE_EXIT_POINT:
        ' User ranges are cut to nFirstDocPageNo..nMaxDocPageNo, and ranges that lie wholly
        ' outside the document are dropped.
        rDoc = New CRange(nFirstDocPageNo, nMaxDocPageNo)
        rc = New CRangesCollection
        rc.Add(sRange)
        For i As Integer = 0 To rc.GetItemsQuantity - 1
            rUserRange = rc.GeItem(i)
            ri = rDoc.IntersectionWith(rUserRange)
            If Not IsNothing(ri) Then
                ' add user range acc. to doc length
                If sOut.Any Then
                    sOut &= ","
                End If
                sOut &= ri.ToString
            End If
        Next

        Return (sOut)
    End Function    ' adoptRangeMacros

    Public Shared Function GetAdoptedPageRange(sRawRange As String, nTotalPages As Integer, nFirstDocPageNo As Integer) As String
        Dim saRef() As String
        Dim sOut As String
        Dim sCalcRange As String
        Dim bIsLast As Boolean

        If String.IsNullOrEmpty(sRawRange) Or (nTotalPages = 0) Then
            Return ("")
        End If
        sOut = ""
        ' define doc last page absolute no
        bIsLast = (nFirstDocPageNo = 0)
        ' Numbering from 0 shifts the last page down by one. With 10 pages, "all" gives "0-9" when
        ' numbering starts at 0 and "1-10" when it starts at 1.
        Dim nLast As Integer = If(bIsLast, nTotalPages - 1, nTotalPages)
        ' calculate all ranges
        saRef = sRawRange.Split(New [Char]() {","c})
        For Each s As String In saRef
            sCalcRange = ""
            ' Parts are lowercased but not trimmed, so " all" after a comma does not match here.
            ' The original-case part is what goes to AdoptRangeMacros.
            Dim t = s.ToLower()
            If t = "all" Then
                ' "ALL" = from 1st to Last doc page
                sCalcRange = If(nFirstDocPageNo = nLast, nFirstDocPageNo.ToString, (nFirstDocPageNo.ToString + "-" + nLast.ToString))
            Else
                ' process ref, adopt last(-n)
                sCalcRange = AdoptRangeMacros(s, nLast, nFirstDocPageNo)
            End If
            If Not String.IsNullOrEmpty(sCalcRange) Then
                sOut &= If(sOut.Any, ("," + sCalcRange), sCalcRange)
            End If
        Next
        Return (sOut)
    End Function    ' GetAdoptedPageRange

    Public Shared Function Color2FSColor(ByVal c As Drawing.Color) As FS_COLOR
        Return (New FS_COLOR(c.A, c.R, c.G, c.B))
    End Function    ' Color2FSColor()

    Public Shared Function WaitForOutputFileCreation(ByVal sFile As String, ByVal nTimeoutInMilliseconds As Integer) As Boolean
        If String.IsNullOrEmpty(sFile) Then
            Return (False)
        End If

        Const c_nTimeStep As Integer = 200
        Dim nIndex As Integer = 0
        ' The file is polled every 200 ms. A timeout of 1000 allows at most 5 sleeps, and a
        ' timeout of 0 or less checks only once, below.
        Do While nIndex < nTimeoutInMilliseconds And Not CFileTools.CanOpenFile(sFile, 1)
            Threading.Thread.Sleep(c_nTimeStep)
            nIndex += c_nTimeStep
        Loop
        ' A final check is made so that a file appearing during the last sleep still counts.
        Return CFileTools.CanOpenFile(sFile, 1)
    End Function    ' WaitForOutputFileCreation

End Class   ' CCommon
