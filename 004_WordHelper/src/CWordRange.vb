''' <summary>
''' A range of pages with string bounds, as Word takes them. A negative m_sLast is an open end.
''' </summary>
Public Class CWordRange

    Public m_sFirst As String
    Public m_sLast As String

    Public Sub New(ByVal sFirst As String, ByVal sLast As String)
        m_sFirst = sFirst
        m_sLast = sLast
    End Sub

    Public Function Length() As Integer
        Return New CRange(m_sFirst, m_sLast).Length()
    End Function

    ''' <summary>
    ''' The common part of both ranges, or Nothing when they don't meet.
    ''' </summary>
    Public Function IntersectionWith(ByVal oRange As CWordRange) As CWordRange
        Dim oResult As CRange = New CRange(m_sFirst, m_sLast).IntersectionWith(New CRange(oRange.m_sFirst, oRange.m_sLast))
        If IsNothing(oResult) Then
            Return Nothing
        End If
        Return New CWordRange(oResult.m_nFirst, oResult.m_nLast)
    End Function

End Class
