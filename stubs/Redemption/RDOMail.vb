' Replaces Redemption's RDOMail, RDOEncryptedMessage and SafeMailItem: views over an Outlook
' stand-in item, which holds the message data. Import reads .eml and TNEF files with MimeKit and
' .msg files with MsgReader into that item; SaveAs writes the mail as HTML; PrintOut spools it.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports MimeKit
Imports MimeKit.Cryptography
Imports MimeKit.Tnef
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption
    Public Class RDOMail
        Private Const PR_SECURITY_FLAGS As String = "http://schemas.microsoft.com/mapi/proptag/0x6E010003"
        Private Const SignedClass As String = "IPM.Note.SMIME.MultipartSigned"
        Protected m_item As Outlook.OutlookItem

        Friend Sub New(ByVal item As Outlook.OutlookItem)
            m_item = item
        End Sub

        ' The Outlook mail item; a stand-in item of another kind has no mail fields.
        Private ReadOnly Property Mail As Outlook.MailItem
            Get
                Dim m As Outlook.MailItem = TryCast(m_item, Outlook.MailItem)
                If m Is Nothing Then Throw New COMException("Not a mail item: " & If(m_item Is Nothing, "none", m_item.MessageClass))
                Return m
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return m_item.Subject
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return m_item.EntryID
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return Mail.SenderName
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return Mail.SenderEmailAddress
            End Get
        End Property

        ' Nothing when the mail has no sender.
        Public ReadOnly Property Sender As RDOAddressEntry
            Get
                If SenderName = "" AndAlso SenderEmailAddress = "" Then Return Nothing
                Return New RDOAddressEntry(SenderName, SenderEmailAddress)
            End Get
        End Property

        Public ReadOnly Property Recipients As RDOList(Of SafeRecipient)
            Get
                Dim list As List(Of Outlook.Recipient) = Mail.Recipients
                Return New RDOList(Of SafeRecipient)(Function() list.Count, Function(i) New SafeRecipient(list(i - 1)))
            End Get
        End Property

        Public ReadOnly Property BodyFormat As Outlook.OlBodyFormat
            Get
                Return Mail.BodyFormat
            End Get
        End Property

        Public ReadOnly Property Attachments As RDOList(Of RDOAttachment)
            Get
                Dim list As Outlook.Attachments = m_item.Attachments
                Return New RDOList(Of RDOAttachment)(Function() list.Count, Function(i) New RDOAttachment(list(i - 1)))
            End Get
        End Property

        ' The stand-in's one mailbox is the user's own.
        Public ReadOnly Property Store As RDOStore
            Get
                ' Unlike Redemption, where Store is the store that actually holds the message,
                ' this stub always answers the primary store whatever item it wraps.
                Return New RDOStore(TxStoreKind.skPrimaryStore)
            End Get
        End Property

        ' A MAPI property by DASL name or property tag; Nothing when the item does not have it.
        Public ReadOnly Property Fields(ByVal Name As Object) As Object
            Get
                If TypeOf Name Is Integer Then Name = "http://schemas.microsoft.com/mapi/proptag/0x" & CInt(Name).ToString("X8")
                Try
                    Return m_item.PropertyAccessor.GetProperty(CStr(Name))
                Catch ex As COMException
                    Return Nothing
                End Try
            End Get
        End Property

        ' Outlook prints the mail: written as HTML into the spool folder, one line in the spool log.
        Public Sub PrintOut()
            Dim file As String = Path.Combine(PrintSpool.SpoolLog.SpoolFolder(), "Outlook-" & Guid.NewGuid().ToString("N") & ".html")
            SaveAs(file, rdoSaveAsType.olHTML)
            PrintSpool.SpoolLog.Write("Outlook", "", file, "subject=" & Subject)
        End Sub

        ' HTML (also for MHTML, whose To line shows the addresses): From, Sent, To and Subject lines,
        ' then the HTML body, else the text body.
        Public Sub SaveAs(ByVal Path As String, ByVal Type As Object)
            ' This stub accepts only olHTML and olMHTMLWithAddresses and throws for every other
            ' type, whereas Redemption's SaveAs also writes formats such as MSG and plain text.
            ' The MHTML kind is written here as the same single HTML file, with no resources
            ' packed in, and differs only in its To line.
            Dim kind As rdoSaveAsType = CType(CInt(Type), rdoSaveAsType)
            If kind <> rdoSaveAsType.olHTML AndAlso kind <> rdoSaveAsType.olMHTMLWithAddresses Then Throw New COMException("SaveAs type not supported: " & CInt(Type))
            Dim m As Outlook.MailItem = Mail
            Dim from As String = m.SenderName
            If m.SenderEmailAddress <> "" AndAlso m.SenderEmailAddress <> from Then from = (from & " <" & m.SenderEmailAddress & ">").Trim()
            Dim recipients As String = m.To
            If kind = rdoSaveAsType.olMHTMLWithAddresses Then recipients = String.Join("; ", m.Recipients.Where(Function(r) r.Type = 1).Select(
                Function(r) If(r.Address = "" OrElse r.Address = r.Name, r.Name, r.Name & " <" & If(r.SmtpAddress <> "", r.SmtpAddress, r.Address) & ">")))
            Dim header As String = "<div>" & String.Join("<br>" & vbCrLf, {"<b>From:</b> " & Enc(from), "<b>Sent:</b> " & Enc(m.SentOn.ToString("f")),
                                                                         "<b>To:</b> " & Enc(recipients), "<b>Subject:</b> " & Enc(m.Subject)}) & "</div><hr>" & vbCrLf
            Dim html As String
            If m.HTMLBody <> "" Then
                Dim body As Match = Regex.Match(m.HTMLBody, "<body[^>]*>", RegexOptions.IgnoreCase)
                html = If(body.Success, m.HTMLBody.Insert(body.Index + body.Length, vbCrLf & header), header & m.HTMLBody)
            Else
                html = "<html><head><meta charset=""utf-8""><title>" & Enc(m.Subject) & "</title></head><body>" & vbCrLf & header &
                       "<div style=""white-space: pre-wrap; font-family: monospace"">" & Enc(m.Body) & "</div></body></html>"
            End If
            File.WriteAllText(Path, html, System.Text.Encoding.UTF8)
        End Sub

        Private Shared Function Enc(ByVal text As String) As String
            Return WebUtility.HtmlEncode(If(text, ""))
        End Function

        ' Reads a mail file into the Outlook item: olRFC822 (1024), olTNEF (1025) or olMSG (3).
        Public Sub Import(ByVal Path As String, ByVal Type As Integer)
            Select Case Type
                Case rdoSaveAsType.olRFC822
                    Fill(MimeMessage.Load(Path))
                Case rdoSaveAsType.olTNEF
                    Using s As FileStream = File.OpenRead(Path)
                        Fill(New TnefPart() With {.Content = New MimeContent(s)}.ConvertToMessage())
                    End Using
                Case rdoSaveAsType.olMSG
                    Using msg As New MsgReader.Outlook.Storage.Message(Path)
                        Fill(msg)
                    End Using
                Case Else
                    Throw New COMException("Import type not supported: " & Type)
            End Select
        End Sub

        ' Empties the item for a new message.
        Private Function Reset(ByVal subject As String) As Outlook.MailItem
            Dim m As Outlook.MailItem = Mail
            m.Subject = If(subject, "")
            m.Recipients.Clear()
            m.Attachments.Clear()
            m.SenderName = "" : m.SenderEmailAddress = ""
            m.Body = "" : m.HTMLBody = ""
            Return m
        End Function

        Private Shared Sub Finish(ByVal m As Outlook.MailItem, ByVal signed As Boolean)
            m.To = String.Join("; ", m.Recipients.Where(Function(r) r.Type = 1).Select(Function(r) r.Name))
            m.CC = String.Join("; ", m.Recipients.Where(Function(r) r.Type = 2).Select(Function(r) r.Name))
            m.BodyFormat = If(m.HTMLBody <> "", Outlook.OlBodyFormat.olFormatHTML, Outlook.OlBodyFormat.olFormatPlain)
            m.MessageClass = If(signed, SignedClass, "IPM.Note")
            m.PropertyAccessor.SetProperty(PR_SECURITY_FLAGS, If(signed, 2, 0))
        End Sub

        Private Shared Sub AddAttachment(ByVal m As Outlook.MailItem, ByVal name As String, ByVal data As Byte(), ByVal contentId As String, ByVal ole As Boolean)
            name = Regex.Replace(name, "[\\/:*?""<>|\x00-\x1F]", "_")
            m.Attachments.Add(New Outlook.Attachment() With {.FileName = name, .DisplayName = name, .Data = data,
                .Type = If(ole, Outlook.OlAttachmentType.olOLE, Outlook.OlAttachmentType.olByValue),
                .Hidden = Not String.IsNullOrEmpty(contentId) AndAlso m.HTMLBody.IndexOf("cid:" & contentId, StringComparison.OrdinalIgnoreCase) >= 0})
        End Sub

        Private Sub Fill(ByVal msg As MimeMessage)
            Dim m As Outlook.MailItem = Reset(msg.Subject)
            Dim sender As MailboxAddress = If(msg.From.Mailboxes.FirstOrDefault(), msg.Sender)
            If sender IsNot Nothing Then
                m.SenderName = If(String.IsNullOrEmpty(sender.Name), sender.Address, sender.Name)
                m.SenderEmailAddress = sender.Address
            End If
            For Each list In {msg.To, msg.Cc, msg.Bcc}
                For Each a As MailboxAddress In list.Mailboxes
                    m.Recipients.Add(New Outlook.Recipient() With {.Name = If(String.IsNullOrEmpty(a.Name), a.Address, a.Name), .Address = a.Address,
                                     .SmtpAddress = a.Address, .Type = If(list Is msg.To, 1, If(list Is msg.Cc, 2, 3))})
                Next
            Next
            If msg.Date.Year > 1 Then m.SentOn = msg.Date.LocalDateTime
            Dim received As String = msg.Headers(HeaderId.Received), d As DateTimeOffset
            m.ReceivedTime = If(received IsNot Nothing AndAlso MimeKit.Utils.DateUtils.TryParse(received.Substring(received.LastIndexOf(";"c) + 1), d), d.LocalDateTime, m.SentOn)
            Dim parts As New List(Of MimeEntity)
            Walk(m, msg.Body, parts)
            For Each p As MimeEntity In parts
                If TypeOf p Is MessagePart Then
                    Dim inner As MimeMessage = DirectCast(p, MessagePart).Message
                    Dim name As String = If(p.ContentDisposition?.FileName, p.ContentType.Name)
                    name = If(String.IsNullOrEmpty(name), If(String.IsNullOrEmpty(inner.Subject), "message", inner.Subject), System.IO.Path.GetFileNameWithoutExtension(name))
                    Using ms As New MemoryStream()
                        inner.WriteTo(ms)
                        AddAttachment(m, name & ".eml", ms.ToArray(), p.ContentId, False)
                    End Using
                Else
                    Dim part As MimePart = DirectCast(p, MimePart), ext As String = ""
                    Dim name As String = part.FileName
                    If String.IsNullOrEmpty(name) AndAlso MimeTypes.TryGetExtension(part.ContentType.MimeType, ext) Then name = "attachment" & ext
                    Using ms As New MemoryStream()
                        If part.Content IsNot Nothing Then part.Content.DecodeTo(ms)
                        AddAttachment(m, If(name, "attachment"), ms.ToArray(), part.ContentId, False)
                    End Using
                End If
            Next
            Finish(m, TypeOf msg.Body Is MultipartSigned)
        End Sub

        ' The first plain and HTML text parts that are not attachments are the bodies; the
        ' signature of a signed mail is left out; a TNEF part (winmail.dat) gives its
        ' attachments, not its text.
        Private Shared Sub Walk(ByVal m As Outlook.MailItem, ByVal e As MimeEntity, ByVal parts As List(Of MimeEntity))
            If TypeOf e Is MultipartSigned Then
                Walk(m, DirectCast(e, MultipartSigned)(0), parts)
            ElseIf TypeOf e Is Multipart Then
                For Each child As MimeEntity In DirectCast(e, Multipart)
                    Walk(m, child, parts)
                Next
            ElseIf TypeOf e Is TnefPart Then
                For Each a As MimeEntity In DirectCast(e, TnefPart).ExtractAttachments()
                    If a.IsAttachment OrElse Not TypeOf a Is TextPart Then Walk(m, a, parts)
                Next
            ElseIf TypeOf e Is TextPart AndAlso Not e.IsAttachment AndAlso DirectCast(e, TextPart).IsPlain AndAlso m.Body = "" Then
                m.Body = DirectCast(e, TextPart).Text
            ElseIf TypeOf e Is TextPart AndAlso Not e.IsAttachment AndAlso DirectCast(e, TextPart).IsHtml AndAlso m.HTMLBody = "" Then
                m.HTMLBody = DirectCast(e, TextPart).Text
            ElseIf e IsNot Nothing Then
                parts.Add(e)
            End If
        End Sub

        Private Sub Fill(ByVal msg As MsgReader.Outlook.Storage.Message)
            Dim m As Outlook.MailItem = Reset(msg.Subject)
            If msg.Sender IsNot Nothing Then
                m.SenderEmailAddress = If(msg.Sender.Email, "")
                m.SenderName = If(String.IsNullOrEmpty(msg.Sender.DisplayName), m.SenderEmailAddress, msg.Sender.DisplayName)
            End If
            For Each r As MsgReader.Outlook.Storage.Recipient In msg.Recipients
                Dim email As String = If(r.Email, "")
                m.Recipients.Add(New Outlook.Recipient() With {.Name = If(String.IsNullOrEmpty(r.DisplayName), email, r.DisplayName), .Address = email,
                    .AddressType = If(email.Contains("@"), "SMTP", "EX"), .SmtpAddress = If(email.Contains("@"), email, ""),
                    .Type = If(r.Type = MsgReader.Outlook.RecipientType.Cc, 2, If(r.Type = MsgReader.Outlook.RecipientType.Bcc, 3, 1))})
            Next
            If msg.SentOn.HasValue Then m.SentOn = msg.SentOn.Value.LocalDateTime
            m.ReceivedTime = If(msg.ReceivedOn.HasValue, msg.ReceivedOn.Value.LocalDateTime, m.SentOn)
            m.Body = If(msg.BodyText, "")
            m.HTMLBody = If(msg.BodyHtml, "")
            For Each a As Object In msg.Attachments
                If TypeOf a Is MsgReader.Outlook.Storage.Message Then
                    Dim inner As MsgReader.Outlook.Storage.Message = DirectCast(a, MsgReader.Outlook.Storage.Message)
                    Using ms As New MemoryStream()
                        inner.Save(ms)
                        AddAttachment(m, If(String.IsNullOrEmpty(inner.Subject), "message", inner.Subject) & ".msg", ms.ToArray(), Nothing, False)
                    End Using
                Else
                    Dim att As MsgReader.Outlook.Storage.Attachment = DirectCast(a, MsgReader.Outlook.Storage.Attachment)
                    AddAttachment(m, If(att.FileName, "attachment"), If(att.Data, New Byte() {}), att.ContentId, att.OleAttachment)
                    If att.Hidden Then m.Attachments.Last().Hidden = True
                End If
            Next
            ' MsgReader has already replaced a clear-signed mail's content by the signed content.
            Finish(m, msg.Type = MsgReader.Outlook.MessageType.EmailClearSigned)
        End Sub
    End Class

    ' A signed or encrypted mail; the Outlook item already holds the signed content.
    Public Class RDOEncryptedMessage
        Inherits RDOMail

        Friend Sub New(ByVal item As Outlook.OutlookItem)
            MyBase.New(item)
        End Sub

        Public Function GetDecryptedMessage() As RDOMail
            ' No decrypting happens in this stub: it hands back a plain RDOMail over the very same
            ' item, whereas Redemption returns the decrypted message.
            Return New RDOMail(m_item)
        End Function
    End Class

    ' Wraps an Outlook item; it is no RDOMail.
    <ProgId("SSOutlook.SSSafeMailItem")>
    Public Class SafeMailItem
        ' The Outlook item it wraps.
        Public Property Item As Object

        Public Sub Import(ByVal Path As String, ByVal Type As Integer)
            Call New RDOMail(DirectCast(Item, Outlook.OutlookItem)).Import(Path, Type)
        End Sub
    End Class
End Namespace
