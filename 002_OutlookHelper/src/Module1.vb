''' <summary>
''' Runs one helper job: when MSGHelperLoadCMD succeeds, the download verb goes to DownloadMSGFiles
''' and any other verb to ProcessMSGFile, and OLCloseHelperApp gets that result, or False when
''' loading fails.
''' </summary>
Module Module1

    ''' <summary>
    ''' STA thread for the COM calls to Outlook.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim msgFile As New CMessageProcessor

        If msgFile.MSGHelperLoadCMD() Then
            If msgFile.m_sHelperAction = CCommon.m_sDOWNLOAD Then
                msgFile.OLCloseHelperApp(msgFile.DownloadMSGFiles())
            Else
                msgFile.OLCloseHelperApp(msgFile.ProcessMSGFile())
            End If
        Else
            msgFile.OLCloseHelperApp(False)
        End If
    End Sub

End Module
