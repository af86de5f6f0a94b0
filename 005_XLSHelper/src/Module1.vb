Module Module1

    ''' <summary>
    ''' STA thread for the COM calls to Excel.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim xlsFile As New CXLSProcessor

        If xlsFile.XLSHelperLoadCMD() Then
            xlsFile.CloseHelperApp(xlsFile.ProcessExcelFile())
        Else
            xlsFile.CloseHelperApp(False)
        End If
    End Sub

End Module
