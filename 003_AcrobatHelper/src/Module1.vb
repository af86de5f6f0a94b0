Module Module1

    ''' <summary>
    ''' STA thread for the COM calls to Acrobat.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim acrobatFile As New CAcrobatProcessor

        If acrobatFile.AcrobatHelperLoadCMD() Then
            acrobatFile.CloseHelperApp(acrobatFile.ProcessAcrobatFile())
        Else
            acrobatFile.CloseHelperApp(False)
        End If
    End Sub

End Module
