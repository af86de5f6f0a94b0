Module Module1

    ''' <summary>
    ''' STA thread for the COM calls to Excel.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim xlsFile As New CXLSProcessor

        If xlsFile.XLSHelperLoadCMD() Then
            xlsFile.CloseHelperApp(xlsFile.ProcessExcelFile())
        End If

        ' Also reached after a successful run, with False.
        xlsFile.CloseHelperApp(False)
    End Sub

End Module
