''' <summary>
''' Hosts CaldaZa for one request, as the task process does: Init a CTaskProc, send the request
''' named on the command line for the file given, print the return code and the results, Release.
''' </summary>
Module Program

    Private Const Usage As String =
        "usage: CaldaZaExample info <file> [GetPages,GetEmbeddedFilesList,GetFileTypeByExt,...]" & vbLf &
        "       CaldaZaExample convert <file> <helper> <out folder> [pdf|text|xml|png|...]" & vbLf &
        "       CaldaZaExample extract <file> <helper> <out folder>" & vbLf &
        "       CaldaZaExample print <file> <helper> [printer]" & vbLf &
        "helper: an EHelperID name (TEXT, ABCPDF, SharpCompress, Rebex, XML, ...)"

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 OrElse (args(0) <> "info" AndAlso args.Length < 3) Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        ' Paths go to CaldaZa in the host's form: separated by backslashes (CFileTools splits names
        ' on "\" only), from this machine's root "/" where Windows has its drive ("/tmp\a.pdf" for
        ' "C:\tmp\a.pdf", so a file URI can still be made of it); MONO_IOMAP=all maps them back.
        Dim sFile As String = HostPath(args(1))
        Dim helper As EHelperID = Nothing
        If args(0) <> "info" Then helper = [Enum].Parse(GetType(EHelperID), args(2), True)
        Dim sArg As String = If(args.Length > 3, args(3), Nothing)

        Dim tp As New CTaskProc()
        ' The ABCpdf plug-in is on, as the task process turns it on when it is installed; programs
        ' are waited for as long as the task process waits (its default timeout, 5 minutes); the log
        ' goes where CALDAZA_LOG says (none without it).
        tp.Init(New CGlobalSettings With {.m_bUseABC = True, .nTimeoutInMilliseconds = 300000,
                                          .m_sLogFilePath = Environment.GetEnvironmentVariable("CALDAZA_LOG")})
        ' The host's loading settings, with the task process's defaults: text pages A4 with margins
        ' in 1/100 inch, 10-point Courier New, line spacing 0.15 of the font size, the file's code
        ' page; HTML and mail pages A4 (inches), no HTML or CAD margins; CAD's default worksheet, A4
        ' at most; 4 x 6 in labels at 8 dots/mm from the label service on this machine.
        With tp.LoadingSettings
            .SetValue("TEXT.PaperSize", New Drawing.Printing.PaperSize("A4", 827, 1169))
            .SetValue("TEXT.PageMargins", New CPageMargins(40, 30, 40, 30))
            .SetValue("TEXT.FontSize", 10D)
            .SetValue("TEXT.Color", Drawing.Color.Black)
            .SetValue("TEXT.LineSpacing", 0.15D)
            .SetValue("TEXT.LogFont", New CLogFont With {.sFaceName = "Courier New"})
            .SetValue("TEXT.CodePage", -1)
            .SetValue("PDF.DrawAnnotations", True)
            .SetValue("PDF.FromHtmlPageSize", New CPageSize With {.width = 8.27D, .height = 11.69D})
            .SetValue("PDF.FromMailPageSize", New CPageSize With {.width = 8.27D, .height = 11.69D})
            .SetValue("HTML.PageMargins", New CPageMargins(0, 0, 0, 0))
            .SetValue("CAD.PageMargins", New CPageMargins(0, 0, 0, 0))
            .SetValue("CAD.WorksheetName", "*default*")
            .SetValue("CAD.SplitWorksheets", False)
            .SetValue("CAD.SkipModelView", False)
            .SetValue("CAD.DefaultLineWeight", -1)
            .SetValue("CAD.PaperSizeLimit", New Drawing.Printing.PaperSize("A4", 827, 1169))
            .SetValue("DOC.UpdateFields", False)
            .SetValue("DOC.SkipComments", False)
            .SetValue("DOC.HideRevisions", False)
            .SetValue("DOC.MarkupMode", EDOCMarkupMode.AsIs)
            .SetValue("PCL.LinesPerPage", 0)
            .SetValue("ZPL.ServiceUrl", "http://127.0.0.1:8089/v1/printers/")
            .SetValue("ZPL.dpmm", 8)
            .SetValue("ZPL.Width", 101.6D)
            .SetValue("ZPL.Height", 152.4D)
            .SetValue("ZPL.ProxyHost", "")
            .SetValue("ZPL.ProxyPort", 0)
            ' GhostPCL where the task process looks for it, if it is there.
            Dim sGhostPCL As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "thirdparty", "pcl", "gpcl6win32.exe")
            If IO.File.Exists(sGhostPCL) Then .SetValue("PCL.GhostPCLPath", sGhostPCL)
        End With
        Dim rc As ERetCode
        Try
            Select Case args(0)
                Case "info"
                    Dim de As New GetInfo_DataExchange With {.sFile = sFile,
                        .nMode = [Enum].Parse(GetType(EGetInfoMode), If(args.Length > 2, args(2), "GetPages"))}
                    rc = tp.GetDocInfo(de)
                    Console.WriteLine("rc = " & rc.ToString())
                    Console.WriteLine("pages = " & de.nPages & ", colour pages = " & de.nColorPages & ", gray pages = " & de.nGrayPages & ", sheets = " & de.nPaperSheets & ", type = " & de.nFileType.ToString())
                    PrintFiles("embedded", de.saEmbeddedFilesList)
                    For Each m As FileMetadataMSG In de.metadataList.OfType(Of FileMetadataMSG)()
                        For Each kv In m.info
                            Console.WriteLine("metadata: " & kv.Key & " = " & kv.Value)
                        Next
                    Next

                Case "convert"
                    ' The target format names its save settings class: pdf -> CPDFSaveSettings.
                    Dim sFormat As String = If(args.Length > 4, args(4), "pdf").ToUpperInvariant()
                    Dim ss As Object = Activator.CreateInstance(GetType(CSaveSettings).Assembly.GetType("CaldaZa.ITaskProc.C" & sFormat & "SaveSettings", True))
                    ss.sOutFolder = HostPath(sArg)
                    ' Raster output at the task process's default resolution (RasterizationResolution).
                    If ss.GetType().GetField("nResolution") IsNot Nothing Then ss.nResolution = 300
                    Dim de As New Convert_DataExchange With {.sFile = sFile, .helperID = helper, .SaveSettings = ss}
                    ' Output files are named after the source, as the task process's template gives.
                    de.mw.srcFilepath = sFile
                    de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
                    rc = tp.ConvertFile(de)
                    Console.WriteLine("rc = " & rc.ToString())
                    PrintFiles("written", de.saOutFilesList)

                Case "extract"
                    Dim de As New Extract_DataExchange With {.sFile = sFile, .helperID = helper, .sOutFolder = HostPath(sArg)}
                    de.saAttachmentFilesIncludeMasks.Add("*")
                    ' Extracted files keep their own names, as the task process's template gives.
                    de.mw.srcFilepath = sFile
                    de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
                    rc = tp.ExtractEmbeddedFiles(de)
                    Console.WriteLine("rc = " & rc.ToString())
                    PrintFiles("extracted", de.saExtractedFilesList)

                Case "print"
                    ' Without a printer name the system's default printer prints.
                    Dim de As New Print_DataExchange With {.sFile = sFile, .helperID = helper, .bStartNewPrintSession = True}
                    de.PrintSettings.sPrinterName = sArg
                    de.mw.srcFilepath = sFile
                    rc = tp.PrintFile(de)
                    Console.WriteLine("rc = " & rc.ToString())
                    Console.WriteLine("printed pages = " & de.nPrintedPages)

                Case Else
                    Console.Error.WriteLine(Usage)
                    Return 2
            End Select
        Finally
            tp.Release()
        End Try
        Return If(rc = ERetCode.rc_Ok, 0, 1)
    End Function

    Private Function HostPath(ByVal sPath As String) As String
        Return "/" & IO.Path.GetFullPath(sPath).Substring(1).Replace("/"c, "\"c)
    End Function

    Private Sub PrintFiles(ByVal sWhat As String, ByVal files As List(Of CFileData))
        For Each f As CFileData In files
            Console.WriteLine(sWhat & ": " & f.m_sFileName & " (" & f.m_nFileSize & " bytes)")
        Next
    End Sub

End Module
