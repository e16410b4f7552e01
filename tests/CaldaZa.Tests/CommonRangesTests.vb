Public Class CommonRangesTests
    <Fact>
    Public Sub OpenEndedRangeOverlapsAClosedOne()
        Assert.Equal("5-10", New CRange(1, 10).IntersectionWith(New CRange(5, -1))?.ToString())
        Assert.Equal("5-9", New CRange(1, 10).IntersectionWith(New CRange(5, -2))?.ToString())
    End Sub

    <Fact>
    Public Sub PagesNumberedFromZeroAreAllSelected()
        Assert.Equal(10, CCommon.CalculateTotalPagesQuantity(10, "all", 0))
        Assert.Equal(0, CCommon.GetPagesListFromRanges(10, "all", False, ITaskProc.EPageRangeSelection.All, 0).First())
        Assert.Equal("0", CCommon.GetAdoptedPageRange("last", 1, 0))
    End Sub

    <Fact>
    Public Sub LastFollowedByASpaceIsTheLastPage()
        Assert.Equal("1,10", CCommon.GetAdoptedPageRange("1,last ", 10, 1))
    End Sub

    <Fact>
    Public Sub ConsoleRunThatOutlastsTheTimeoutIsNoSuccess()
        Assert.Equal(3, CCommon.CallExecutable("/bin/sh", "-c ""exit 3""", True, 5000))
        Assert.NotEqual(0, CCommon.CallExecutable("/bin/sh", "-c ""sleep 2""", True, 200))
    End Sub

    <Fact>
    Public Sub ClearFolderEmptiesTheFolder()
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "CommonRangesTests_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sDir)
        IO.File.WriteAllText(IO.Path.Combine(sDir, "a.txt"), "a")
        CFileTools.ClearFolder(sDir)
        Assert.Empty(IO.Directory.GetFiles(sDir))
        IO.Directory.Delete(sDir, True)
    End Sub
End Class
