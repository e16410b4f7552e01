''' <summary>
''' CTaskProc's jobs as a host sends them (the loading settings the task process gives, ABCpdf on),
''' on files made here: text to PDF, a PDF's attachment, printing to CUPS's PDF printer (the pages
''' rendered through PDFium), combining PDFs, a mail's metadata, an image's colour and TIFF pages;
''' then the error paths CTaskProc and CDIHelper check.
''' </summary>
Public Class TaskProcJobsTests
    Implements IDisposable

    Private ReadOnly m_sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "czj-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_TaskProc As CTaskProc = NewTaskProc(True)

    Public Sub New()
        IO.Directory.CreateDirectory(m_sFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_TaskProc.Release()
        IO.Directory.Delete(m_sFolder, True)
    End Sub

    Private Function NewTaskProc(ByVal bUseABC As Boolean) As CTaskProc
        Dim tp As New CTaskProc()
        tp.Init(New CGlobalSettings With {.m_bUseABC = bUseABC, .m_sTempFolderPath = m_sFolder})
        With tp.LoadingSettings
            .SetValue("TEXT.PaperSize", New Drawing.Printing.PaperSize("A4", 827, 1169))
            .SetValue("TEXT.PageMargins", New CPageMargins(40, 30, 40, 30))
            .SetValue("TEXT.FontSize", 10D)
            .SetValue("TEXT.Color", Drawing.Color.Black)
            .SetValue("TEXT.LineSpacing", 0.15D)
            .SetValue("TEXT.LogFont", New CLogFont With {.sFaceName = "Courier New"})
            .SetValue("TEXT.CodePage", -1)
            .SetValue("PDF.DrawAnnotations", True)
        End With
        Return tp
    End Function

    Private Function InFolder(ByVal sName As String) As String
        Return IO.Path.Combine(m_sFolder, sName)
    End Function

    Private Function MakePdf(ByVal sName As String, ByVal nPages As Integer) As String
        Dim sPdf = InFolder(sName)
        Using b As New UglyToad.PdfPig.Writer.PdfDocumentBuilder()
            Dim font = b.AddStandard14Font(UglyToad.PdfPig.Fonts.Standard14Fonts.Standard14Font.Helvetica)
            For i = 1 To nPages
                b.AddPage(UglyToad.PdfPig.Content.PageSize.A4).AddText(sName & " page " & i, 12, New UglyToad.PdfPig.Core.PdfPoint(50, 700), font)
            Next
            IO.File.WriteAllBytes(sPdf, b.Build())
        End Using
        Return sPdf
    End Function

    Private Function CountPages(ByVal sFile As String, ParamArray saPassword As String()) As Integer
        Dim de As New GetInfo_DataExchange With {.sFile = sFile, .nMode = EGetInfoMode.GetPages}
        de.saPassword.UnionWith(saPassword)
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.GetDocInfo(de))
        Return de.nPages
    End Function

    Private Shared Function PageTexts(ByVal sPdf As String, Optional ByVal sPassword As String = "") As String()
        Using doc = UglyToad.PdfPig.PdfDocument.Open(sPdf, New UglyToad.PdfPig.ParsingOptions With {.Password = sPassword})
            Return doc.GetPages().Select(Function(p) p.Text).ToArray()
        End Using
    End Function

    ' Dark pixels of each page of a PDF drawn at 20 dpi.
    Private Shared Function InkPerPage(ByVal sPdf As String) As Integer()
        Dim data = IO.File.ReadAllBytes(sPdf)
        Using doc = UglyToad.PdfPig.PdfDocument.Open(data)
            Return Enumerable.Range(0, doc.NumberOfPages).Select(
                Function(i)
                    Using bmp = PDFiumRender.Pdfium.Render(data, i, 165, 234, 0)
                        Return Enumerable.Range(0, bmp.Width * bmp.Height).Count(Function(n) bmp.GetPixel(n Mod bmp.Width, n \ bmp.Width).GetBrightness() < 0.5)
                    End Using
                End Function).ToArray()
        End Using
    End Function

    ' Two 8 x 8 RGB pages, red then gray, as the host names the file: backslash-separated from the root.
    Private Function MakeTiff(ByVal sName As String) As String
        Dim sTif = InFolder(sName)
        Using tif = Tiff.Open(sTif, "w")
            For Each px In {New Byte() {255, 0, 0}, New Byte() {128, 128, 128}}
                tif.SetField(TiffTag.IMAGEWIDTH, 8)
                tif.SetField(TiffTag.IMAGELENGTH, 8)
                tif.SetField(TiffTag.SAMPLESPERPIXEL, 3)
                tif.SetField(TiffTag.BITSPERSAMPLE, 8)
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
                tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
                tif.SetField(TiffTag.ROWSPERSTRIP, 8)
                For y = 0 To 7
                    tif.WriteScanline(Enumerable.Repeat(px, 8).SelectMany(Function(b) b).ToArray(), y)
                Next
                tif.WriteDirectory()
            Next
        End Using
        Return "/" & sTif.Substring(1).Replace("/"c, "\"c)
    End Function

    <Fact>
    Public Sub TextIsConvertedToPdfPages()
        Dim sText = InFolder("long.txt")
        IO.File.WriteAllLines(sText, Enumerable.Range(1, 150).Select(Function(i) "Line " & i & " of the text."))

        Dim de As New Convert_DataExchange With {.sFile = sText, .helperID = EHelperID.TEXT,
                                                 .SaveSettings = New CPDFSaveSettings With {.sOutFolder = InFolder("out")}}
        de.mw.srcFilepath = sText
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ConvertFile(de))

        Dim sPdf As String = Assert.Single(de.saOutFilesList).m_sFileName
        Assert.Equal("long.pdf", IO.Path.GetFileName(sPdf.Replace("\"c, "/"c)))
        ' 10-point lines 11.5 points apart: 69 lines fill an A4 page between the margins.
        Assert.Equal(3, CountPages(sPdf))
        Dim saPages = PageTexts(sPdf)
        Assert.StartsWith("Line 1 of the text.", saPages(0))
        Assert.StartsWith("Line 70 of the text.", saPages(1))
        Assert.EndsWith("Line 150 of the text.", saPages(2))
    End Sub

    <Fact>
    Public Sub LongWordKeepsAllItsCharactersWhenBroken()
        Dim sWord = String.Concat(Enumerable.Repeat("abcdefghijklmnopqrstuvwxyz0123456789", 8))
        Dim sText = InFolder("word.txt")
        IO.File.WriteAllText(sText, sWord)
        Dim de As New Convert_DataExchange With {.sFile = sText, .helperID = EHelperID.TEXT,
                                                 .SaveSettings = New CPDFSaveSettings With {.sOutFolder = InFolder("out")}}
        de.mw.srcFilepath = sText
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ConvertFile(de))
        Using doc = UglyToad.PdfPig.PdfDocument.Open(Assert.Single(de.saOutFilesList).m_sFileName)
            Dim saLines = doc.GetPage(1).GetWords().Select(Function(w) w.Text).ToArray()
            Assert.True(saLines.Length > 1)
            Assert.Equal(sWord, String.Concat(saLines))
        End Using
    End Sub

    <Fact>
    Public Sub FailedTextToCurvesIsReportedAndWritesNoPdf()
        ' The ABCpdf stand-in can't vectorize text, so each text-to-curves conversion fails.
        Dim sPdf = MakePdf("curves.pdf", 1)
        Dim de As New Convert_DataExchange With {.sFile = sPdf, .helperID = EHelperID.ABCPDF,
            .SaveSettings = New CPDFSaveSettings With {.sOutFolder = InFolder("out"), .bText2Curves = True}}
        de.mw.srcFilepath = sPdf
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_FileConvertingFailed, m_TaskProc.ConvertFile(de))
        Assert.Empty(de.saOutFilesList)
    End Sub

    <Fact>
    Public Sub PdfAttachmentIsListedAndExtracted()
        Dim sPdf = InFolder("with-attachment.pdf")
        Using doc As New PdfSharp.Pdf.PdfDocument()
            doc.AddPage()
            doc.AddEmbeddedFile("notes.txt", New IO.MemoryStream(Text.Encoding.ASCII.GetBytes("attached notes")))
            doc.Save(sPdf)
        End Using

        Dim info As New GetInfo_DataExchange With {.sFile = sPdf, .nMode = EGetInfoMode.GetEmbeddedFilesList}
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.GetDocInfo(info))
        Assert.Equal({"notes.txt:14"}, info.saEmbeddedFilesList.Select(Function(e) e.m_sFileName & ":" & e.m_nFileSize))

        Dim de As New Extract_DataExchange With {.sFile = sPdf, .helperID = EHelperID.ABCPDF, .sOutFolder = InFolder("out")}
        de.saAttachmentFilesIncludeMasks.Add("*")
        de.mw.srcFilepath = sPdf
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ExtractEmbeddedFiles(de))
        Dim f As CFileData = Assert.Single(de.saExtractedFilesList)
        Assert.Equal("notes.txt", IO.Path.GetFileName(f.m_sFileName.Replace("\"c, "/"c)))
        Assert.Equal("attached notes", IO.File.ReadAllText(f.m_sFileName))
    End Sub

    ''' <summary>
    ''' The folder cups-pdf writes its PDFs to: Out of /etc/cups/cups-pdf.conf (set up by .ci/run).
    ''' </summary>
    Private Shared Function CupsPdfOutFolder() As String
        Dim sOut As String = IO.File.ReadAllLines("/etc/cups/cups-pdf.conf").Select(Function(s) s.Trim()).
            Where(Function(s) s.StartsWith("Out ")).Select(Function(s) s.Substring(4).Trim()).DefaultIfEmpty("/var/spool/cups-pdf/${USER}").Last()
        ' cups-pdf takes the home folder of the job's user from the user database.
        Dim sHome As String = IO.File.ReadAllLines("/etc/passwd").Select(Function(s) s.Split(":"c)).First(Function(a) a(0) = Environment.UserName)(5)
        Return sOut.Replace("${HOME}", sHome).Replace("${USER}", Environment.UserName)
    End Function

    <Fact>
    Public Sub PdfIsPrintedToTheCupsPdfPrinter()
        Dim sOutFolder As String = CupsPdfOutFolder()
        Dim saBefore As New HashSet(Of String)(If(IO.Directory.Exists(sOutFolder), IO.Directory.GetFiles(sOutFolder, "*.pdf"), {}))
        ' Two A4 pages, each with a black square of 3 x 3 inches.
        Dim sPdf = InFolder("squares.pdf")
        Using b As New UglyToad.PdfPig.Writer.PdfDocumentBuilder()
            For i = 1 To 2
                b.AddPage(UglyToad.PdfPig.Content.PageSize.A4).DrawRectangle(New UglyToad.PdfPig.Core.PdfPoint(100, 400), 216, 216, 1, True)
            Next
            IO.File.WriteAllBytes(sPdf, b.Build())
        End Using

        Dim de As New Print_DataExchange With {.sFile = sPdf, .helperID = EHelperID.ABCPDF, .bStartNewPrintSession = True}
        de.PrintSettings.sPrinterName = "PDF"
        ' The pages carry a watermark, so the printed PDF shows what the helper drew.
        de.PrintSettings.printTextWatermark = New CPrintTextWatermark With {.nFontSize = 14, .sTemplate = "printed page {*SrcFilePageNo}", .nVertPosition = EVAlign.Center}
        de.mw.srcFilepath = sPdf
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.PrintFile(de))
        Assert.Equal(2, de.nPrintedPages)

        ' CUPS runs the job after PrintFile returns: wait for cups-pdf's PDF, complete, of two pages.
        Dim saPages As String() = {}
        Dim naInk As Integer() = {}
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While saPages.Length <> 2 AndAlso sw.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(500)
            For Each sNew In If(IO.Directory.Exists(sOutFolder), IO.Directory.GetFiles(sOutFolder, "*.pdf"), {}).Where(Function(s) Not saBefore.Contains(s))
                Try
                    saPages = PageTexts(sNew)
                    If saPages.Length = 2 Then
                        naInk = InkPerPage(sNew)
                        IO.File.Delete(sNew)
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
        End While
        Assert.Equal({"printed page 0001", "printed page 0002"}, saPages.Select(Function(s) s.Trim()))
        ' Each page carries its rendered square: about 5% of a page (about 1700 of 38610 pixels at 20 dpi).
        Assert.All(naInk, Sub(n) Assert.InRange(n, 500, 4000))
        Assert.Equal(2, naInk.Length)
    End Sub

    <Fact>
    Public Sub PdfsAreCombinedIntoOne()
        Dim de As New Combine_DataExchange With {.sFile = InFolder("combined.pdf"), .helperID = EHelperID.PatagamesPdfiumList}
        For Each sPdf In {MakePdf("a.pdf", 2), MakePdf("b.pdf", 1)}
            de.saFilesList.Add(New CFileData(sPdf, New IO.FileInfo(sPdf).Length, Date.Now, de.mw.Clone()))
        Next
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.CombineFilesList(de))
        Assert.Equal({"a.pdf page 1", "a.pdf page 2", "b.pdf page 1"}, PageTexts(de.sFile))
    End Sub

    <Fact>
    Public Sub AppendingConversionsAddTheirPagesToTheCombineFile()
        ' As ConvertFileWrapper combines a mail's attachments: ABCpdf's last step, Append, into one file,
        ' with no output password and with one (the file then opens with it).
        For Each sPwd In {"", "secret"}
            Dim sOut = InFolder("out" & sPwd)
            IO.Directory.CreateDirectory(sOut)
            For Each sPdf In {MakePdf("a.pdf", 2), MakePdf("b.pdf", 1)}
                Dim de As New Convert_DataExchange With {.sFile = sPdf, .helperID = EHelperID.ABCPDF,
                    .SaveSettings = New CPDFSaveSettings With {.sOutFolder = sOut, .sDstPassword = sPwd, .nMultipageMode = EMultipageMode.Append, .nOverwriteExistingFile = ExistingFileActions.Overwrite}}
                de.mw.srcFilepath = sPdf
                de.mw.outFileNameTemplate = "combine.pdf"
                Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ConvertFile(de))
            Next
            Assert.Equal({"a.pdf page 1", "a.pdf page 2", "b.pdf page 1"}, PageTexts(IO.Path.Combine(sOut, "combine.pdf"), sPwd))
        Next
    End Sub

    <Fact>
    Public Sub ImageColourPagesAreCountedFromAHostFormPath()
        Dim de As New GetInfo_DataExchange With {.sFile = MakeTiff("pages.tif"), .nMode = EGetInfoMode.GetColorPages}
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.GetDocInfo(de))
        Assert.Equal({1, 1}, {de.nColorPages, de.nGrayPages})
    End Sub

    <Fact>
    Public Sub TiffPagesAreCounted()
        Assert.Equal(2, CountPages(MakeTiff("pages.tif")))
    End Sub

    <Fact>
    Public Sub HelperThatIsNotThereAnswersUnsupportedFeature()
        Dim sPdf = MakePdf("one.pdf", 1)
        Dim conv As New Convert_DataExchange With {.sFile = sPdf, .helperID = CType(9999, EHelperID),
                                                   .SaveSettings = New CPDFSaveSettings With {.sOutFolder = InFolder("out")}}
        Assert.Equal(ERetCode.rc_UnsupportedFeature, m_TaskProc.ConvertFile(conv))
        ' With the ABCpdf plug-in off its slot is empty.
        Dim tp As CTaskProc = NewTaskProc(False)
        Try
            Assert.Equal(ERetCode.rc_UnsupportedFeature, tp.PrintFile(New Print_DataExchange With {.sFile = sPdf, .helperID = EHelperID.ABCPDF}))
        Finally
            tp.Release()
        End Try
    End Sub

    <Fact>
    Public Sub MissingFileAnswersFileNotFound()
        Dim sFile = InFolder("none.pdf")
        Dim de As New Print_DataExchange With {.sFile = sFile, .helperID = EHelperID.ABCPDF}
        Assert.Equal(ERetCode.rc_FileNotFound, m_TaskProc.PrintFile(de))
        Assert.False(de.bCanTryAnotherHelper)
        Assert.Equal(ERetCode.rc_FileNotFound, m_TaskProc.GetDocInfo(New GetInfo_DataExchange With {.sFile = sFile, .nMode = EGetInfoMode.GetPages}))
        Assert.Equal(ERetCode.rc_FileNotFound, m_TaskProc.ExtractEmbeddedFiles(New Extract_DataExchange With {.sFile = sFile, .helperID = EHelperID.ABCPDF, .sOutFolder = InFolder("out")}))
    End Sub

    <Fact>
    Public Sub ProtectedPdfOpensOnlyWithItsPassword()
        Dim sPdf = InFolder("locked.pdf")
        Using doc As New PdfSharp.Pdf.PdfDocument()
            doc.AddPage()
            doc.AddPage()
            doc.SecuritySettings.UserPassword = "right"
            doc.Save(sPdf)
        End Using

        Dim de As New GetInfo_DataExchange With {.sFile = sPdf, .nMode = EGetInfoMode.GetPages}
        de.saPassword.Add("wrong")
        Assert.Equal(ERetCode.rc_IncorrectPassword, m_TaskProc.GetDocInfo(de))
        Assert.True(de.bCanTryAnotherHelper)
        Assert.Equal(2, CountPages(sPdf, "wrong", "right"))
    End Sub

    <Fact>
    Public Sub MailMetadataAnswersTheDeliveryDate()
        Dim sEml = InFolder("mail.eml")
        IO.File.WriteAllText(sEml, "From: a@example.com" & vbCrLf & "To: b@example.com" & vbCrLf & "Subject: s" & vbCrLf &
                                   "X-Outlook-MessageDeliveryDate: Mon, 14 Dec 2026 10:00:05 +0000" & vbCrLf & vbCrLf & "body" & vbCrLf)
        Dim de As New GetInfo_DataExchange With {.sFile = sEml, .nMode = EGetInfoMode.GetFileMetadata}
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.GetDocInfo(de))
        Dim m As FileMetadataMSG = Assert.IsType(Of FileMetadataMSG)(Assert.Single(de.metadataList))
        Assert.Equal("Mon, 14 Dec 2026 10:00:05 +0000", m.info("MSG.MessageDeliveryTime").Trim())
    End Sub

End Class
