''' <summary>
''' CABCHelper's conversion through CTaskProc with ABCpdf on, when its text-to-curves step fails.
''' </summary>
Public Class ABCHelperTests
    Implements IDisposable

    Private ReadOnly m_sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cza-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_TaskProc As New CTaskProc()

    Public Sub New()
        IO.Directory.CreateDirectory(m_sFolder)
        m_TaskProc.Init(New CGlobalSettings With {.m_bUseABC = True, .m_sTempFolderPath = m_sFolder})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_TaskProc.Release()
        IO.Directory.Delete(m_sFolder, True)
    End Sub

    <Fact>
    Public Sub FailedTextToCurvesIsReportedAndWritesNoPdf()
        ' The ABCpdf stand-in can't vectorize text, so each text-to-curves conversion fails.
        Dim sPdf = IO.Path.Combine(m_sFolder, "a.pdf")
        Using doc As New PdfSharp.Pdf.PdfDocument()
            doc.AddPage()
            doc.Save(sPdf)
        End Using
        Dim de As New Convert_DataExchange With {.sFile = sPdf, .helperID = EHelperID.ABCPDF,
            .SaveSettings = New CPDFSaveSettings With {.sOutFolder = IO.Path.Combine(m_sFolder, "out"), .bText2Curves = True}}
        de.mw.srcFilepath = sPdf
        de.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(ERetCode.rc_FileConvertingFailed, m_TaskProc.ConvertFile(de))
        Assert.Empty(de.saOutFilesList)
    End Sub

End Class
