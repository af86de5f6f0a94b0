''' <summary>
''' Arithmetic helpers shared by the helpers.
''' </summary>
Public Class CMath

    Public Shared Function Maximum(ByVal a As Long, ByVal b As Long) As Long
        If a > b Then
            Return a
        End If
        Return b
    End Function

End Class
