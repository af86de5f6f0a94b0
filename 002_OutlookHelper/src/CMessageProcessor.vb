Imports System.IO
Imports Rebex.Mail
Imports Rebex.Mime.Headers
Imports System.Text
Imports System.Drawing.Printing
Imports Microsoft.Win32

Class CMessageProcessor : Inherits CCommon
    Const m_sHelperID As String = "OutlookHelper"
    Const olDoc As Integer = 4 'saving as document
    Const olDiscard As Integer = 1 'discard object
    Const olMSG As Integer = 3 'The file is saved in .msg format.
    Const olFolderInbox As Integer = 6  'Inbox folder
    Const sOutlookServerName As String = "Outlook.Application"
    'Command line attributes
    Public m_sMSGFile As String 'Source file name
    Public m_sOutFolder As String 'Output folder
    Public m_sOutputFMT As String 'Output file format
    Public m_bSplitAttachment As Boolean = Nothing 'Split/not split attachment
    Public m_bUnreadOnly As Boolean = Nothing 'Download only unread or all messages
    Public m_nMSGHeader As HeaderUsage = HeaderUsage.Skip
    Public m_bUpdateFields As Boolean = Nothing 'update fields flag
    'work attributes
    Public m_saOutFilesList As New List(Of String) 'files list
    Public m_sPrinterName As String 'target printer name
    Public m_nCopiesToPrint As Integer = Nothing 'copies count
    Enum HeaderUsage
        Skip
        SaveToTXTFile
        PutToMailMessage
    End Enum


    Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    ''' <summary>
    ''' Helper command line loader
    '''-------------------------------------------------------------
    '''Function: boolean MSGHelperLoadCMD()
    '''
    '''INPUT attributes:
    '''     String [] Environment.GetCommandLineArgs()
    '''
    '''OUTPUT
    '''     result: TRUE - console line loaded, FALSE - some error in console line.
    '''     Class attributes is initialized.
    '''-------------------------------------------------------------
    ''' </summary>

    Public Function MSGHelperLoadCMD() As Boolean
        'create comman line parser
        Dim cmdParser As New CCmdLineParser(System.Environment.GetCommandLineArgs)
        'initialize log file
        SetLogFilePath(cmdParser.GetFeatureValue("-log", "no"))
        SpannedMsgToLog("MSGHelperLoadCMD() begins")
        SpannedMsgToLog("MSGHelperLoadCMD() command line:<br>" & vbCrLf & cmdParser.GetCommandLine)
        SpannedMsgToLog("MSGHelperLoadCMD() parsed features list:<br>" & vbCrLf & cmdParser.GetFeaturesList)
        'initialize module attributes
        'Operation:printing, unpacking
        m_sHelperAction = cmdParser.GetFeatureValue("-verb", "")
        'input file name
        m_sMSGFile = cmdParser.GetFeatureValue("-src", "")
        'output file folder
        m_sOutFolder = cmdParser.GetFeatureValue("-outdir", "")
        'should be attachment is splitted by files
        m_bSplitAttachment = cmdParser.GetBooleanFeatureValue("-att", False)
        'should into output message file be saved only unread messages from Outlook Inbox folder
        m_bUnreadOnly = cmdParser.GetBooleanFeatureValue("-unread", True)
        'get printer name
        m_sPrinterName = cmdParser.GetFeatureValue("-prn", "")
        'get copies count
        m_nCopiesToPrint = cmdParser.GetIntegerFeatureValue("-copies", 1)
        'should into output file be saved message header
        Dim sHeaderUsage As String = cmdParser.GetFeatureValue("-getheader", "skip").ToLower
        ' Values are matched case-insensitively. Anything else, including a missing option, means
        ' Skip.
        Select Case sHeaderUsage
            Case "totxt"
                m_nMSGHeader = HeaderUsage.SaveToTXTFile
            Case "tomsg"
                m_nMSGHeader = HeaderUsage.PutToMailMessage
            Case Else
                m_nMSGHeader = HeaderUsage.Skip
        End Select
        'get output format
        m_sOutputFMT = cmdParser.GetFeatureValue("-outfmt", "doc")
        'should be updated fields flag
        m_bUpdateFields = cmdParser.GetBooleanFeatureValue("-updatefields", False)

        SpannedMsgToLog("MSGHelperLoadCMD() succeed")
        ' Returns True for any command line. Values are not checked here.
        Return True
    End Function

    Public Function OutlookQuit(ByVal oApp As Object) As Boolean
        ' Late-bound call on the Outlook application object, handed to GetCOMServerObject as its
        ' quit delegate.
        oApp.Quit()
        SpannedMsgToLog("OutlookQuit() function succeed.")
        Return True
    End Function

    Public Function ConvertEML2MSG(ByVal sEMLFile As String, ByVal sMSGFile As String) As Boolean
        SpannedMsgToLog("ConvertEML2MSG(): Attempt to convert file '" & sEMLFile & "' to '" & sMSGFile & "'")
        Try
            'load EML message
            Dim mail As New Rebex.Mail.MailMessage
            mail.Load(sEMLFile)
            '' Save the MailMessage in MSG format.
            Return Message2MSG(mail, sMSGFile, False)
        Catch ex As Exception
            ErrorMsgToLog("ConvertEML2MSG() failed! Exception message: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function Header2File(ByVal sMsgFile As String, ByVal sMailHeader As String) As Boolean
        'input string validation
        If sMailHeader.Length <= 0 Or sMsgFile.Length <= 0 Then
            Return False
        End If
        'if folder is not existed then try create it
        If Not CreateFolder(m_sOutFolder) Then
            ErrorMsgToLog("Header2File() failed! Unable to create output folder '" & m_sOutFolder & "'!")
            Return False
        End If

        Dim sw As StreamWriter 'File stream
        Dim sTXTFile As String 'output file name
        'construct output TXT file path
        sTXTFile = CombinePath(Me.m_sOutFolder, GetFileName(sMsgFile) & "-headers.txt")
        'Create unicue name for output file
        sTXTFile = CreateUnicueFileName(sTXTFile)
        'create and open output TXT file stream
        sw = New StreamWriter(sTXTFile, False, System.Text.Encoding.UTF8)
        'put header text into TXT file
        sw.Write(sMailHeader)
        'close TXT file 
        sw.Close()
        'put file name into out files list
        m_saOutFilesList.Add(sTXTFile)
        'Saving TXT file complete
        Return True
    End Function

    Public Function Message2MSG(ByVal mail As Rebex.Mail.MailMessage, ByVal sOutMSG As String, ByVal bRemoveAttachment As Boolean) As Boolean
        If bRemoveAttachment Then
            ' Attachments are removed from index 0 until none are left. ConvertEML2MSG passes
            ' False, so its MSG keeps them.
            While mail.Attachments.Count > 0
                mail.Attachments.RemoveAt(0)
            End While
        End If
        '' Save the MailMessage in Msg format.
        mail.Save(sOutMSG, Rebex.Mail.MailFormat.OutlookMsg)
        Return True
    End Function

    Public Function MSG2DOC(ByVal msg As Rebex.Mail.MailMessage, ByVal sOutDOC As String, ByVal sMailHeader As String) As Boolean
        ' The intermediate MHT is written to the helper folder and is left there by this method.
        Dim sMHT As String = CombinePath(GetHelperFolderPath, GetFileName(sOutDOC) & ".mht")
        Dim rc As Boolean = False
        If MSG2MHT(msg, sMHT) Then
            Dim wordFile As New CWordProcessor
            wordFile.SetLogFilePath(GetLogPath)
            wordFile.m_sHelperAction = m_sCONVERT
            wordFile.m_sDocFile = sMHT
            wordFile.m_sPassword = ""
            wordFile.m_PagesRange.Add("all")
            wordFile.m_sMailHeader = sMailHeader
            wordFile.m_sOutputFilePath = sOutDOC
            wordFile.m_bOwervriteExistingFile = True
            wordFile.m_OutputFMT = CWordProcessor.FileFormat.Doc
            wordFile.m_bUpdateFields = m_bUpdateFields
            rc = wordFile.ProcessWordFile
            wordFile.Clean()
            ' The page count is taken over from the Word helper, replacing the previous value.
            Me.m_ProcessedPagesCounter = wordFile.m_ProcessedPagesCounter
        End If
        Return rc
    End Function

    Public Function HtmlEncode(ByVal s As String) As String
        'string should be encoded to follow characters: & " ' < >
        SpannedMsgToLog("HtmlEncode() begins")
        ' Nothing in gives Nothing out. An empty string gives an empty string.
        If IsNothing(s) Then
            Return Nothing
        End If
        ' Leaves room for entities, e.g. a 100-character string starts with capacity 124.
        Dim sb As New StringBuilder(Convert.ToInt32(s.Length * 1.2 + 4))
        Dim ch As Char
        With sb
            For Each ch In s
                Select Case ch
                    Case "<"
                        'removes < from s & replaces with &lt
                        .Append("&lt;")
                        Continue For
                    Case ">"
                        'removes > from s & replaces with &gt
                        .Append("&gt;")
                        Continue For
                    Case Chr(34)
                        'removes " from s & replaces with &quot;
                        .Append("&quot;")
                        Continue For
                    Case Chr(39)
                        'removes ' from s & replaces with &#39; &apos;
                        .Append("&#39;")
                        Continue For
                    Case "&"
                        'removes & from s & replaces with &amp;
                        .Append("&amp;")
                        Continue For
                    Case Else
                        ' Characters 160 to 255 become decimal entities, e.g. "é" (233) becomes
                        ' "&#233;". Characters from 256 up, and those below 160 other than the
                        ' five above, are copied unchanged.
                        If ch >= Convert.ToChar(160) And
                           ch < Convert.ToChar(256) Then
                            'encode high symbols
                            .Append("&#")
                            .Append(Convert.ToInt16(ch).ToString(Globalization.CultureInfo.InvariantCulture))
                            .Append(";")
                        Else
                            .Append(ch)
                        End If
                End Select
            Next
        End With
        Return sb.ToString
    End Function

    Public Function MSG2MHT(ByVal mail As Rebex.Mail.MailMessage, ByVal sOutMHT As String) As Boolean
        SpannedMsgToLog("MSG2MHT() begins")
        'Remove digital signature and decrypt the email
        If mail.IsSigned Then
            mail.RemoveSignature()
        End If
        If mail.IsEncrypted Then
            'Check if the mail message can be decrypted with a certificate in the certificate store
            If Not mail.CanDecrypt Then
                ErrorMsgToLog("MSG2MHT - Unable to decrypt e-mail message.")
                Return False
            End If
            mail.Decrypt()
        End If

        'Remove all attachments from the mail message
        While mail.Attachments.Count > 0
            mail.Attachments.RemoveAt(0)
        End While
        ' A text-only message gets its body HTML-encoded and wrapped in <pre> so that line breaks
        ' and characters such as "<" survive as HTML.
        If (Not mail.HasBodyHtml) AndAlso mail.HasBodyText Then
            mail.BodyHtml = "<pre>" & HtmlEncode(mail.BodyText) & "</pre>"
        End If

        'Keep only HTML alternate views in the mail message
        Dim i As Integer = 0
        ' i moves on only when a view is kept, because RemoveAt shifts the later views down one
        ' place. Stepping after a removal would skip the next view.
        While i <= mail.AlternateViews.Count - 1
            If mail.AlternateViews(i).ContentType.MediaType = "text/html" Then
                i += 1
            Else
                mail.AlternateViews.RemoveAt(i)
            End If
        End While
        ' Runs after the filter, so a message left with no HTML view still gets an HTML body
        ' before saving.
        If mail.AlternateViews.Count = 0 Then
            mail.BodyHtml = " "
        End If
        '' Save the MailMessage in MHT format.
        mail.Save(sOutMHT)
        Return True
    End Function

    Public Function PrintMessageFile(ByVal sMsgFile As String) As Boolean
        SpannedMsgToLog("PrintMessageFile() begins")
        Dim rc As Boolean = False 'Function result 
        Dim objDoc As Object = Nothing 'Document 
        Dim objApp As Object = Nothing 'Outlook COM server reference object
        Dim Printer As New CPrinterInfo 'class for work in printer infromation
        Dim sCurDefPrinterName As String = Printer.GetDefaultPrinterName 'save current default printer name
        'TOTXT option section
        'Saving mail header section
        Dim sMsgHeader As String
        Select Case m_nMSGHeader
            Case HeaderUsage.SaveToTXTFile
                'Create message header store variable
                sMsgHeader = GetMessageFileHeader(sMsgFile)
                'Put header text to output file
                Header2File(sMsgFile, sMsgHeader)
        End Select

        'check ext of message file
        If 0 = GetFileExt(sMsgFile).ToLower.CompareTo(".eml") Then
            'convert eml file to msg
            Dim sEML2MsgFile As String = CreateUnicueFileName(CombinePath(GetFileDirectory(sMsgFile), GetFileName(sMsgFile) & ".msg"))
            Dim rcConvert As Boolean = ConvertEML2MSG(sMsgFile, sEML2MsgFile)
            ' The source EML is removed whether or not the conversion succeeded. On failure the
            ' method returns before the default printer has been touched.
            RemoveFile(sMsgFile)
            If Not rcConvert Then
                Return False
            End If
            sMsgFile = sEML2MsgFile
        End If

        'set up printer
        Printer.SetDefaultPrinter(m_sPrinterName)
        'Run Outlook COM Server
        Try
            'Create Outlook COM server instance
            m_bOlwaysCreateNewCOMServerInstance = False
            objApp = GetCOMServerObject(sOutlookServerName, New COMServerQuit(AddressOf OutlookQuit))
        Catch ex As Exception
            ErrorMsgToLog("PrintMessageFile(): '" & sOutlookServerName & "' instance creation failed! Exception message: '" & ex.Message & "'.")
            Printer.SetDefaultPrinter(sCurDefPrinterName)
            Return False
        End Try

        Try
            'Open input MSG file
            SpannedMsgToLog("PrintMessageFile(): Attempt to open file '" & sMsgFile & "'.")
            ' Takes the major part of the Outlook version string before the first "." or ",", e.g.
            ' "12.0.6425.1000" gives "12". Versions below 12 open the file with
            ' CreateItemFromTemplate, others with Session.OpenSharedItem. A version string with no
            ' separator throws here, and the Catch below releases Outlook and restores the
            ' printer.
            Dim sVersion As String = objApp.Version.Substring(0, objApp.Version.IndexOfAny(New Char() {".", ","}))
            If Convert.ToInt32(sVersion) < 12 Then
                objDoc = objApp.CreateItemFromTemplate(sMsgFile)
            Else
                objDoc = objApp.Session.OpenSharedItem(sMsgFile)
            End If
        Catch ex As Exception
            ErrorMsgToLog("PrintMessageFile(): '" & sMsgFile & "' file loading failed! Exception message: '" & ex.Message & "'.")
            'return default printer
            ReleaseCOMServerObject()  'Outlook COM server close
            Printer.SetDefaultPrinter(sCurDefPrinterName)
            Return False
        End Try

        Try
            ' rc becomes True only when a COM item was opened. With a copies count of zero or less
            ' the loop never runs, but rc is still set True.
            If System.Runtime.InteropServices.Marshal.IsComObject(objDoc) Then
                SpannedMsgToLog("PrintMessageFile(): Document is loaded: '" & sMsgFile & "'.")
                'Print specified copies count
                For nCopyIndex As Integer = 1 To m_nCopiesToPrint
                    'Print the document
                    SpannedMsgToLog("PrintMessageFile(): Attempt to print MSG file.")
                    objDoc.PrintOut()
                    ' Counts one per PrintOut call, i.e. per copy, not per physical page.
                    m_ProcessedPagesCounter += 1   'take count of printed pages
                    SpannedMsgToLog("PrintMessageFile(): PrintOut() successd.")
                Next
                rc = True
            End If
        Catch ex As Exception 'Processing exception
            ErrorMsgToLog("PrintMessageFile(): failed attempt in accessing to Outlook message file! Exception message: '" & ex.Message & "'.")
        End Try

        ' Kept in its own Try so that the Outlook release and the printer restore below still run
        ' if closing fails.
        Try
            'Close msg file
            SpannedMsgToLog("PrintMessageFile(): try close Outlook document.")
            objDoc.Close(olDiscard)

            'Release msg file
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objDoc)
        Catch ex As Exception 'Processing exception
            ErrorMsgToLog("PrintMessageFile(): Outlook message closing failed! Exception message: '" & ex.Message & "'.")
        End Try
        ReleaseCOMServerObject()  'Outlook COM server close
        'return default printer
        Printer.SetDefaultPrinter(sCurDefPrinterName)
        'return function rc
        Return rc
    End Function

    Public Function Message2Folder(ByVal sSrcFile As String, ByVal sOutMsgFmt As String) As Boolean
        SpannedMsgToLog("Message2Folder() begins")
        Dim rc As Boolean = False
        If Not CreateFolder(m_sOutFolder) Then
            SpannedMsgToLog("Message2Folder() failed! Unable to create output folder '" & m_sOutFolder & "'!")
            Return rc
        End If

        Try
            'Load message
            Dim message As New Rebex.Mail.MailMessage
            message.Load(sSrcFile)

            'Saving message header into TXT file
            Dim sHeader As String = ""
            ' A header for PutToMailMessage is only used by the "doc" format. The other formats
            ' ignore sHeader.
            Select Case Me.m_nMSGHeader
                Case HeaderUsage.SaveToTXTFile
                    Dim sTXTheader As String = GetMessageFileHeader(message)
                    'Put header text to output file
                    Header2File(sSrcFile, sTXTheader)
                Case HeaderUsage.PutToMailMessage
                    sHeader = GetMessageFileHeader(message)
            End Select

            'Save message
            Dim sMsgFile As String = GetFileName(sSrcFile) & "." & sOutMsgFmt
            sMsgFile = CreateUnicueFileName(CombinePath(m_sOutFolder, sMsgFile))
            'put file name into out files list
            Me.m_saOutFilesList.Add(sMsgFile)

            'Saving attachment files
            If Me.m_bSplitAttachment Then
                'Save message attachments if necessary
                For Each attach As Rebex.Mail.Attachment In message.Attachments
                    ' Path.GetFileName drops any directory part of the attachment name, so every
                    ' attachment lands directly in the output folder.
                    Dim sAttachFilePath As String = CombinePath(m_sOutFolder, System.IO.Path.GetFileName(ClearFileName(attach.FileName)))
                    Dim sOutAttachFile As String = CreateUnicueFileName(sAttachFilePath)
                    attach.Save(sOutAttachFile)
                    'put file name into out files list
                    Me.m_saOutFilesList.Add(sOutAttachFile)
                Next
            End If

            ' The format is matched case-insensitively, but the file extension above uses
            ' sOutMsgFmt exactly as given. Any other format falls through and returns False.
            Select Case sOutMsgFmt.ToLower
                Case "msg"
                    'Convert mail to MSG format
                    Return Message2MSG(message, sMsgFile, False)

                Case "mht"
                    'Convert mail to MHT format
                    Return MSG2MHT(message, sMsgFile)

                Case "html"
                    'check body html part
                    If message.BodyHtml.Length <= 0 Then
                        ' Jumps past the Select to the final Return rc, which is False. Nothing is
                        ' written for an empty HTML body.
                        GoTo skip
                    End If

                    'Store message text into output HTML file
                    Dim sw As StreamWriter 'stream object
                    'create and open output HTML file stream
                    sw = New StreamWriter(sMsgFile, False, System.Text.Encoding.UTF8)
                    'put HTML body text into output file
                    sw.Write(message.BodyHtml)

                    'close output file
                    sw.Close()
                    'Saving HTML file complete
                    Return True
                Case "txt"
                    'check body txt part
                    If message.BodyText.Length <= 0 Then
                        ' Same as the HTML case: an empty text body writes nothing and returns
                        ' False.
                        GoTo skip
                    End If
                    'Store message text into output TXT file
                    Dim sw As StreamWriter 'stream object
                    'create and open output TXT file stream
                    sw = New StreamWriter(sMsgFile, False, System.Text.Encoding.UTF8)
                    'put text body into output file
                    sw.Write(message.BodyText)

                    'close output file
                    sw.Close()
                    'Saving TXT file complete
                    Return True
                Case "doc"
                    Return Me.MSG2DOC(message, sMsgFile, sHeader)
            End Select
skip:
        Catch ex As Exception
            SpannedMsgToLog("Error in Message2Folder('" & sSrcFile & "', '" & m_sOutFolder & "'). Exception message: " & ex.Message)
            Return False
        End Try
        Return rc
    End Function

    Public Function ProcessMSGFile() As Boolean
        Dim rc As Boolean = False
        SpannedMsgToLog("ProcessMSGFile(): Attempt to process document file '" & Me.m_sMSGFile & "'.")
        Dim sPrintableDocFile As String = GetProcessableDocumentFile(Me.m_sMSGFile)
        ' Any other action leaves rc False.
        Select Case m_sHelperAction
            Case m_sPRINT
                rc = PrintMessageFile(sPrintableDocFile)
            Case m_sUNPACK
                rc = Message2Folder(sPrintableDocFile, m_sOutputFMT)
        End Select
        Return rc
    End Function

    Public Function DownloadMSGFiles() As Boolean
        Dim msg As Object = Nothing    'MSG file
        Dim objApp As Object = Nothing   'Outlook COM server reference object
        Dim rc As Boolean = False   'function result
        SpannedMsgToLog("DownloadMSGFiles(): entry point.")

        Try
            'Create Outlook COM server instance
            m_bOlwaysCreateNewCOMServerInstance = False
            objApp = GetCOMServerObject(sOutlookServerName, New COMServerQuit(AddressOf OutlookQuit))
        Catch ex As Exception
            ErrorMsgToLog("DownloadMSGFiles(): '" & sOutlookServerName & "' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try


        'Set the sessions folder to Inbox.
        Dim inFolder As Object = objApp.Session.GetDefaultFolder(olFolderInbox)

        ' rc turns True as soon as one message is saved. It stays False for an empty Inbox or when
        ' every message is already read in unread-only mode.
        For Each msg In inFolder.Items
            Dim SrcMsgFile As String = Nothing   'source message file name in message file
            'Save message in MSG format.

            If m_bUnreadOnly Then
                If msg.UnRead Then
                    ' The name is the cleaned subject plus ".msg", made unique within the output
                    ' folder.
                    SrcMsgFile = CreateUnicueFileName(CombinePath(m_sOutFolder, ClearFileName(msg.Subject & ".msg")))
                    SpannedMsgToLog("DownloadMSGFiles(): Attempt to create file '" & SrcMsgFile & "'")
                    msg.SaveAs(SrcMsgFile, olMSG)
                    SpannedMsgToLog("DownloadMSGFiles(): File '" & SrcMsgFile & "' is created.")
                    'put document file name into output files list
                    m_saOutFilesList.Add(SrcMsgFile)
                    rc = True
                End If
            Else
                SrcMsgFile = CreateUnicueFileName(CombinePath(m_sOutFolder, ClearFileName(msg.Subject & ".msg")))
                SpannedMsgToLog("DownloadMSGFiles(): Attempt to create file '" & SrcMsgFile & "'")
                msg.SaveAs(SrcMsgFile, olMSG)
                SpannedMsgToLog("DownloadMSGFiles(): File '" & SrcMsgFile & "' is created.")
                'put document file name into output files list
                m_saOutFilesList.Add(SrcMsgFile)
                rc = True
            End If

            ' Every item is closed without saving changes and released, including the ones skipped
            ' above.
            msg.Close(olDiscard)
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(msg)
            ' Skipped items have no saved file, so no header file is written for them.
            If IsNothing(SrcMsgFile) Then
                Continue For
            End If

            'Saving message header
            Dim sMsgHeader As String
            Select Case m_nMSGHeader
                Case HeaderUsage.SaveToTXTFile
                    'Create message header
                    sMsgHeader = GetMessageFileHeader(SrcMsgFile)
                    'Put header text to output file
                    Header2File(SrcMsgFile, sMsgHeader)
            End Select

        Next
        ReleaseCOMServerObject()  'Outlook COM server close
        Return rc
    End Function


    Public Function MsgItem2String(ByRef item As Object) As String
        Dim sRC As String = ""
        If Not IsNothing(item) Then
            ' The separator goes between items only, e.g. three entries give "a; b; c". A Nothing
            ' or empty collection gives "".
            Dim nCount As Object = item.Count()
            For i = 0 To nCount - 1
                'Get the recipients name.
                sRC &= item.Item(i).ToString()
                If i < nCount - 1 Then
                    sRC &= "; "
                End If
            Next
        End If
        Return sRC
    End Function

    Public Function GetMessageFileHeader(ByVal msg As Rebex.Mail.MailMessage) As String
        SpannedMsgToLog("GetMessageFileHeader() begins")
        Dim rc As String = ""
        Try
            Dim nCnt As Integer

            'get From recipients
            Dim from As String = MsgItem2String(msg.From)
            If from.Length > 0 Then
                rc &= "From: " & from & vbCrLf
            End If

            If Not IsNothing(msg.Date) Then
                Dim sent As String = msg.Date.ToString()
                If sent.Length > 0 Then
                    'Get the time the recipient received the message.
                    rc &= "Sent: " & sent & vbCrLf
                End If
            End If

            'Get the recipients To name.
            Dim [to] As String = MsgItem2String(msg.To)
            If [to].Length > 0 Then
                rc &= "To: " & [to] & vbCrLf
            End If
            'Get the recipients CC name.
            Dim cc As String = MsgItem2String(msg.CC)
            If cc.Length > 0 Then
                rc &= "Cc: " & cc & vbCrLf
            End If
            'Get the recipients BCC name.
            Dim bcc As String = MsgItem2String(msg.Bcc)
            If bcc.Length > 0 Then
                rc &= "Bcc: " & bcc & vbCrLf
            End If
            'Get the subject name.
            If Not IsNothing(msg.Subject) AndAlso msg.Subject.Length > 0 Then
                rc &= "Subject: " & msg.Subject & vbCrLf
            End If

            nCnt = msg.Attachments.Count
            If nCnt > 0 Then
                rc &= "Attachments: "
            End If
            For i = 0 To nCnt - 1
                Dim attach As Rebex.Mail.Attachment = msg.Attachments.Item(i)
                rc &= attach.FileName
                If i < nCnt - 1 Then
                    rc &= "; "
                End If
            Next
            ' Ends the Attachments line. When there are no attachments this adds a blank line
            ' instead, e.g. "From: x" & vbCrLf & vbCrLf.
            If rc.Length > 0 Then
                rc &= vbCrLf
            End If
        Catch ex As Exception
            ' Header lines built before the failure are still returned.
            ErrorMsgToLog("GetMessageFileHeader() failed in reading headers!")
        End Try
        Return rc
    End Function

    Public Function GetMessageFileHeader(ByVal sFile As String) As String
        Dim msg As New Rebex.Mail.MailMessage
        Try
            msg.Load(sFile)
        Catch ex As Exception
            ErrorMsgToLog("GetMessageFileHeader() failed in loading message file '" & sFile & "'!")
            ' An empty result makes Header2File return False, so no TXT file is created.
            Return ""
        End Try
        Return GetMessageFileHeader(msg)
    End Function

    Public Sub OLCloseHelperApp(Optional ByVal rc As Boolean = False)
        SpannedMsgToLog("OLCloseHelperApp() begins")
        Clean()
        Select Case m_sHelperAction
            Case m_sDOWNLOAD, m_sUNPACK
                'calculate time spent
                Dim nTimeSpent As Integer = -1
                ' -1 is logged when no start time was set.
                If Not IsNothing(m_HelperStartTime) Then
                    nTimeSpent = CInt(Now.ToLocalTime.Subtract(m_HelperStartTime).TotalSeconds)
                End If
                SpannedMsgToLog("TimeSpent= " & nTimeSpent.ToString & " sec")

                ' On success the file list is logged between the data markers as "FilesCount=N"
                ' followed by f1, f2 and so on, numbered from 1. The process exits with 0, or with
                ' 1 on failure.
                If rc Then
                    TextMsgToLog("<!--data-->")
                    TextMsgToLog("FilesCount=" & m_saOutFilesList.Count)
                    Dim i As Integer = 1
                    For Each f As String In m_saOutFilesList
                        'put file name into log
                        TextMsgToLog("f" & i & "=""" & f & """")
                        i += 1
                    Next
                    TextMsgToLog("<!--/data-->")
                    SpannedMsgToLog("OLCloseHelperApp( 'success' )")
                    SpannedMsgToLog("------------------------------")
                    ExitProcess(0)
                Else
                    SpannedMsgToLog("OLCloseHelperApp( 'FAIL!' )")
                    SpannedMsgToLog("------------------------------")
                    ExitProcess(1)
                End If

            ' Every other action, including printing, ends through CloseHelperApp.
            Case Else
                CloseHelperApp(rc)
        End Select
    End Sub


End Class
