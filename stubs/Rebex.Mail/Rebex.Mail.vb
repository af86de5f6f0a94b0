' Replacement for the members of the paid mail library (Rebex.Mail) that
' 002_OutlookHelper/src/CMessageProcessor.vb calls, written from those calls alone. The work is
' handed to MimeKit (MIME, S/MIME), MsgReader (reading .msg files) and MsgKit (writing them).
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports MimeKit
Imports MimeKit.Cryptography

Namespace Rebex.Mime.Headers

    ''' <summary>
    ''' The type of a body view, e.g. MediaType "text/html".
    ''' </summary>
    Public Class ContentType
        Public ReadOnly Property MediaType As String

        Friend Sub New(ByVal sMediaType As String)
            MediaType = sMediaType
        End Sub
    End Class

End Namespace

Namespace Rebex.Mail

    Public Enum MailFormat
        Mime
        OutlookMsg
    End Enum

    ''' <summary>
    ''' An attached file or message.
    ''' </summary>
    Public Class Attachment
        Private ReadOnly m_oEntity As MimeEntity

        Friend Sub New(ByVal oEntity As MimeEntity)
            m_oEntity = oEntity
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return If(m_oEntity.ContentDisposition?.FileName, m_oEntity.ContentType.Name)
            End Get
        End Property

        ''' <summary>
        ''' Writes the decoded content, or the attached message as MIME.
        ''' </summary>
        Public Sub Save(ByVal sFile As String)
            Using oStream As FileStream = File.Create(sFile)
                If TypeOf m_oEntity Is MessagePart Then
                    CType(m_oEntity, MessagePart).Message.WriteTo(oStream)
                Else
                    CType(m_oEntity, MimePart).Content.DecodeTo(oStream)
                End If
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' One form of the body text (plain, HTML...).
    ''' </summary>
    Public Class AlternateView
        Public ReadOnly Property ContentType As Rebex.Mime.Headers.ContentType

        Friend Sub New(ByVal oEntity As MimeEntity)
            ContentType = New Rebex.Mime.Headers.ContentType(oEntity.ContentType.MimeType.ToLowerInvariant())
        End Sub
    End Class

    ''' <summary>
    ''' Attachments or views of a message: removing an item removes its part from the message.
    ''' </summary>
    Public Class PartCollection(Of T)
        Inherits Collection(Of T)
        Private ReadOnly m_oMessage As MailMessage
        Private ReadOnly m_oaEntities As List(Of MimeEntity)

        Friend Sub New(ByVal oMessage As MailMessage, ByVal oaEntities As IEnumerable(Of MimeEntity), ByVal oWrap As Func(Of MimeEntity, T))
            MyBase.New(oaEntities.Select(oWrap).ToList())
            m_oMessage = oMessage
            m_oaEntities = oaEntities.ToList()
        End Sub

        Protected Overrides Sub RemoveItem(ByVal nIndex As Integer)
            m_oMessage.RemovePart(m_oaEntities(nIndex))
            m_oaEntities.RemoveAt(nIndex)
            MyBase.RemoveItem(nIndex)
        End Sub
    End Class

    ''' <summary>
    ''' A mail message kept as a MIME message.
    ''' </summary>
    Public Class MailMessage
        Private m_oMime As New MimeMessage()

        ''' <summary>
        ''' Loads an Outlook .msg file (told by its compound file signature) or a MIME file.
        ''' </summary>
        Public Sub Load(ByVal sFile As String)
            Dim aHead(7) As Byte
            Using oStream As FileStream = File.OpenRead(sFile)
                oStream.Read(aHead, 0, 8)
            End Using
            If aHead.SequenceEqual(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}) Then
                LoadMsg(sFile)
            Else
                m_oMime = MimeMessage.Load(sFile)
            End If
        End Sub

        Private Sub LoadMsg(ByVal sFile As String)
            m_oMime = New MimeMessage()
            Using oMsg As New MsgReader.Outlook.Storage.Message(sFile)
                If Not String.IsNullOrEmpty(oMsg.Sender?.Email) Then
                    m_oMime.From.Add(New MailboxAddress(oMsg.Sender.DisplayName, oMsg.Sender.Email))
                End If
                For Each oRecipient As MsgReader.Outlook.Storage.Recipient In oMsg.Recipients
                    Dim oAddress As New MailboxAddress(oRecipient.DisplayName, oRecipient.Email)
                    Select Case oRecipient.Type
                        Case MsgReader.Outlook.RecipientType.Cc
                            m_oMime.Cc.Add(oAddress)
                        Case MsgReader.Outlook.RecipientType.Bcc
                            m_oMime.Bcc.Add(oAddress)
                        Case Else
                            m_oMime.To.Add(oAddress)
                    End Select
                Next
                m_oMime.Subject = oMsg.Subject
                If oMsg.SentOn.HasValue Then
                    m_oMime.Date = oMsg.SentOn.Value
                End If
                Dim oBody As New BodyBuilder With {.TextBody = oMsg.BodyText, .HtmlBody = oMsg.BodyHtml}
                For Each oItem As Object In oMsg.Attachments
                    If TypeOf oItem Is MsgReader.Outlook.Storage.Attachment Then
                        oBody.Attachments.Add(oItem.FileName, CType(oItem.Data, Byte()))
                    Else
                        ' an attached message goes on as a .msg file
                        Using oStream As New MemoryStream()
                            oItem.Save(oStream)
                            oBody.Attachments.Add(oItem.FileName, oStream.ToArray())
                        End Using
                    End If
                Next
                m_oMime.Body = oBody.ToMessageBody()
            End Using
        End Sub

        ''' <summary>
        ''' Saves as MIME, or as an Outlook .msg file.
        ''' </summary>
        Public Sub Save(ByVal sFile As String, Optional ByVal nFormat As MailFormat = MailFormat.Mime)
            If nFormat = MailFormat.OutlookMsg Then
                Using oMime As New MemoryStream(), oMsg As FileStream = File.Create(sFile)
                    m_oMime.WriteTo(oMime)
                    oMime.Position = 0
                    MsgKit.Converter.ConvertEmlToMsg(oMime, oMsg)
                End Using
            Else
                m_oMime.WriteTo(sFile)
            End If
        End Sub

        ''' <summary>
        ''' The address lists are MimeKit InternetAddressList objects, where Rebex gives its own
        ''' MailAddressCollection type. Each getter hands back the inner message's own list, so
        ''' changes made through it reach what Save writes.
        ''' </summary>
        Public ReadOnly Property From As InternetAddressList
            Get
                Return m_oMime.From
            End Get
        End Property

        Public ReadOnly Property [To] As InternetAddressList
            Get
                Return m_oMime.To
            End Get
        End Property

        Public ReadOnly Property CC As InternetAddressList
            Get
                Return m_oMime.Cc
            End Get
        End Property

        Public ReadOnly Property Bcc As InternetAddressList
            Get
                Return m_oMime.Bcc
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the message has no date.
        ''' </summary>
        Public ReadOnly Property [Date] As Date?
            Get
                ' The stub gives a nullable local Date, where Rebex gives its MailDateTime type. A
                ' message without a date shows here as Nothing, because MimeKit reports a missing
                ' date as DateTimeOffset.MinValue.
                If m_oMime.Date = DateTimeOffset.MinValue Then
                    Return Nothing
                End If
                Return m_oMime.Date.LocalDateTime
            End Get
        End Property

        ''' <summary>
        ''' Subject is read-only here, while in Rebex it can also be set.
        ''' </summary>
        Public ReadOnly Property Subject As String
            Get
                Return m_oMime.Subject
            End Get
        End Property

        ''' <summary>
        ''' The parts with a file name or an attachment disposition, the S/MIME parts left out.
        ''' </summary>
        Public ReadOnly Property Attachments As PartCollection(Of Attachment)
            Get
                Return New PartCollection(Of Attachment)(Me, m_oMime.Attachments.Where(
                    Function(e) Not TypeOf e Is ApplicationPkcs7Signature AndAlso Not TypeOf e Is ApplicationPkcs7Mime),
                    Function(e) New Attachment(e))
            End Get
        End Property

        ''' <summary>
        ''' The body's text parts that are no attachments, in message order.
        ''' </summary>
        Public ReadOnly Property AlternateViews As PartCollection(Of AlternateView)
            Get
                Return New PartCollection(Of AlternateView)(Me, Views(), Function(e) New AlternateView(e))
            End Get
        End Property

        Private Function Views() As List(Of MimeEntity)
            Return m_oMime.BodyParts.Where(Function(e) TypeOf e Is TextPart AndAlso Not e.IsAttachment).ToList()
        End Function

        Public ReadOnly Property HasBodyText As Boolean
            Get
                Return m_oMime.TextBody IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' BodyText is read-only here, while Rebex also lets it be set. A message without a text
        ''' body gives an empty string.
        ''' </summary>
        Public ReadOnly Property BodyText As String
            Get
                Return If(m_oMime.TextBody, "")
            End Get
        End Property

        Public ReadOnly Property HasBodyHtml As Boolean
            Get
                Return m_oMime.HtmlBody IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Setting it rewrites the HTML view, or adds one beside the first view (in a
        ''' multipart/alternative), or makes it the body when there is no view.
        ''' </summary>
        Public Property BodyHtml As String
            Get
                Return If(m_oMime.HtmlBody, "")
            End Get
            Set(ByVal sValue As String)
                Dim oaViews As List(Of MimeEntity) = Views()
                Dim oHtml As TextPart = oaViews.OfType(Of TextPart).FirstOrDefault(Function(p) p.IsHtml)
                If oHtml IsNot Nothing Then
                    oHtml.Text = sValue
                    Return
                End If
                oHtml = New TextPart(MimeKit.Text.TextFormat.Html) With {.Text = sValue}
                If oaViews.Count = 0 Then
                    If TypeOf m_oMime.Body Is Multipart Then
                        CType(m_oMime.Body, Multipart).Insert(0, oHtml)
                    Else
                        m_oMime.Body = oHtml
                    End If
                    Return
                End If
                Dim oFirst As MimeEntity = oaViews(0)
                Dim oParent As Multipart = ParentOf(oFirst, m_oMime.Body)
                If oParent IsNot Nothing AndAlso oParent.ContentType.IsMimeType("multipart", "alternative") Then
                    oParent.Add(oHtml)
                ElseIf oParent Is Nothing Then
                    m_oMime.Body = New MultipartAlternative From {oFirst, oHtml}
                Else
                    oParent(oParent.IndexOf(oFirst)) = New MultipartAlternative From {oFirst, oHtml}
                End If
            End Set
        End Property

        Private Function ParentOf(ByVal oEntity As MimeEntity, ByVal oRoot As MimeEntity) As Multipart
            Dim oMultipart As Multipart = TryCast(oRoot, Multipart)
            If oMultipart Is Nothing Then
                Return Nothing
            End If
            For Each oChild As MimeEntity In oMultipart
                If oChild Is oEntity Then
                    Return oMultipart
                End If
                Dim oFound As Multipart = ParentOf(oEntity, oChild)
                If oFound IsNot Nothing Then
                    Return oFound
                End If
            Next
            Return Nothing
        End Function

        Friend Sub RemovePart(ByVal oEntity As MimeEntity)
            If m_oMime.Body Is oEntity Then
                m_oMime.Body = Nothing
            Else
                ParentOf(oEntity, m_oMime.Body).Remove(oEntity)
            End If
        End Sub

        Private Function SecureType() As SecureMimeType
            Dim oPkcs7 As ApplicationPkcs7Mime = TryCast(m_oMime.Body, ApplicationPkcs7Mime)
            Return If(oPkcs7 Is Nothing, SecureMimeType.Unknown, oPkcs7.SecureMimeType)
        End Function

        Public ReadOnly Property IsSigned As Boolean
            Get
                Return TypeOf m_oMime.Body Is MultipartSigned OrElse SecureType() = SecureMimeType.SignedData
            End Get
        End Property

        ''' <summary>
        ''' Replaces the signed body with its content.
        ''' </summary>
        Public Sub RemoveSignature()
            If TypeOf m_oMime.Body Is MultipartSigned Then
                m_oMime.Body = CType(m_oMime.Body, MultipartSigned)(0)
            Else
                Dim oContent As MimeEntity = Nothing
                Using oContext As New TemporarySecureMimeContext()
                    CType(m_oMime.Body, ApplicationPkcs7Mime).Verify(oContext, oContent)
                End Using
                m_oMime.Body = oContent
            End If
        End Sub

        Public ReadOnly Property IsEncrypted As Boolean
            Get
                Return SecureType() = SecureMimeType.EnvelopedData
            End Get
        End Property

        ''' <summary>
        ''' False when no certificate of the current user's store opens the message.
        ''' </summary>
        Public Function CanDecrypt() As Boolean
            Try
                DecryptedBody()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Decrypt()
            m_oMime.Body = DecryptedBody()
        End Sub

        ''' <summary>
        ''' The body decrypted with the certificates (and private keys) of the current user's store.
        ''' </summary>
        Private Function DecryptedBody() As MimeEntity
            Using oContext As New TemporarySecureMimeContext(), oStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                oStore.Open(OpenFlags.ReadOnly)
                For Each oCertificate As X509Certificate2 In oStore.Certificates
                    If oCertificate.HasPrivateKey Then
                        oContext.Import(oCertificate)
                    End If
                Next
                Return CType(m_oMime.Body, ApplicationPkcs7Mime).Decrypt(oContext)
            End Using
        End Function

    End Class

End Namespace
