Module Module1

    ''' <summary>
    ''' STA thread for the COM calls to Acrobat.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim acrobatFile As New CAcrobatProcessor

        If acrobatFile.AcrobatHelperLoadCMD() Then
            acrobatFile.CloseHelperApp(acrobatFile.ProcessAcrobatFile())
        End If

        ' Also reached after a successful run, with False.
        acrobatFile.CloseHelperApp(False)
    End Sub

End Module
