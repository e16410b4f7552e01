''' <summary>
''' CaldaZa's jobs on archives and mail through CTaskProc, as the program joins them: the
''' helpers run on SharpCompress and on the stand-in in stubs/Rebex.Mail.
''' </summary>
Public Class OutsideLibrariesTests
    Implements IDisposable

    ' Paths are written as the program writes them, with backslashes (MONO_IOMAP=all maps them).
    Private ReadOnly m_sFolder As String = IO.Path.GetTempPath().TrimEnd("/"c) & "\czt-" & Guid.NewGuid().ToString("N")
    Private ReadOnly m_TaskProc As New CaldaZa.CTaskProc()

    Public Sub New()
        IO.Directory.CreateDirectory(m_sFolder)
        m_TaskProc.Init(New CaldaZa.ITaskProc.CGlobalSettings With {.m_sTempFolderPath = m_sFolder, .m_sLogFilePath = InFolder("log.txt")})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_TaskProc.Release()
        IO.Directory.Delete(m_sFolder, True)
    End Sub

    Private Function InFolder(sName As String) As String
        Return m_sFolder & "\" & sName
    End Function

    Private Function ListEmbedded(sFile As String, ByRef list As List(Of CaldaZa.ITaskProc.CFileData)) As CaldaZa.ERetCode
        Dim de As New CaldaZa.ITaskProc.GetInfo_DataExchange() With {.sFile = sFile, .nMode = CaldaZa.ITaskProc.EGetInfoMode.GetEmbeddedFilesList}
        Dim rc = m_TaskProc.GetDocInfo(de)
        list = de.saEmbeddedFilesList
        Return rc
    End Function

    <Fact>
    Public Sub ZipEntriesAreListedAndExtracted()
        Dim sZip = InFolder("a.zip")
        Using fs = IO.File.Create(sZip), w = SharpCompress.Writers.WriterFactory.Open(fs, SharpCompress.Common.ArchiveType.Zip, New SharpCompress.Writers.WriterOptions(SharpCompress.Common.CompressionType.Deflate))
            w.Write("one.txt", New IO.MemoryStream(Text.Encoding.ASCII.GetBytes("first")), Nothing)
            w.Write("docs/two.txt", New IO.MemoryStream(Text.Encoding.ASCII.GetBytes("second!")), Nothing)
        End Using

        Dim list As List(Of CaldaZa.ITaskProc.CFileData) = Nothing
        Assert.Equal(CaldaZa.ERetCode.rc_Ok, ListEmbedded(sZip, list))
        Assert.Equal({"one.txt:5", "docs/two.txt:7"}, list.Select(Function(f) f.m_sFileName & ":" & f.m_nFileSize))

        Dim ex As New CaldaZa.ITaskProc.Extract_DataExchange() With {.sFile = sZip, .sOutFolder = InFolder("out"), .helperID = CaldaZa.ITaskProc.EHelperID.SharpCompress}
        ex.saAttachmentFilesIncludeMasks.Add("*")
        ' The host names extracted files after the entries, as the task process's template does.
        ex.mw.srcFilepath = sZip
        ex.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(CaldaZa.ERetCode.rc_Ok, m_TaskProc.ExtractEmbeddedFiles(ex))
        Assert.Equal({"one.txt:first", "two.txt:second!"}, ex.saExtractedFilesList.Select(Function(f) IO.Path.GetFileName(f.m_sFileName.Replace("\"c, "/"c)) & ":" & IO.File.ReadAllText(f.m_sFileName)))
    End Sub

    <Fact>
    Public Sub EncryptedZipIsExtractedWithTheSecondPassword()
        ' s.txt ("secret content" and a line feed), made by "zip -P right".
        Dim sZip = InFolder("enc.zip")
        IO.File.WriteAllBytes(sZip, Convert.FromBase64String(
            "UEsDBAoACQAAAAEtkV0wYRUXGwAAAA8AAAAFABwAcy50eHRVVAkAA7J1I2uydSNrdXgLAAEEAAAAAAQAAAAAm3vcXVuXisyJgjOX/OnIQzKaVbdkNjeSV2UXUEsHCDBhFRcbAAAADwAAAFBLAQIeAwoACQAAAAEtkV0wYRUXGwAAAA8AAAAFABgAAAAAAAEAAACkgQAAAABzLnR4dFVUBQADsnUja3V4CwABBAAAAAAEAAAAAFBLBQYAAAAAAQABAEsAAABqAAAAAAA="))
        Dim ex As New CaldaZa.ITaskProc.Extract_DataExchange() With {.sFile = sZip, .sOutFolder = InFolder("out"), .helperID = CaldaZa.ITaskProc.EHelperID.SharpCompress}
        ex.saAttachmentFilesIncludeMasks.Add("*")
        ex.saPassword.Add("wrong")
        ex.saPassword.Add("right")
        ex.mw.srcFilepath = sZip
        ex.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(CaldaZa.ERetCode.rc_Ok, m_TaskProc.ExtractEmbeddedFiles(ex))
        Assert.Equal("secret content" & vbLf, IO.File.ReadAllText(Assert.Single(ex.saExtractedFilesList).m_sFileName))
        ' Nothing is left of the attempt with the wrong password.
        Assert.Equal({"s.txt"}, IO.Directory.GetFiles(InFolder("out")).Select(Function(f) IO.Path.GetFileName(f.Replace("\"c, "/"c))))
    End Sub

    <Fact>
    Public Sub DamagedArchiveIsALoadingFailure()
        Dim sZip = InFolder("bad.zip")
        IO.File.WriteAllBytes(sZip, {&H50, &H4B, 3, 4, 9, 9, 9, 9, 0, 0})

        Dim list As List(Of CaldaZa.ITaskProc.CFileData) = Nothing
        Assert.Equal(CaldaZa.ERetCode.rc_FileLoadingFailed, ListEmbedded(sZip, list))
        Assert.Empty(list)
    End Sub

    <Fact>
    Public Sub MailAttachmentsAreListed()
        Dim sEml = InFolder("m.eml")
        IO.File.WriteAllText(sEml, String.Join(vbCrLf, {
            "From: Ann <ann@example.org>", "To: bob@example.org", "Subject: files", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""b1""", "",
            "--b1", "Content-Type: text/plain", "", "see attached",
            "--b1", "Content-Type: text/plain; name=""notes.txt""", "Content-Disposition: attachment; filename=""notes.txt""",
            "Content-Transfer-Encoding: base64", "", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("hello")),
            "--b1", "Content-Type: application/octet-stream", "Content-Disposition: attachment; filename=""data.bin""",
            "Content-Transfer-Encoding: base64", "", Convert.ToBase64String({1, 2, 3, 4, 5, 6, 7, 8}),
            "--b1--", ""}))

        Dim list As List(Of CaldaZa.ITaskProc.CFileData) = Nothing
        Assert.Equal(CaldaZa.ERetCode.rc_Ok, ListEmbedded(sEml, list))
        Assert.Equal({"notes.txt:5", "data.bin:8"}, list.Select(Function(f) f.m_sFileName & ":" & f.m_nFileSize))
    End Sub

    <Fact>
    Public Sub MissingMailIsNotFoundAndMakesNoOutputFolder()
        Dim de As New CaldaZa.ITaskProc.Convert_DataExchange() With {.sFile = InFolder("none.eml"), .helperID = CaldaZa.ITaskProc.EHelperID.Rebex,
                                                                     .SaveSettings = New CaldaZa.ITaskProc.CMSGSaveSettings With {.sOutFolder = InFolder("msg")}}
        Assert.Equal(CaldaZa.ERetCode.rc_FileNotFound, m_TaskProc.ConvertFile(de))
        Assert.False(IO.Directory.Exists(InFolder("msg")))
    End Sub
End Class
