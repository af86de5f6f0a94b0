Module Module1

    ''' <summary>
    ''' STA thread for the COM calls to Word.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim wordFile As New CWordProcessor

        If wordFile.WordHelperLoadCMD() Then
            wordFile.CloseHelperApp(wordFile.ProcessWordFile())
        Else
            wordFile.CloseHelperApp(False)
        End If
    End Sub

End Module
