Public Class RangesOperationsTests
    <Fact>
    Public Sub NegativeEndCountsFromTheOtherRangesEnd()
        Dim r = New CaldaZa.CRange(3, -2).IntersectionWith(New CaldaZa.CRange(1, 10))

        Assert.Equal("3-9", r.ToString())
    End Sub
End Class
