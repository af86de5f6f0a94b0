Imports Xunit

Public Class RangeTests

    <Fact>
    Sub AddReadsListsOpenEndsAndAllAndSkipsNames()
        Dim oRanges As New CRangesCollection
        oRanges.Add("1-5,22-32,9,7-,all,Finance,Mark-up")
        Assert.Equal(5, oRanges.GetItemsQuantity())
        ' Each item keeps its bounds as m_nFirst and m_nLast; a single number such as 9 gives both
        ' bounds the same value.
        Assert.Equal({1, 5}, {oRanges.GeItem(0).m_nFirst, oRanges.GeItem(0).m_nLast})
        Assert.Equal({22, 32}, {oRanges.GeItem(1).m_nFirst, oRanges.GeItem(1).m_nLast})
        Assert.Equal({9, 9}, {oRanges.GeItem(2).m_nFirst, oRanges.GeItem(2).m_nLast})
        ' An open end such as "7-" keeps its start and stores -1 as the last bound.
        Assert.Equal({7, -1}, {oRanges.GeItem(3).m_nFirst, oRanges.GeItem(3).m_nLast})
        Assert.Equal({0, -1}, {oRanges.GeItem(4).m_nFirst, oRanges.GeItem(4).m_nLast})

        Dim oWordRanges As New WordHelper.CWordRangesCollection
        oWordRanges.Add("all,3")
        ' Word ranges hold their bounds as strings, but "all" and single numbers follow the same
        ' 0/-1 and equal-bounds rules as CRange.
        Assert.Equal({"0", "-1"}, {oWordRanges.GeItem(0).m_sFirst, oWordRanges.GeItem(0).m_sLast})
        Assert.Equal({"3", "3"}, {oWordRanges.GeItem(1).m_sFirst, oWordRanges.GeItem(1).m_sLast})
    End Sub

    <Fact>
    Sub IntersectionClipsOpenEndsAndMissesApartRanges()
        ' The overlap of 8-20 and 1-10 is 8-10, and Length counts both ends: 10 - 8 + 1 = 3.
        Dim oClipped As CRange = New CRange(8, 20).IntersectionWith(New CRange(1, 10))
        Assert.Equal({8, 10, 3}, {oClipped.m_nFirst, oClipped.m_nLast, oClipped.Length})
        ' An "all" range (0 to -1) clipped by 1-10 takes the other range's bounds as they are.
        Dim oOpen As CRange = New CRange(0, -1).IntersectionWith(New CRange(1, 10))
        Assert.Equal({1, 10}, {oOpen.m_nFirst, oOpen.m_nLast})
        ' When both sides are open-ended, the result stays open with -1 as its last bound.
        Assert.Equal(-1, New CRange(7, -1).IntersectionWith(New CRange(3, -1)).m_nLast)
        ' An open range starting at 12 lies wholly above 10, so there is no overlap and the result
        ' is Nothing.
        Assert.Null(New CRange(12, -1).IntersectionWith(New CRange(1, 10)))
        Assert.Null(New CRange(1, 2).IntersectionWith(New CRange(3, 4)))

        Dim oWord As WordHelper.CWordRange = New WordHelper.CWordRange("0", "-1").IntersectionWith(New WordHelper.CWordRange("1", "4"))
        Assert.Equal({"1", "4"}, {oWord.m_sFirst, oWord.m_sLast})
        ' Length is computed from the string bounds "1" to "4": 4 - 1 + 1 = 4.
        Assert.Equal(4, oWord.Length)
        Assert.Null(New WordHelper.CWordRange("5", "6").IntersectionWith(New WordHelper.CWordRange("1", "4")))
    End Sub

    <Fact>
    Sub MembershipCountsBoundsAndOpenEnds()
        Dim oRanges As New CRangesCollection
        oRanges.Add("2-3,9-")
        ' 1 is below the first range, and 4 falls in the gap between 3 and 9.
        Assert.False(oRanges.IsItemInCollection(1))
        Assert.True(oRanges.IsItemInCollection(2))
        Assert.True(oRanges.IsItemInCollection(3))
        Assert.False(oRanges.IsItemInCollection(4))
        ' 100 counts as a member because the open end "9-" has no upper bound.
        Assert.True(oRanges.IsItemInCollection(100))
    End Sub

End Class
