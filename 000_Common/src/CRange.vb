''' <summary>
''' A range of numbers from m_nFirst to m_nLast. A negative m_nLast is an open end.
''' </summary>
Public Class CRange

    Public m_nFirst As Integer
    Public m_nLast As Integer

    Public Sub New(ByVal nFirst As Integer, ByVal nLast As Integer)
        m_nFirst = nFirst
        m_nLast = nLast
    End Sub

    Public Function Length() As Integer
        Return m_nLast - m_nFirst + 1
    End Function

    ''' <summary>
    ''' The common part of both ranges, or Nothing when they don't meet.
    ''' </summary>
    Public Function IntersectionWith(ByVal oRange As CRange) As CRange
        Dim nFirst As Integer = CMath.Maximum(m_nFirst, oRange.m_nFirst)
        Dim nLast As Integer = m_nLast
        If 0 > nLast Or (0 <= oRange.m_nLast And oRange.m_nLast < nLast) Then
            nLast = oRange.m_nLast
        End If
        If 0 <= nLast And nFirst > nLast Then
            Return Nothing
        End If
        Return New CRange(nFirst, nLast)
    End Function

End Class
