''' <summary>
''' Reads "-name value" pairs from the command line as Environment.GetCommandLineArgs() gives
''' it, the program path first. A name with no value after it counts as given.
''' </summary>
Public Class CCmdLineParser

    Private m_saArgs() As String
    Private m_Features As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal saArgs() As String)
        m_saArgs = saArgs
        Dim i As Integer = 1
        While i < saArgs.Length
            If IsFeatureName(saArgs(i)) Then
                If i + 1 < saArgs.Length AndAlso Not IsFeatureName(saArgs(i + 1)) Then
                    m_Features(saArgs(i)) = saArgs(i + 1)
                    i += 1
                Else
                    m_Features(saArgs(i)) = Nothing
                End If
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' A name starts with "-"; a negative number is a value.
    ''' </summary>
    Private Function IsFeatureName(ByVal sArg As String) As Boolean
        Return sArg.StartsWith("-") And Not IsNumeric(sArg)
    End Function

    Public Function GetFeatureValue(ByVal sName As String, ByVal sDefault As String) As String
        Dim sValue As String = Nothing
        If m_Features.TryGetValue(sName, sValue) AndAlso Not IsNothing(sValue) Then
            Return sValue
        End If
        Return sDefault
    End Function

    ''' <summary>
    ''' true/1/yes and false/0/no; a name given without a value is True.
    ''' </summary>
    Public Function GetBooleanFeatureValue(ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        If Not m_Features.ContainsKey(sName) Then
            Return bDefault
        End If
        Select Case GetFeatureValue(sName, "true").ToLower()
            Case "true", "1", "yes"
                Return True
            Case "false", "0", "no"
                Return False
        End Select
        Return bDefault
    End Function

    Public Function GetIntegerFeatureValue(ByVal sName As String, ByVal nDefault As Integer) As Integer
        Dim nValue As Integer
        If Integer.TryParse(GetFeatureValue(sName, ""), nValue) Then
            Return nValue
        End If
        Return nDefault
    End Function

    Public Function GetCommandLine() As String
        Return String.Join(" ", m_saArgs)
    End Function

    Public Function GetFeaturesList() As String
        Dim sList As String = ""
        For Each oFeature As KeyValuePair(Of String, String) In m_Features
            sList &= oFeature.Key & " = '" & oFeature.Value & "'<br>" & vbCrLf
        Next
        Return sList
    End Function

End Class
