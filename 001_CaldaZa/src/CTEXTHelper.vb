''' <summary>
''' Converts plain-text and source-code files into PDF documents with the Patagames Pdf.Net library,
''' laying the text out with the paper size, margins, font, size, color, line spacing and code page
''' taken from the loading settings. ConvertFile drives the work. It picks the text encoding through
''' GetPlainTextFileEncoding and initializes the library through SetLicense. It then wraps the text
''' into lines with Text2List and fills pages from top to bottom until every line is placed.
''' FillHelperInfo reports the single Text-to-PDF conversion this class offers, and the log path
''' given to the constructor receives font errors.
''' </summary>
Public Class CTEXTHelper
    Implements IDisposable


    '************************************************************************************************ 
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Set once by the constructor and used by ConvertFile when it logs an invalid font.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub


    '************************************************************************************************ 
    Private Sub SetLicense()
        ' m_bInitialized belongs to the instance, so each CTEXTHelper calls PdfCommon.Initialize
        ' at most once, on its first ConvertFile that gets past the settings checks.
        If (Not m_bInitialized) Then
            Patagames.Pdf.Net.PdfCommon.Initialize(CPDFiumHelper.m_sLicenseKey, Nothing, Nothing)
        End If
        m_bInitialized = True
    End Sub

    '************************************************************************************************************************
    Public Sub New(ByVal sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
    End Sub

    '************************************************************************************************************************
    Public Shared Function GetPlainTextFileEncoding(ByVal sFile As String, ByVal defaultCodePage As Integer) As Text.Encoding
        'read first few bytes of file
        Dim buff(4) As Byte
        Using fileStream As New System.IO.FileStream(sFile, IO.FileMode.Open, IO.FileAccess.Read)
            fileStream.Read(buff, 0, 4)
        End Using

        'check known headers
        If ((buff(0) = &H2B) And (buff(1) = &H2F) And (buff(2) = &H76)) Then
            ' The first matching header wins, so the two-byte FF FE test below is made before the
            ' four-byte 00 00 FE FF pattern is tried.
            Return System.Text.Encoding.UTF7
        ElseIf ((buff(0) = &HEF) And (buff(1) = &HBB) And (buff(2) = &HBF)) Then
            Return System.Text.Encoding.UTF8
        ElseIf ((buff(0) = &HFF) And (buff(1) = &HFE)) Then
            Return System.Text.Encoding.Unicode
        ElseIf ((buff(0) = &HFE) And (buff(1) = &HFF)) Then
            Return System.Text.Encoding.BigEndianUnicode
        ElseIf ((buff(0) = 0) And (buff(1) = 0) And (buff(2) = &HFE) And (buff(3) = &HFF)) Then
            Return System.Text.Encoding.UTF32
        End If 'else

        'no known headers. may be UTF-8 without header bom
        Dim buffer() As Byte = System.IO.File.ReadAllBytes(sFile)
        ' Without a byte order mark, the whole file is scanned to decide whether its bytes form
        ' valid UTF-8.
        Dim iFileLength As Long = New System.IO.FileInfo(sFile).Length

        Dim nPointer As Integer = 0
        ' bUTF8 becomes True only on a multi-byte sequence, so a file of pure ASCII bytes falls
        ' through to the code-page branch below.
        Dim bUTF8 As Boolean = False
        ' The loop bound keeps nPointer + 1 in range for the two-byte test, while the three- and
        ' four-byte tests first check their extra bytes against iFileLength.
        While (nPointer < (iFileLength - 1))
            ' Lead bytes C2-DF start two-byte sequences, E0-EF three-byte and F0-F4 four-byte
            ' ones, each followed by continuation bytes 80-BF.
            If (buffer(nPointer) < &H80) Then
                'Standard ASCII in UTF-8
                nPointer += 1
            ElseIf (((buffer(nPointer) >= &HC2) And (buffer(nPointer) <= &HDF)) And ((buffer(nPointer + 1) >= &H80) And (buffer(nPointer + 1) < &HC0))) Then
                'Two-byte UTF-8
                nPointer += 2
                bUTF8 = True
            ElseIf ((nPointer + 2 < iFileLength) AndAlso ((buffer(nPointer) >= &HE0) And (buffer(nPointer) <= &HEF)) And ((buffer(nPointer + 1) >= &H80) And (buffer(nPointer + 1) < &HC0)) And ((buffer(nPointer + 2) >= &H80) And (buffer(nPointer + 2) < &HC0))) Then
                'Three-byte UTF-8
                nPointer += 3
                bUTF8 = True
            ElseIf ((nPointer + 3 < iFileLength) AndAlso ((buffer(nPointer) >= &HF0) And (buffer(nPointer) <= &HF4)) And ((buffer(nPointer + 1) >= &H80) And (buffer(nPointer + 1) < &HC0)) And ((buffer(nPointer + 2) >= &H80) And (buffer(nPointer + 2) < &HC0)) And ((buffer(nPointer + 3) >= &H80) And (buffer(nPointer + 3) < &HC0))) Then
                'Four-byte UTF-8
                nPointer += 4
                bUTF8 = True
            Else
                'Not UTF-8
                bUTF8 = False
                ' One invalid sequence rejects UTF-8 even after valid ones, e.g. C3 A9 FF 41
                ' passes the C3 A9 pair, then fails at FF and yields False.
                Exit While
            End If
        End While

        If (bUTF8) Then
            Return System.Text.Encoding.UTF8
        ElseIf (-1 = defaultCodePage) Then
            ' A code page of -1 selects Encoding.Default instead of a specific code page.
            Return System.Text.Encoding.Default
        Else
            Try
                Return System.Text.Encoding.GetEncoding(defaultCodePage)
            Catch ex As Exception
                ' An unknown or unsupported code page number makes GetEncoding throw, and the
                ' default encoding is used instead of failing the conversion.
                Return System.Text.Encoding.Default
            End Try
        End If
    End Function

    ''' <summary>
    ''' Wraps text into lines. A line is cut once it holds nMaxLineLength + 1 characters and another
    ''' character follows, at its last space if it has one, and the space itself is dropped.
    ''' </summary>
    Private Function Text2List(ByVal sBuff As String, ByVal nMaxLineLength As Integer) As List(Of String)
        ' Returns Nothing rather than an empty list for empty text or a width below 1, so callers
        ' must handle a missing list.
        If (String.IsNullOrEmpty(sBuff)) Then
            Return Nothing
        End If
        If (nMaxLineLength < 1) Then
            Return Nothing
        End If

        Dim nLength = sBuff.Length
        Dim saResult As New List(Of String)
        Dim ai As New Text.StringBuilder(Convert.ToInt32(nMaxLineLength))
        Dim nCursor As Integer = 0
        Dim nLastSpaceIndex As Integer = -1
        For nIndex = 0 To nLength - 1
            ' Example with a space: max 5 and "ab cdefg" break when nIndex is 6 with "ab cde"
            ' buffered and the space at 2, so "ab" is emitted, nDelta is 4 and the loop resumes at
            ' index 3 ("c").
            If (nCursor > nMaxLineLength) Then
                'NOTE: this code can sometimes creates word breaks (when there is no spaces or null spaces), but this can not be considered as a ready bug, becouse of string uses for another as text renering.
                If (nLastSpaceIndex < 0) Then
                    'simple line break - no last space found
                    nLastSpaceIndex = ai.Length
                    ' Example without a space: max 3 and "abcdef" buffer "abcd", then the cut is
                    ' at the buffer end, nDelta is 0, and the loop resumes at "e" because of this
                    ' decrement.
                    nIndex -= 1
                End If

                Dim nDelta As Integer = ai.Length - nLastSpaceIndex
                Dim se As String = ai.ToString
                se = se.Substring(0, nLastSpaceIndex)
                saResult.Add(se)

                nCursor = 0
                ai.Clear()
                nLastSpaceIndex = -1

                ' Steps back over the characters that followed the space, so that Next continues
                ' just after the space.
                nIndex -= nDelta
            Else
                Dim ch = sBuff(nIndex)
                Select Case ch
                    ' CR and LF each end a line, and an empty buffer yields an empty string that
                    ' ConvertFile draws as a blank line.
                    Case vbCr, vbLf
                        saResult.Add(ai.ToString)
                        nCursor = 0
                        ai.Clear()
                        nLastSpaceIndex = -1
                    Case " "
                        ' Index of the space inside ai, not inside sBuff, so Substring can cut the
                        ' line right before it.
                        nLastSpaceIndex = ai.Length 'save last word end index
                        ai.Append(ch)
                        nCursor += 1
                    Case Else
                        ai.Append(ch)
                        nCursor += 1
                End Select
            End If
        Next

        ' Text after the last line break or the last wrap becomes the final line, and a trailing
        ' line break adds no extra empty line.
        If (0 < ai.Length) Then
            saResult.Add(ai.ToString)
        End If

        Return saResult
    End Function

    '************************************************************************************************
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As ERetCode
        ' The settings, the empty file and the font are all checked before the library is
        ' initialized or any output is made.
        If (IsNothing(ls)) Then
            Return eRetCode.rc_Error
        End If

        'is 0 length?
        If (0 = CFileTools.GetFileLength(dataExchange.sFile)) Then
            Return eRetCode.rc_FileHasZeroLength
        End If

        Dim ps As Drawing.Printing.PaperSize = ls.GetValue("TEXT.PaperSize")
        Dim pm As ITaskProc.CPageMargins = ls.GetValue("TEXT.PageMargins")
        Dim nFontSize As Decimal = ls.GetValue("TEXT.FontSize")
        Dim eColor As Drawing.Color = ls.GetValue("TEXT.Color")
        Dim FSColor As Patagames.Pdf.FS_COLOR = CCommon.Color2FSColor(eColor)
        ' Line spacing is a factor of the font size, e.g. a factor of 0.5 at size 12 adds 6 to
        ' each line's downward step.
        Dim nLineSpacing As Decimal = CDec(ls.GetValue("TEXT.LineSpacing") * nFontSize)
        Dim lf As CLogFont = ls.GetValue("TEXT.LogFont")
        If ((IsNothing(lf)) OrElse (String.IsNullOrEmpty(lf.sFaceName))) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CTEXTHelper::ConvertFile() error: Invalid font data!")
            Return eRetCode.rc_BadData
        End If
        ' Bit 64 of nFlags marks italic, and weights above 400 count as bold, so 400 stays regular
        ' and 700 is bold.
        Dim bItalic As Boolean = (64 = (lf.nFlags And 64))
        Dim bBold As Boolean = (lf.nWeight > 400)
        Dim iCodepage As Integer = ls.GetValue("TEXT.CodePage")

        SetLicense()

        ' Only these extensions are converted, compared in lower case, and any other gives
        ' rc_UnsupportedFileType.
        Dim sExt = CFileTools.GetFileExt(dataExchange.sFile).ToLower
        Select Case sExt
            Case ".txt",
                 ".php",
                 ".vbs",
                 ".vb",
                 ".cmd",
                 ".bat",
                 ".cpp",
                 ".h",
                 ".java"
                Dim DefaultEnc As Text.Encoding = GetPlainTextFileEncoding(dataExchange.sFile, iCodepage)
                Using sr As New IO.StreamReader(dataExchange.sFile, DefaultEnc)
                    Dim sContent As String = sr.ReadToEnd
                    If (0 = sContent.Length) Then
                        sContent = " " 'set space as content not to have a problem with "0 page count" at PDF
                    End If
                    ' CRLF becomes a single CR so that Text2List, which ends a line on either CR
                    ' or LF, doesn't add an empty line for each Windows line break.
                    sContent = sContent.Replace(vbCrLf, vbCr)

                    Dim sSaveExt = CCommon.GetFileExt(dataExchange.SaveSettings)
                    If (IsNothing(sSaveExt)) Then
                        Return eRetCode.rc_UnsupportedFileType
                    End If

                    Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sSaveExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sOutFile As String = Nothing
                    ' When GenerateFilePath returns False, the path is still recorded with length
                    ' 0 and rc_Ok is returned without writing a PDF.
                    If (Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile)) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                        Return eRetCode.rc_Ok
                    End If 'else


                    ' Only PDF save settings are written, and other save types reach
                    ' rc_FileFormatNotSupported below.
                    If (dataExchange.SaveSettings.GetType() Is GetType(ITaskProc.CPDFSaveSettings)) Then
                        Using outDoc = Patagames.Pdf.Net.PdfDocument.CreateNew(Nothing)
                            Dim dwPDFPageHeight = CCommon.Points2PDF(ps.Height)
                            Dim dwPDFPageWidth = CCommon.Points2PDF(ps.Width)

                            Dim saLines As List(Of String) = Nothing
                            Dim nLastLineIndex = 0

                            ' Each pass adds one page and draws lines from nLastLineIndex onward
                            ' until the bottom margin is reached.
                            Do
                                'generate new page
                                outDoc.Pages.InsertPageAt(outDoc.Pages.Count, dwPDFPageWidth, dwPDFPageHeight)
                                Using page = outDoc.Pages.Item(outDoc.Pages.Count - 1)
                                    'set page boarders
                                    page.MediaBox = New Patagames.Pdf.FS_RECTF(0, dwPDFPageHeight, dwPDFPageWidth, 0)
                                    page.CropBox = New Patagames.Pdf.FS_RECTF(0, dwPDFPageHeight, dwPDFPageWidth, 0)

                                    'set font
                                    Dim PDFont = Patagames.Pdf.Net.PdfFont.CreateFont(outDoc, lf.sFaceName, CByte(lf.nCharSet), bBold, bItalic, lf.bVertical)

                                    ' The lines are computed once, on the first page, with that
                                    ' page's font, and reused for every later page.
                                    If (IsNothing(saLines)) Then
                                        'convert text to array
                                        Dim [to] = Patagames.Pdf.Net.PdfTextObject.Create(sContent, 0, 0, PDFont, nFontSize)
                                        ' Characters per line come from the average glyph width of
                                        ' the whole text, e.g. a usable width of 500 with 1,000
                                        ' characters measuring 5,000 wide gives 100.
                                        Dim MaxLeanLength As Integer = CInt(((dwPDFPageWidth - CCommon.Points2PDF(pm.left + pm.right)) * sContent.Length) / [to].BoundingBox.Width)
                                        saLines = Text2List(sContent, MaxLeanLength)
                                    End If

                                    ' The first baseline sits one font size below the top margin.
                                    Dim currY = dwPDFPageHeight - CCommon.Points2PDF(pm.top) - nFontSize
                                    For nCurrLine As Integer = nLastLineIndex To saLines.Count - 1
                                        Dim s As String = saLines(nCurrLine)
                                        ' Advanced before drawing so that, after Exit For, the
                                        ' next page starts at the line after the last one drawn.
                                        nLastLineIndex = nCurrLine + 1
                                        Dim tx As Patagames.Pdf.Net.PdfTextObject = Nothing
                                        If (s.Any) Then
                                            tx = Patagames.Pdf.Net.PdfTextObject.Create(s, CCommon.Points2PDF(pm.left), currY, PDFont, nFontSize)
                                            tx.FillColor = FSColor
                                            page.PageObjects.Add(tx)

                                            ' A glyph box taller than the font size pushes the
                                            ' next line further down.
                                            currY -= Math.Max(nFontSize, tx.BoundingBox.Height) + nLineSpacing
                                        Else
                                            currY -= nFontSize + nLineSpacing 'it is "enter" line feed
                                        End If
                                        ' The test comes after a line is placed, so every page
                                        ' takes at least one line and the Do loop always makes
                                        ' progress.
                                        If (currY <= CCommon.Points2PDF(pm.bottom)) Then
                                            Exit For
                                        End If
                                    Next

                                    'save page
                                    page.GenerateContent(False)
                                End Using

                            Loop While (nLastLineIndex < saLines.Count)

                            'save document
                            outDoc.Save(sOutFile, Patagames.Pdf.Enums.SaveFlags.NoIncremental, 0)

                            'add 1 file to collection
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, Nothing))
                        End Using
                        ' Reached after the document is saved and listed in saOutFilesList with
                        ' its actual file size.
                        Return eRetCode.rc_Ok
                    End If 'else

                    Return eRetCode.rc_FileFormatNotSupported
                End Using

            Case Else
                Return eRetCode.rc_UnsupportedFileType
        End Select

    End Function

    '************************************************************************************************
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo) As ERetCode
        ' Only ConvertFile is described, from Text sources to Pdf output, and any other procedure
        ' gives rc_UnsupportedFeature.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Text}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                Return eRetCode.rc_Ok
            Case Else
                Return eRetCode.rc_UnsupportedFeature
        End Select
    End Function

End Class
