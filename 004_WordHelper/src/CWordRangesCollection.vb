''' <summary>
''' Page ranges read as CRangesCollection reads them, kept with string bounds: "all" is "0" to
''' "-1".
''' </summary>
Public Class CWordRangesCollection

    Private m_Ranges As New List(Of CWordRange)

    Public Sub Add(ByVal sRanges As String)
        Dim oRanges As New CRangesCollection
        oRanges.Add(sRanges)
        For i As Integer = 0 To oRanges.GetItemsQuantity() - 1
            m_Ranges.Add(New CWordRange(oRanges.GeItem(i).m_nFirst, oRanges.GeItem(i).m_nLast))
        Next
    End Sub

    Public Function GetItemsQuantity() As Integer
        Return m_Ranges.Count
    End Function

    Public Function GeItem(ByVal nIndex As Integer) As CWordRange
        Return m_Ranges(nIndex)
    End Function

End Class
