''' <summary>
''' What a printed PDF carries (its pages rendered through PDFium by the ABCpdf stand-in) and where a
''' mail's metadata request goes, through CTaskProc as the host calls it.
''' </summary>
Public Class PrintedPagesAndMetadataTests
    Implements IDisposable

    Private ReadOnly m_sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "czp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_TaskProc As New CTaskProc()

    Public Sub New()
        IO.Directory.CreateDirectory(m_sFolder)
        m_TaskProc.Init(New CGlobalSettings With {.m_bUseABC = True, .m_sTempFolderPath = m_sFolder})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_TaskProc.Release()
        IO.Directory.Delete(m_sFolder, True)
    End Sub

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

    <Fact>
    Public Sub PrintedPdfPagesCarryTheirContent()
        ' Three A4 pages, each with a black square of 3 x 3 inches.
        Dim sPdf = IO.Path.Combine(m_sFolder, "squares.pdf")
        Using b As New UglyToad.PdfPig.Writer.PdfDocumentBuilder()
            For i = 1 To 3
                b.AddPage(UglyToad.PdfPig.Content.PageSize.A4).DrawRectangle(New UglyToad.PdfPig.Core.PdfPoint(100, 400), 216, 216, 1, True)
            Next
            IO.File.WriteAllBytes(sPdf, b.Build())
        End Using
        Dim sOutFolder As String = TaskProcJobsTests.CupsPdfOutFolder()
        Dim saBefore As New HashSet(Of String)(If(IO.Directory.Exists(sOutFolder), IO.Directory.GetFiles(sOutFolder, "*.pdf"), {}))

        Dim de As New Print_DataExchange With {.sFile = sPdf, .helperID = EHelperID.ABCPDF, .bStartNewPrintSession = True}
        de.PrintSettings.sPrinterName = "PDF"
        de.mw.srcFilepath = sPdf
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.PrintFile(de))

        ' cups-pdf's PDF of three pages appears after PrintFile returns (other jobs may land there too).
        Dim naInk As Integer() = {}
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While naInk.Length <> 3 AndAlso sw.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(500)
            For Each sNew In If(IO.Directory.Exists(sOutFolder), IO.Directory.GetFiles(sOutFolder, "*.pdf"), {}).Where(Function(s) Not saBefore.Contains(s))
                Try
                    naInk = InkPerPage(sNew)
                    If naInk.Length = 3 Then
                        IO.File.Delete(sNew)
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
        End While
        ' The square covers about 5% of a page (about 1700 of 38610 pixels at 20 dpi).
        Assert.Equal(3, naInk.Length)
        Assert.All(naInk, Sub(n) Assert.InRange(n, 500, 4000))
    End Sub

    <Fact>
    Public Sub MailMetadataAnswersTheDeliveryDate()
        Dim sEml = IO.Path.Combine(m_sFolder, "mail.eml")
        IO.File.WriteAllText(sEml, "From: a@example.com" & vbCrLf & "To: b@example.com" & vbCrLf & "Subject: s" & vbCrLf &
                                   "X-Outlook-MessageDeliveryDate: Mon, 14 Dec 2026 10:00:05 +0000" & vbCrLf & vbCrLf & "body" & vbCrLf)
        Dim de As New GetInfo_DataExchange With {.sFile = sEml, .nMode = EGetInfoMode.GetFileMetadata}
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.GetDocInfo(de))
        Dim m As FileMetadataMSG = Assert.IsType(Of FileMetadataMSG)(Assert.Single(de.metadataList))
        Assert.Equal("Mon, 14 Dec 2026 10:00:05 +0000", m.info("MSG.MessageDeliveryTime").Trim())
    End Sub

End Class
