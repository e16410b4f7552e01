''' <summary>
''' The OpenOffice helper through CTaskProc, reaching its program's stand-in by CreateObject.
''' </summary>
Public Class OpenOfficeHelperTests
    Implements IDisposable

    Private ReadOnly m_sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "czo-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_TaskProc As New CTaskProc()

    Public Sub New()
        IO.Directory.CreateDirectory(m_sFolder)
        m_TaskProc.Init(New CGlobalSettings With {.m_sTempFolderPath = m_sFolder})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_TaskProc.Release()
        IO.Directory.Delete(m_sFolder, True)
    End Sub

    <Fact>
    Public Sub ConvertsATextFileToRtf()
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
