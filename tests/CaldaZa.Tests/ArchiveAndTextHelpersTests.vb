''' <summary>
''' The SharpCompress helper's password loop and the TEXT helper's line breaking, through CTaskProc.
''' </summary>
Public Class ArchiveAndTextHelpersTests
    Implements IDisposable

    Private ReadOnly m_sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cza-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_TaskProc As New CTaskProc()

    Public Sub New()
        IO.Directory.CreateDirectory(m_sFolder)
        m_TaskProc.Init(New CGlobalSettings With {.m_sTempFolderPath = m_sFolder})
        With m_TaskProc.LoadingSettings
            .SetValue("TEXT.PaperSize", New Drawing.Printing.PaperSize("A4", 827, 1169))
            .SetValue("TEXT.PageMargins", New CPageMargins(40, 30, 40, 30))
            .SetValue("TEXT.FontSize", 10D)
            .SetValue("TEXT.Color", Drawing.Color.Black)
            .SetValue("TEXT.LineSpacing", 0.15D)
            .SetValue("TEXT.LogFont", New CLogFont With {.sFaceName = "Courier New"})
            .SetValue("TEXT.CodePage", -1)
        End With
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_TaskProc.Release()
        IO.Directory.Delete(m_sFolder, True)
    End Sub

    <Fact>
    Public Sub EncryptedZipIsExtractedWithTheSecondPassword()
        ' s.txt ("secret content" and a line feed), made by "zip -P right".
        Dim sZip = IO.Path.Combine(m_sFolder, "enc.zip")
        IO.File.WriteAllBytes(sZip, Convert.FromBase64String(
            "UEsDBAoACQAAAAEtkV0wYRUXGwAAAA8AAAAFABwAcy50eHRVVAkAA7J1I2uydSNrdXgLAAEEAAAAAAQAAAAAm3vcXVuXisyJgjOX/OnIQzKaVbdkNjeSV2UXUEsHCDBhFRcbAAAADwAAAFBLAQIeAwoACQAAAAEtkV0wYRUXGwAAAA8AAAAFABgAAAAAAAEAAACkgQAAAABzLnR4dFVUBQADsnUja3V4CwABBAAAAAAEAAAAAFBLBQYAAAAAAQABAEsAAABqAAAAAAA="))
        Dim de As New Extract_DataExchange With {.sFile = sZip, .sOutFolder = IO.Path.Combine(m_sFolder, "out"), .helperID = EHelperID.SharpCompress}
        de.saAttachmentFilesIncludeMasks.Add("*")
        de.saPassword.Add("wrong")
        de.saPassword.Add("right")
        de.mw.srcFilepath = sZip
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ExtractEmbeddedFiles(de))
        Assert.Equal("secret content" & vbLf, IO.File.ReadAllText(Assert.Single(de.saExtractedFilesList).m_sFileName))
        ' Nothing is left of the attempt with the wrong password.
        Assert.Equal({"s.txt"}, IO.Directory.GetFiles(IO.Path.Combine(m_sFolder, "out")).Select(Function(f) IO.Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub LongWordKeepsAllItsCharactersWhenBroken()
        Dim sWord = String.Concat(Enumerable.Repeat("abcdefghijklmnopqrstuvwxyz0123456789", 8))
        Dim sText = IO.Path.Combine(m_sFolder, "word.txt")
        IO.File.WriteAllText(sText, sWord)
        Dim de As New Convert_DataExchange With {.sFile = sText, .helperID = EHelperID.TEXT,
                                                 .SaveSettings = New CPDFSaveSettings With {.sOutFolder = IO.Path.Combine(m_sFolder, "out")}}
        de.mw.srcFilepath = sText
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_Ok, m_TaskProc.ConvertFile(de))
        Using doc = UglyToad.PdfPig.PdfDocument.Open(Assert.Single(de.saOutFilesList).m_sFileName)
            Dim saLines = doc.GetPage(1).GetWords().Select(Function(w) w.Text).ToArray()
            Assert.True(saLines.Length > 1)
            Assert.Equal(sWord, String.Concat(saLines))
        End Using
    End Sub
End Class
