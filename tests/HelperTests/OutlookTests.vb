Imports System.IO
Imports MimeKit
Imports MimeKit.Cryptography
Imports OutlookHelper
Imports Xunit

''' <summary>
''' The Outlook helper's jobs on messages made here with MimeKit: started as a process, then its
''' rules in process. Shares its collection with the other tests that change the default printer.
''' </summary>
<Collection("Default printer")>
Public Class OutlookTests

    ''' <summary>
    ''' From, two To, a Cc and a Bcc; the given views (Nothing leaves one out); two attachments,
    ''' one with a name a file can't hold.
    ''' </summary>
    Private Shared Function NewMessage(ByVal sText As String, ByVal sHtml As String, Optional ByVal bAttach As Boolean = True) As MimeMessage
        Dim oMessage As New MimeMessage()
        oMessage.From.Add(New MailboxAddress("Alice", "alice@example.org"))
        oMessage.To.Add(New MailboxAddress("Bob", "bob@example.org"))
        ' This address has no display name, so header lines show it bare, as the header test below
        ' expects.
        oMessage.To.Add(MailboxAddress.Parse("carol@example.org"))
        oMessage.Cc.Add(New MailboxAddress("Dave", "dave@example.org"))
        oMessage.Bcc.Add(MailboxAddress.Parse("eve@example.org"))
        oMessage.Subject = "Report"
        ' A fixed UTC time; the header test formats its local time, so its expected Sent line
        ' follows the machine's time zone.
        oMessage.Date = New DateTimeOffset(2026, 3, 3, 10, 15, 0, TimeSpan.Zero)
        ' BodyBuilder leaves out a view given as Nothing, and when attachments are added the views
        ' end up inside a multipart/mixed body.
        Dim oBody As New BodyBuilder With {.TextBody = sText, .HtmlBody = sHtml}
        If bAttach Then
            oBody.Attachments.Add("notes.txt", System.Text.Encoding.UTF8.GetBytes("note"))
            ' The colon and question mark are dropped from the file name on unpack, so this part
            ' comes out as ab.bin.
            oBody.Attachments.Add("a:b?.bin", New Byte() {0, 1, 2})
        End If
        oMessage.Body = oBody.ToMessageBody()
        Return oMessage
    End Function

    Private Shared Function SaveMessage(ByVal oMessage As MimeMessage, ByVal sFolder As String, ByVal sName As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        oMessage.WriteTo(sFile)
        Return sFile
    End Function

    ''' <summary>
    ''' The log is named after the format and kept beside the source, so each run in a loop over
    ''' formats writes its own log.
    ''' </summary>
    Private Shared Function Unpack(ByVal sSrc As String, ByVal sOutDir As String, ByVal sFmt As String) As HelperRun
        Dim sLog As String = Path.Combine(Path.GetDirectoryName(sSrc), sFmt & ".log.htm")
        Return New HelperRun("OutlookHelper.exe", sLog, "-verb", "unpack", "-src", sSrc, "-outdir", sOutDir,
                             "-outfmt", sFmt, "-att", "1", "-getheader", "totxt", "-log", sLog)
    End Function

    ''' <summary>
    ''' The helper logs its list of written files between these markers; Data("a", "b") gives the
    ''' opening marker, a, b and the closing marker, each on its own CRLF line, so Assert.Contains
    ''' checks the lines and their order.
    ''' </summary>
    Private Shared Function Data(ByVal ParamArray saLines() As String) As String
        Return "<!--data-->" & vbCrLf & String.Join(vbCrLf, saLines) & vbCrLf & "<!--/data-->"
    End Function

    <Fact>
    Sub UnpacksAnEmlToEachFormatWithUniqueNames()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sSrc As String = SaveMessage(NewMessage("Hello Bob", "<p>Hello <b>Bob</b></p>"), sFolder, "m.eml")
        Dim sOut As String = Path.Combine(sFolder, "out")
        Dim saFormats() As String = {"msg", "mht", "html", "txt"}
        ' All four runs write to one output folder, so later runs find the headers and attachments
        ' of earlier ones and add (1), (2), (3), while the body file keeps its plain name because
        ' its extension differs each time.
        For i As Integer = 0 To 3
            Dim sN As String = If(i = 0, "", "(" & i & ")")
            Dim oRun As HelperRun = Unpack(sSrc, sOut, saFormats(i))
            Assert.Equal(0, oRun.ExitCode)
            ' For i = 2 (html) the expected list is m-headers(2).txt, m.html, notes(2).txt and
            ' ab(2).bin, in that order.
            Dim saFiles() As String = {Path.Combine(sOut, "m-headers" & sN & ".txt"), Path.Combine(sOut, "m." & saFormats(i)),
                                       Path.Combine(sOut, "notes" & sN & ".txt"), Path.Combine(sOut, "ab" & sN & ".bin")}
            Assert.Contains(Data("FilesCount=4", "f1=""" & saFiles(0) & """", "f2=""" & saFiles(1) & """",
                                 "f3=""" & saFiles(2) & """", "f4=""" & saFiles(3) & """"), oRun.Log)
            Assert.StartsWith("From: ""Alice"" <alice@example.org>", File.ReadAllText(saFiles(0)))
            Assert.Equal("note", File.ReadAllText(saFiles(2)))
            Assert.Equal(New Byte() {0, 1, 2}, File.ReadAllBytes(saFiles(3)))
        Next
        ' The .msg output starts with the first four bytes of the signature that the Rebex.Mail
        ' Load method compares.
        Assert.Equal(New Byte() {&HD0, &HCF, &H11, &HE0}, File.ReadAllBytes(Path.Combine(sOut, "m.msg")).Take(4).ToArray())
        Assert.Contains("<b>Bob</b>", MimeMessage.Load(Path.Combine(sOut, "m.mht")).HtmlBody)
        Assert.Equal("<p>Hello <b>Bob</b></p>", File.ReadAllText(Path.Combine(sOut, "m.html")))
        Assert.Equal("Hello Bob", File.ReadAllText(Path.Combine(sOut, "m.txt")))
    End Sub

    <Fact>
    Sub UnpacksAnMsgMadeFromAnEml()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sEml As String = SaveMessage(NewMessage("Hello Bob", "<p>Hello</p>"), sFolder, "m.eml")
        Dim sMsg As String = Path.Combine(sFolder, "m.msg")
        Dim oProcessor As New CMessageProcessor()
        Assert.True(oProcessor.ConvertEML2MSG(sEml, sMsg))
        Dim sOut As String = Path.Combine(sFolder, "out")
        Dim oRun As HelperRun = Unpack(sMsg, sOut, "txt")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Contains("FilesCount=4", oRun.Log)
        ' The header file must equal the one made from the original MIME file, so sender, date,
        ' recipients, subject and attachment names survive the conversion to .msg.
        Assert.Equal(oProcessor.GetMessageFileHeader(sEml), File.ReadAllText(Path.Combine(sOut, "m-headers.txt")))
        Assert.Equal("Hello Bob", File.ReadAllText(Path.Combine(sOut, "m.txt")).TrimEnd())
        Assert.Equal(New Byte() {0, 1, 2}, File.ReadAllBytes(Path.Combine(sOut, "ab.bin")))
    End Sub

    <Fact>
    Sub UnpackOfAnEmptyBodyWritesNothingAndFails()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sOut As String = Path.Combine(sFolder, "out")
        ' Each case lacks the view its format needs: no text for txt, no HTML for html. Neither
        ' case has attachments, and the format is part of the source name, so the two cases' files
        ' don't collide.
        For Each saCase() As String In {New String() {Nothing, "<p>html</p>", "txt"}, New String() {"text", Nothing, "html"}}
            Dim sSrc As String = SaveMessage(NewMessage(saCase(0), saCase(1), False), sFolder, "m" & saCase(2) & ".eml")
            Dim oRun As HelperRun = Unpack(sSrc, sOut, saCase(2))
            Assert.Equal(1, oRun.ExitCode)
            Assert.Contains("OLCloseHelperApp( 'FAIL!' )", oRun.Log)
            ' The failure must come without an error logged from Message2Folder, and no body file
            ' may be written.
            Assert.DoesNotContain("Error in Message2Folder", oRun.Log)
            Assert.False(File.Exists(Path.Combine(sOut, "m" & saCase(2) & "." & saCase(2))))
        Next
    End Sub

    <Fact>
    Sub PrintConvertsTheEmlAndPutsTheDefaultPrinterBack()
        Dim oPrinter As New CPrinterInfo
        Dim sInitial As String = oPrinter.GetDefaultPrinterName()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sSrc As String = SaveMessage(NewMessage("Hello", Nothing), sFolder, "m.eml")
        Dim sLog As String = Path.Combine(sFolder, "log.htm")
        ' The print run converts the MIME source to m.msg first, as the log lines checked next
        ' show.
        Dim oRun As New HelperRun("OutlookHelper.exe", sLog, "-verb", "print", "-src", sSrc, "-prn", "Outlook Test Printer", "-log", sLog)
        Assert.Contains("ConvertEML2MSG(): Attempt to convert file", oRun.Log)
        Assert.DoesNotContain("ConvertEML2MSG() failed", oRun.Log)
        ' Besides exit code 1, the order is that Outlook is created, the document opened, closing
        ' fails, and Outlook still quits.
        oRun.AssertSteps("'Outlook.Application' instance is created.", "Attempt to open file", "m.msg", "try close Outlook document.",
                         "closing failed!", "OutlookQuit() function succeed.")
        ' Even after this failed run the default printer is back to what it was, and the source
        ' file is kept.
        Assert.Equal(sInitial, oPrinter.GetDefaultPrinterName())
        Assert.True(File.Exists(sSrc))
    End Sub

    <Fact>
    Sub UnpackToDocHandsTheMhtToTheWordHelper()
        Dim sFolder As String = HelperRun.NewFolder()
        ' With doc as output format the helper writes m.mht and hands it to the Word helper, whose
        ' run fails after opening because the document is not a COM object.
        Dim oRun As HelperRun = Unpack(SaveMessage(NewMessage("Hello", Nothing), sFolder, "m.eml"), Path.Combine(sFolder, "out"), "doc")
        oRun.AssertSteps("WordHelper: ProcessWordFile(): Attempt to process document file", "m.mht", "OpenNoRepairDialog() succeed!",
                         "WordDoc is not a COM object!", "WordQuit() function succeed.")
    End Sub

    ''' <summary>
    ''' The stand-in's Inbox holds the message files of a folder; a read-only one is read. The run
    ''' ends at FinalReleaseComObject after its first item.
    ''' </summary>
    <Fact>
    Sub DownloadSavesTheFirstInboxItemOnlyWhenUnread()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sInbox As String = Path.Combine(sFolder, "inbox")
        Dim sOut As String = Path.Combine(sFolder, "out")
        Directory.CreateDirectory(sInbox)
        Directory.CreateDirectory(sOut)
        ' The colon in this item's name is dropped from the saved file name.
        Dim sItem As String = SaveMessage(NewMessage("Hello", Nothing), sInbox, "First: note.msg")
        SaveMessage(NewMessage("Later", Nothing), sInbox, "Second.msg")
        ' The helper process inherits this variable, because ProcessStartInfo starts from a copy
        ' of the current environment.
        Environment.SetEnvironmentVariable("OUTLOOK_INBOX", sInbox)
        Dim sLog As String = Path.Combine(sFolder, "log.htm")
        ' The read case runs first, while the output folder is still empty; in the other order the
        ' file saved by the unread run would fail the check for the read run.
        For Each bRead As Boolean In {True, False}
            File.SetAttributes(sItem, If(bRead, FileAttributes.ReadOnly, FileAttributes.Normal))
            Dim oRun As New HelperRun("OutlookHelper.exe", sLog, "-verb", "download", "-outdir", sOut, "-log", sLog)
            Assert.NotEqual(0, oRun.ExitCode)
            Assert.Contains("'Outlook.Application' instance is created.", oRun.Log)
            Assert.Equal(Not bRead, File.Exists(Path.Combine(sOut, "First note.msg")))
        Next
        ' The saved file matches the source byte for byte, and the second item is never saved.
        Assert.Equal(File.ReadAllBytes(sItem), File.ReadAllBytes(Path.Combine(sOut, "First note.msg")))
        Assert.False(File.Exists(Path.Combine(sOut, "Second.msg")))
    End Sub

    <Fact>
    Sub HtmlEncodeEscapesMarkupAndHighLatinOnly()
        Dim oProcessor As New CMessageProcessor()
        ' Markup characters and the apostrophe are escaped; 160, 233 and 255 become numeric
        ' references, while 256, the euro sign, the space and the tilde pass through unchanged.
        Assert.Equal("&lt;a href=&quot;x&quot;&gt;&amp;&#39;&#233;&#160;&#255;" & ChrW(256) & "€ ~",
                     oProcessor.HtmlEncode("<a href=""x"">&'é" & ChrW(160) & ChrW(255) & ChrW(256) & "€ ~"))
        ' Empty input stays empty, and Nothing stays Nothing.
        Assert.Equal("", oProcessor.HtmlEncode(""))
        Assert.Null(oProcessor.HtmlEncode(Nothing))
    End Sub

    <Fact>
    Sub MhtKeepsOnlyHtmlViewsAndWrapsPlainText()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim oProcessor As New CMessageProcessor()
        Dim oViews As New MultipartAlternative From {New TextPart("plain") With {.Text = "plain"},
            New TextPart("enriched") With {.Text = "rich"}, New TextPart("html") With {.Text = "<p>html</p>"}}
        ' The cases are plain text that gets escaped and wrapped in pre, a message with
        ' attachments but neither view that gives a single space, and plain, enriched and HTML
        ' views of which only the HTML one is kept.
        Dim oaCases() As MimeMessage = {NewMessage("a < b & c" & vbLf & "d", Nothing), NewMessage(Nothing, Nothing), NewMessage(Nothing, Nothing, False)}
        ' The third case has no attachments, so replacing its body leaves only the three views.
        oaCases(2).Body = oViews
        Dim saHtml() As String = {"<pre>a &lt; b &amp; c" & vbLf & "d</pre>", " ", "<p>html</p>"}
        For i As Integer = 0 To 2
            Dim oMail As New Rebex.Mail.MailMessage
            oMail.Load(SaveMessage(oaCases(i), sFolder, i & ".eml"))
            Dim sMht As String = Path.Combine(sFolder, i & ".mht")
            Assert.True(oProcessor.MSG2MHT(oMail, sMht))
            Dim oMht As MimeMessage = MimeMessage.Load(sMht)
            Assert.Equal(saHtml(i), oMht.HtmlBody)
            ' The single text/html part is each result's only body part, so the first case's
            ' attachments are not carried into the MHT.
            Assert.Equal({"text/html"}, oMht.BodyParts.Select(Function(p) p.ContentType.MimeType))
        Next
    End Sub

    <Fact>
    Sub HeaderListsSenderDateRecipientsSubjectAndAttachments()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim oProcessor As New CMessageProcessor()
        Dim oMessage As MimeMessage = NewMessage("text", Nothing)
        ' The Sent line uses the local time in the current culture's default format.
        Dim sSent As String = "Sent: " & oMessage.Date.LocalDateTime.ToString() & vbCrLf
        ' Lines come in the order From, Sent, To, Cc, Bcc, Subject, Attachments; several entries
        ' are joined by "; ", and named addresses are quoted and put in angle brackets.
        Assert.Equal("From: ""Alice"" <alice@example.org>" & vbCrLf & sSent &
                     "To: ""Bob"" <bob@example.org>; carol@example.org" & vbCrLf & "Cc: ""Dave"" <dave@example.org>" & vbCrLf &
                     "Bcc: eve@example.org" & vbCrLf & "Subject: Report" & vbCrLf & "Attachments: notes.txt; a:b?.bin" & vbCrLf,
                     oProcessor.GetMessageFileHeader(SaveMessage(oMessage, sFolder, "m.eml")))
        ' With no Date header, no recipients, an empty subject and no attachments, only the From
        ' line is expected, followed by one empty line.
        oMessage = New MimeMessage() With {.Subject = "", .Body = New TextPart("plain") With {.Text = "x"}}
        oMessage.From.Add(MailboxAddress.Parse("alice@example.org"))
        oMessage.Headers.Remove(HeaderId.Date)
        Assert.Equal("From: alice@example.org" & vbCrLf & vbCrLf, oProcessor.GetMessageFileHeader(SaveMessage(oMessage, sFolder, "bare.eml")))
        ' A missing file gives an empty header rather than an error, as do Nothing and an empty
        ' address list below.
        Assert.Equal("", oProcessor.GetMessageFileHeader(Path.Combine(sFolder, "missing.eml")))
        Assert.Equal("", oProcessor.MsgItem2String(Nothing))
        Assert.Equal("", oProcessor.MsgItem2String(New InternetAddressList()))
    End Sub

    <Fact>
    Sub SignedMessageIsUnpackedToMhtWithoutItsSignature()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim oKeys As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        ' This builds a self-signed certificate on a new 1024-bit RSA key, valid from a day ago to
        ' a day ahead, so it is valid while the test runs.
        oKeys.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), 1024))
        Dim oPair As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair = oKeys.GenerateKeyPair()
        Dim oName As New Org.BouncyCastle.Asn1.X509.X509Name("CN=Alice, E=alice@example.org")
        Dim oGenerator As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        oGenerator.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        oGenerator.SetIssuerDN(oName)
        oGenerator.SetSubjectDN(oName)
        oGenerator.SetNotBefore(Date.UtcNow.AddDays(-1))
        oGenerator.SetNotAfter(Date.UtcNow.AddDays(1))
        oGenerator.SetPublicKey(oPair.Public)
        Dim oCertificate = oGenerator.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WithRSA", oPair.Private))
        Dim oMessage As MimeMessage = NewMessage("signed text", "<p>signed</p>")
        Using oContext As New TemporarySecureMimeContext()
            ' The whole body, views and attachments together, is wrapped in a multipart/signed
            ' with a detached signature.
            oMessage.Body = MultipartSigned.Create(oContext, New CmsSigner(oCertificate, oPair.Private), oMessage.Body)
        End Using
        Dim oMail As New Rebex.Mail.MailMessage
        oMail.Load(SaveMessage(oMessage, sFolder, "signed.eml"))
        Dim sMht As String = Path.Combine(sFolder, "signed.mht")
        Assert.True(New CMessageProcessor().MSG2MHT(oMail, sMht))
        Dim sText As String = File.ReadAllText(sMht)
        Assert.DoesNotContain("multipart/signed", sText)
        Assert.DoesNotContain("pkcs7-signature", sText)
        Assert.Equal("<p>signed</p>", MimeMessage.Load(sMht).HtmlBody)
    End Sub

End Class
