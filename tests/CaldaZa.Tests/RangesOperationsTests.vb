Public Class RangesOperationsTests
    <Fact>
    Public Sub NegativeEndCountsFromTheOtherRangesEnd()
        Dim r = New CaldaZa.CRange(3, -2).IntersectionWith(New CaldaZa.CRange(1, 10))

        Assert.Equal("3-9", r.ToString())
    End Sub

    <Fact>
    Public Sub OpenEndedRangeOverlapsAClosedOne()
        Assert.Equal("5-10", New CaldaZa.CRange(1, 10).IntersectionWith(New CaldaZa.CRange(5, -1))?.ToString())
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
End Class
