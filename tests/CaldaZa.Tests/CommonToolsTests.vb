Public Class CommonToolsTests
    <Fact>
    Public Sub ConsoleRunThatOutlastsTheTimeoutIsNoSuccess()
        Assert.Equal(3, CCommon.CallExecutable("/bin/sh", "-c ""exit 3""", True, 5000))
        Assert.NotEqual(0, CCommon.CallExecutable("/bin/sh", "-c ""sleep 2""", True, 200))
    End Sub

    <Fact>
    Public Sub ClearFolderEmptiesTheFolder()
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "CommonToolsTests_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sDir)
        IO.File.WriteAllText(IO.Path.Combine(sDir, "a.txt"), "a")
        CFileTools.ClearFolder(sDir)
        Assert.Empty(IO.Directory.GetFiles(sDir))
        IO.Directory.Delete(sDir, True)
    End Sub
End Class
