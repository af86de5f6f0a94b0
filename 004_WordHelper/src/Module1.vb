Module Module1

    ''' <summary>
    ''' STA thread for the COM calls to Word.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim wordFile As New CWordProcessor

        If wordFile.WordHelperLoadCMD() Then
            wordFile.CloseHelperApp(wordFile.ProcessWordFile())
        End If

        ' Also reached after a successful run, with False.
        wordFile.CloseHelperApp(False)
    End Sub

End Module
