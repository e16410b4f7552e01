''' <summary>
''' The helpers that drive a host program, through CTaskProc on files made here, each reaching its
''' program's stand-in by CreateObject: Word (Office), Outlook (mail), Visio (drawing), OpenOffice.
''' </summary>
Public Class HostProgramsTests
    Implements IDisposable

    Private ReadOnly m_sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "czh-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_TaskProc As New CTaskProc()

    Public Sub New()
        IO.Directory.CreateDirectory(m_sFolder)
        m_TaskProc.Init(New CGlobalSettings With {.m_sTempFolderPath = m_sFolder})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_TaskProc.Release()
        IO.Directory.Delete(m_sFolder, True)
    End Sub

    ''' <summary>A zip package of the parts given as name, text, name, text...</summary>
    Private Function MakePackage(ByVal sName As String, ParamArray saParts As String()) As String
        Dim sFile = IO.Path.Combine(m_sFolder, sName)
        Using zip As New IO.Compression.ZipArchive(IO.File.Create(sFile), IO.Compression.ZipArchiveMode.Create)
            For i = 0 To saParts.Length - 1 Step 2
                Using w As New IO.StreamWriter(zip.CreateEntry(saParts(i)).Open())
                    w.Write(saParts(i + 1))
                End Using
            Next
        End Using
        Return sFile
    End Function

    Private Function CountPages(ByVal sFile As String) As Integer
        Dim de As New GetInfo_DataExchange With {.sFile = sFile, .nMode = EGetInfoMode.GetPages}
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.GetDocInfo(de))
        Return de.nPages
    End Function

    ''' <summary>The page texts of the PDF the helper writes.</summary>
    Private Function ConvertToPdf(ByVal sFile As String, ByVal helper As EHelperID) As String()
        Dim de As New Convert_DataExchange With {.sFile = sFile, .helperID = helper, .SaveSettings = New CPDFSaveSettings With {.sOutFolder = IO.Path.Combine(m_sFolder, "out")}}
        de.mw.srcFilepath = sFile
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ConvertFile(de))
        Using doc = UglyToad.PdfPig.PdfDocument.Open(Assert.Single(de.saOutFilesList).m_sFileName)
            Return doc.GetPages().Select(Function(p) p.Text).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub WordCountsAndConvertsADocument()
        Dim sDocx = MakePackage("report.docx",
            "word/document.xml", "<w:document xmlns:w='http://schemas.openxmlformats.org/wordprocessingml/2006/main'><w:body>" &
                String.Concat(Enumerable.Range(1, 4).Select(Function(i) "<w:p><w:r><w:t>Paragraph " & i & "</w:t></w:r></w:p>")) & "</w:body></w:document>",
            "docProps/app.xml", "<Properties xmlns='http://schemas.openxmlformats.org/officeDocument/2006/extended-properties'><Pages>2</Pages></Properties>")
        ' The pages the file records.
        Assert.Equal(2, CountPages(sDocx))
        Assert.Equal({"Paragraph 1Paragraph 2", "Paragraph 3Paragraph 4"}, ConvertToPdf(sDocx, EHelperID.Word))
    End Sub

    <Fact>
    Public Sub OutlookCountsAndConvertsAMail()
        Dim sEml = IO.Path.Combine(m_sFolder, "mail.eml")
        IO.File.WriteAllText(sEml, "From: a@example.org" & vbCrLf & "Subject: Numbers" & vbCrLf & vbCrLf & "The body." & vbCrLf)
        ' Outlook saves the mail for Word, which counts and converts it.
        Assert.Equal(1, CountPages(sEml))
        Dim sPage As String = Assert.Single(ConvertToPdf(sEml, EHelperID.Outlook))
        Assert.Contains("Subject: Numbers", sPage)
        Assert.EndsWith("The body.", sPage)
    End Sub

    <Fact>
    Public Sub VisioCountsAndPrintsForegroundPages()
        Const sNs As String = "xmlns='http://schemas.microsoft.com/office/visio/2012/main' xmlns:r='http://schemas.openxmlformats.org/officeDocument/2006/relationships'"
        Dim sVsdx = MakePackage("plan.vsdx",
            "visio/pages/pages.xml", "<Pages " & sNs & "><Page Name='A'/><Page Name='B'/><Page Name='Back' Background='1'/></Pages>")
        Assert.Equal(2, CountPages(sVsdx))

        Dim de As New Print_DataExchange With {.sFile = sVsdx, .helperID = EHelperID.Visio, .bStartNewPrintSession = True}
        de.PrintSettings.sPrinterName = "PDF"
        de.PrintSettings.nCopies = 2
        de.mw.srcFilepath = sVsdx
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.PrintFile(de))
        Assert.Equal(4, de.nPrintedPages)
    End Sub

    <Fact>
    Public Sub OpenOfficeConvertsATextFileToRtf()
        Dim sFile = IO.Path.Combine(m_sFolder, "notes.txt")
        IO.File.WriteAllText(sFile, "First line" & vbLf & "Second line" & vbLf)
        Dim de As New Convert_DataExchange With {.sFile = sFile, .helperID = EHelperID.OpenOffice, .SaveSettings = New CRTFSaveSettings With {.sOutFolder = IO.Path.Combine(m_sFolder, "out")}}
        de.mw.srcFilepath = sFile
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        ' The suite is told the RTF filter; with none it would store its own format.
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ConvertFile(de))
        Assert.StartsWith("{\rtf1", IO.File.ReadAllText(Assert.Single(de.saOutFilesList).m_sFileName))
    End Sub
End Class
