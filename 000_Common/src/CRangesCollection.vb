''' <summary>
''' Ranges read from text such as "1-5,22-32,9". "all" is 0 to -1 and "7-" is 7 to -1; items
''' that are no numbers are skipped.
''' </summary>
Public Class CRangesCollection

    Private m_Ranges As New List(Of CRange)

    Public Sub Add(ByVal sRanges As String)
        For Each sItem As String In sRanges.Split(","c)
            Dim saBounds() As String = sItem.Trim().Split("-"c)
            Dim nFirst As Integer, nLast As Integer
            ' "all" counts only when it stands alone; "all-5" splits into two parts, and TryParse
            ' then rejects "all", so the item is skipped.
            If saBounds(0).ToLower() = "all" And saBounds.Length = 1 Then
                m_Ranges.Add(New CRange(0, -1))
            ElseIf Integer.TryParse(saBounds(0), nFirst) Then
                If saBounds.Length = 1 Then
                    m_Ranges.Add(New CRange(nFirst, nFirst))
                ElseIf saBounds.Length = 2 And saBounds(1).Trim() = "" Then
                    m_Ranges.Add(New CRange(nFirst, -1))
                ElseIf saBounds.Length = 2 And Integer.TryParse(saBounds(1), nLast) Then
                    m_Ranges.Add(New CRange(nFirst, nLast))
                End If
            End If
        Next
    End Sub

    Public Function GetItemsQuantity() As Integer
        Return m_Ranges.Count
    End Function

    Public Function GeItem(ByVal nIndex As Integer) As CRange
        Return m_Ranges(nIndex)
    End Function

    Public Function IsItemInCollection(ByVal nItem As Integer) As Boolean
        For Each oRange As CRange In m_Ranges
            ' A range from 7 to -1 holds 7 and 1000 but not 6.
            If nItem >= oRange.m_nFirst And (0 > oRange.m_nLast Or nItem <= oRange.m_nLast) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
