' Stand-in for Mail.dll backed by MailKit (MimeKit): messages, builders for new mail, replies and forwards.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports MimeKit
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME

Namespace Limilabs.Mail
    Public Enum MimeImportance
        Low
        Normal
        High
    End Enum

    ''' <summary>A parsed or built e-mail message.</summary>
    Public Interface IMail
        ReadOnly Property MessageID As String
        Property Subject As String
        ReadOnly Property Text As String
        ReadOnly Property Html As String
        ReadOnly Property Rtf As String
        ReadOnly Property [Date] As Date?
        ReadOnly Property IsForward As Boolean
        ReadOnly Property IsReply As Boolean
        ReadOnly Property Visuals As IList(Of MimeData)
        ReadOnly Property NonVisuals As IList(Of MimeData)
        ReadOnly Property Attachments As IList(Of MimeData)
        ReadOnly Property InReplyTo As String
        ReadOnly Property PartialId As String
        ReadOnly Property Importance As MimeImportance?
        ReadOnly Property MimeVersion As String
        ReadOnly Property IsPartial As Boolean
        ReadOnly Property IsEncrypted As Boolean
        ReadOnly Property IsSigned As Boolean
        ReadOnly Property From As IList(Of MailBox)
        ReadOnly Property [To] As IList(Of MailAddress)
        ReadOnly Property Cc As IList(Of MailAddress)
        Function Reply() As ReplyBuilder
        Function Forward() As ForwardBuilder
    End Interface

    ''' <summary>IMail over a MimeKit.MimeMessage; header values are read when it is made.</summary>
    Friend Class MimeMail
        Implements IMail
        Friend ReadOnly Message As MimeMessage

        Friend Sub New(message As MimeMessage)
            Me.Message = message
            MessageID = message.MessageId
            Html = If(message.HtmlBody, "")
            Text = If(message.TextBody, HtmlToText(message.HtmlBody))
            Rtf = message.BodyParts.OfType(Of TextPart)().FirstOrDefault(Function(p) p.IsRichText AndAlso Not p.IsAttachment)?.Text
            If message.Headers.Contains(HeaderId.Date) AndAlso message.Date <> DateTimeOffset.MinValue Then [Date] = message.Date.LocalDateTime
            InReplyTo = message.InReplyTo
            PartialId = TryCast(message.Body, MessagePartial)?.Id
            IsPartial = TypeOf message.Body Is MessagePartial
            MimeVersion = message.Headers(HeaderId.MimeVersion)?.Trim()
            Importance = ReadImportance(message.Headers)
            Dim all = Entities(message.Body).ToList()
            IsEncrypted = all.Any(Function(e) e.ContentType.IsMimeType("multipart", "encrypted") OrElse IsPkcs7(e, "enveloped-data"))
            IsSigned = all.Any(Function(e) e.ContentType.IsMimeType("multipart", "signed") OrElse IsPkcs7(e, "signed-data"))
            From = message.From.Mailboxes.Select(Function(m) New MailBox(m.Address, m.Name)).ToList()
            [To] = ToMailAddresses(message.To)
            Cc = ToMailAddresses(message.Cc)
            Classify()
        End Sub

        Friend Shared Function Unwrap(mail As IMail) As MimeMessage
            If mail Is Nothing Then Throw New ArgumentNullException(NameOf(mail))
            Return DirectCast(mail, MimeMail).Message
        End Function

        Public ReadOnly Property MessageID As String Implements IMail.MessageID
        Public ReadOnly Property Text As String Implements IMail.Text
        Public ReadOnly Property Html As String Implements IMail.Html
        Public ReadOnly Property Rtf As String Implements IMail.Rtf
        Public ReadOnly Property [Date] As Date? Implements IMail.Date
        Public ReadOnly Property InReplyTo As String Implements IMail.InReplyTo
        Public ReadOnly Property PartialId As String Implements IMail.PartialId
        Public ReadOnly Property Importance As MimeImportance? Implements IMail.Importance
        Public ReadOnly Property MimeVersion As String Implements IMail.MimeVersion
        Public ReadOnly Property IsPartial As Boolean Implements IMail.IsPartial
        Public ReadOnly Property IsEncrypted As Boolean Implements IMail.IsEncrypted
        Public ReadOnly Property IsSigned As Boolean Implements IMail.IsSigned
        Public ReadOnly Property From As IList(Of MailBox) Implements IMail.From
        Public ReadOnly Property [To] As IList(Of MailAddress) Implements IMail.To
        Public ReadOnly Property Cc As IList(Of MailAddress) Implements IMail.Cc
        ''' <summary>Inline parts: Content-Disposition inline, or a Content-Id that the HTML refers to.</summary>
        Public ReadOnly Property Visuals As IList(Of MimeData) = New List(Of MimeData) Implements IMail.Visuals
        Public ReadOnly Property NonVisuals As IList(Of MimeData) = New List(Of MimeData) Implements IMail.NonVisuals
        Public ReadOnly Property Attachments As IList(Of MimeData) = New List(Of MimeData) Implements IMail.Attachments

        Public Property Subject As String Implements IMail.Subject
            Get
                Return Message.Subject
            End Get
            Set(value As String)
                Message.Subject = If(value, "")
            End Set
        End Property

        Public ReadOnly Property IsForward As Boolean Implements IMail.IsForward
            Get
                Return Regex.IsMatch(If(Message.Subject, ""), "^\s*(fw|fwd)\s*:", RegexOptions.IgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsReply As Boolean Implements IMail.IsReply
            Get
                Return Not String.IsNullOrEmpty(InReplyTo) OrElse Regex.IsMatch(If(Message.Subject, ""), "^\s*re\s*:", RegexOptions.IgnoreCase)
            End Get
        End Property

        Private Sub Classify()
            For Each entity In Message.BodyParts
                Dim part = TryCast(entity, MimePart)
                ' Text parts without a file name that are not attachments are the message's body.
                If TypeOf entity Is TextPart AndAlso Not entity.IsAttachment AndAlso String.IsNullOrEmpty(part.FileName) Then Continue For
                If part Is Nothing AndAlso Not TypeOf entity Is MessagePart Then Continue For
                Dim data As MimeData
                Using ms As New MemoryStream()
                    If part IsNot Nothing Then part.Content?.DecodeTo(ms) Else DirectCast(entity, MessagePart).Message?.WriteTo(ms)
                    data = New MimeData(ms.ToArray(), entity.ContentType.MimeType, entity.ContentId, entity.ContentDisposition?.FileName)
                End Using
                Dim inline = String.Equals(entity.ContentDisposition?.Disposition, ContentDisposition.Inline, StringComparison.OrdinalIgnoreCase)
                Dim referenced = Not String.IsNullOrEmpty(entity.ContentId) AndAlso Html.IndexOf("cid:" & entity.ContentId, StringComparison.OrdinalIgnoreCase) >= 0
                If inline OrElse referenced Then Visuals.Add(data) Else NonVisuals.Add(data)
            Next
            For Each d In Visuals.Concat(NonVisuals)
                Attachments.Add(d)
            Next
        End Sub

        ''' <summary>From Importance, X-Priority (its first digit) or Priority; Nothing when none is present.</summary>
        Private Shared Function ReadImportance(headers As HeaderList) As MimeImportance?
            Static words As New Dictionary(Of String, MimeImportance)(StringComparer.OrdinalIgnoreCase) From {
                {"high", MimeImportance.High}, {"urgent", MimeImportance.High}, {"1", MimeImportance.High}, {"2", MimeImportance.High},
                {"normal", MimeImportance.Normal}, {"3", MimeImportance.Normal},
                {"low", MimeImportance.Low}, {"non-urgent", MimeImportance.Low}, {"4", MimeImportance.Low}, {"5", MimeImportance.Low}}
            Dim found As MimeImportance
            For Each name In {"Importance", "X-Priority", "Priority"}
                Dim v = headers(name)?.Trim()
                If name = "X-Priority" AndAlso Not String.IsNullOrEmpty(v) Then v = v.Substring(0, 1)
                If v IsNot Nothing AndAlso words.TryGetValue(v, found) Then Return found
            Next
            Return Nothing
        End Function

        Private Shared Function IsPkcs7(e As MimeEntity, smimeType As String) As Boolean
            Return (e.ContentType.IsMimeType("application", "pkcs7-mime") OrElse e.ContentType.IsMimeType("application", "x-pkcs7-mime")) AndAlso
                String.Equals(e.ContentType.Parameters("smime-type"), smimeType, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Iterator Function Entities(root As MimeEntity) As IEnumerable(Of MimeEntity)
            If root Is Nothing Then Return
            Yield root
            If TypeOf root Is Multipart Then
                For Each child In DirectCast(root, Multipart)
                    For Each e In Entities(child)
                        Yield e
                    Next
                Next
            End If
        End Function

        Public Function Reply() As ReplyBuilder Implements IMail.Reply
            Return New ReplyBuilder(Me)
        End Function

        Public Function Forward() As ForwardBuilder Implements IMail.Forward
            Return New ForwardBuilder(Me)
        End Function

        ''' <summary>The HTML to quote in a reply or forward (the text body made HTML when there is no HTML).</summary>
        Friend Function QuotableHtml() As String
            Return If(String.IsNullOrEmpty(Html), TextToHtml(Text), Html)
        End Function
    End Class

    Friend Module MailText
        Friend Function HtmlToText(html As String) As String
            If String.IsNullOrEmpty(html) Then Return ""
            Dim s = Regex.Replace(html, "<(script|style|head|title)\b[^>]*>.*?</\1\s*>|<!--.*?-->", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\s+", " ")
            ' A run of block tags makes one line break; each <br> makes one.
            s = Regex.Replace(s, "(\s*</?(p|div|tr|li|h[1-6]|blockquote|table|ul|ol)\b[^>]*>\s*)+|<br\s*/?>", vbLf, RegexOptions.IgnoreCase)
            s = WebUtility.HtmlDecode(Regex.Replace(s, "<[^>]*>", "")).Replace(ChrW(160), " "c)
            s = String.Join(vbLf, s.Split(ChrW(10)).Select(Function(l) l.Trim()))
            Return Regex.Replace(s, "\n{3,}", vbLf & vbLf).Trim()
        End Function

        Friend Function TextToHtml(text As String) As String
            Return WebUtility.HtmlEncode(If(text, "")).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>")
        End Function

        Friend Function ToMailAddresses(list As InternetAddressList) As IList(Of MailAddress)
            ' Groups are flattened into their mailboxes.
            Return list.Mailboxes.Select(Function(m) CType(New MailBox(m.Address, m.Name), MailAddress)).ToList()
        End Function

        Friend Function ToMimeKit(a As MailAddress) As MailboxAddress
            Dim box = DirectCast(a, MailBox)
            Return New MailboxAddress(box.Name, If(box.Address, ""))
        End Function

        Friend Function NewSubject(template As String, prefix As String, originalSubject As String) As String
            If template Is Nothing Then Return prefix & originalSubject
            Return template.Replace("[Subject]", If(originalSubject, ""))
        End Function
    End Module

    ''' <summary>Builds a new message; Create() makes the MimeMessage.</summary>
    Public Class MailBuilder
        Public Property Html As String
        Public Property Subject As String
        Public Property From As IList(Of MailBox) = New List(Of MailBox)
        Public Property [To] As IList(Of MailAddress) = New List(Of MailAddress)
        Public Property Cc As IList(Of MailAddress) = New List(Of MailAddress)

        Friend ReadOnly AttachmentList As New List(Of MimeData)
        Friend ReadOnly LinkedResources As New List(Of MimeData)
        Friend InReplyTo As String
        Friend ReadOnly References As New List(Of String)

        ''' <summary>Adds an attachment; its FileName may be set on the returned object until Create().</summary>
        Public Function AddAttachment(data As Byte()) As MimeData
            Dim d As New MimeData(data, Nothing, Nothing, Nothing)
            AttachmentList.Add(d)
            Return d
        End Function

        Public Function Create() As IMail
            Dim m As New MimeMessage()
            m.From.AddRange(From.Select(AddressOf ToMimeKit))
            m.To.AddRange([To].Where(Function(a) TypeOf a Is MailBox).Select(AddressOf ToMimeKit))
            m.Cc.AddRange(Cc.Where(Function(a) TypeOf a Is MailBox).Select(AddressOf ToMimeKit))
            m.Subject = If(Subject, "")
            Dim sender = From.FirstOrDefault()?.Address
            Dim at = If(sender, "").LastIndexOf("@"c)
            m.MessageId = MimeKit.Utils.MimeUtils.GenerateMessageId(If(at >= 0 AndAlso at < sender.Length - 1, sender.Substring(at + 1), "localhost"))
            m.Date = DateTimeOffset.Now
            If Not String.IsNullOrEmpty(InReplyTo) Then m.InReplyTo = InReplyTo
            For Each r In References
                m.References.Add(r)
            Next
            Dim body As New BodyBuilder()
            If String.IsNullOrEmpty(Html) Then
                body.TextBody = ""
            Else
                body.HtmlBody = Html
                body.TextBody = HtmlToText(Html)
            End If
            For Each v In LinkedResources
                Dim entity = body.LinkedResources.Add(v.SafeFileName, v.Data, ParseType(v.ContentType))
                If Not String.IsNullOrEmpty(v.ContentId) Then entity.ContentId = v.ContentId
            Next
            For Each a In AttachmentList
                body.Attachments.Add(If(String.IsNullOrEmpty(a.FileName), a.SafeFileName, a.FileName), a.Data, ParseType(a.ContentType))
            Next
            m.Body = body.ToMessageBody()
            Return New MimeMail(m)
        End Function

        Private Shared Function ParseType(value As String) As ContentType
            Dim type As ContentType = Nothing
            Return If(ContentType.TryParse(If(value, ""), type), type, New ContentType("application", "octet-stream"))
        End Function

        Public Function CreateFromEml(eml As Byte()) As IMail
            Using ms As New MemoryStream(eml)
                Return New MimeMail(MimeMessage.Load(ms))
            End Using
        End Function
    End Class

    ''' <summary>From IMail.Reply: builds a reply that quotes the original HTML.</summary>
    Public Class ReplyBuilder
        Private ReadOnly _original As MimeMail

        Friend Sub New(original As MimeMail)
            _original = original
        End Sub

        Public Property Html As String
        ''' <summary>The new subject; "[Subject]" in it stands for the original subject. Nothing gives "Re: " + subject.</summary>
        Public Property SubjectReplyTemplate As String

        Public Function Reply(from As MailBox) As MailBuilder
            Dim o = _original.Message
            Dim mb As New MailBuilder() With {
                .Subject = NewSubject(SubjectReplyTemplate, "Re: ", o.Subject),
                .Html = If(Html, "") & "<blockquote>" & _original.QuotableHtml() & "</blockquote>"}
            mb.From.Add(from)
            Dim target = If(o.ReplyTo.Mailboxes.Any(), o.ReplyTo, o.From)
            For Each a In ToMailAddresses(target)
                mb.To.Add(a)
            Next
            If Not String.IsNullOrEmpty(o.MessageId) Then
                mb.InReplyTo = o.MessageId
                mb.References.AddRange(o.References)
                mb.References.Add(o.MessageId)
            End If
            mb.LinkedResources.AddRange(_original.Visuals.Where(Function(v) Not String.IsNullOrEmpty(v.ContentId)))
            Return mb
        End Function

        ''' <summary>As Reply, plus the original To (into To) and Cc (into Cc), without the sender's own address.</summary>
        Public Function ReplyToAll(from As MailBox) As MailBuilder
            Dim mb = Reply(from)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {If(from?.Address, "")}
            For Each a In mb.To
                seen.Add(DirectCast(a, MailBox).Address)
            Next
            For Each pair In {(_original.To, mb.To), (_original.Cc, mb.Cc)}
                For Each a In pair.Item1
                    If seen.Add(DirectCast(a, MailBox).Address) Then pair.Item2.Add(a)
                Next
            Next
            Return mb
        End Function
    End Class

    ''' <summary>From IMail.Forward: builds a forward carrying the original HTML (and attachments).</summary>
    Public Class ForwardBuilder
        Private ReadOnly _original As MimeMail

        Friend Sub New(original As MimeMail)
            _original = original
        End Sub

        Public Property Html As String
        ''' <summary>The new subject; "[Subject]" in it stands for the original subject. Nothing gives "Fwd: " + subject.</summary>
        Public Property SubjectReplyTemplate As String
        ''' <summary>When True (the default) the original's attachments (NonVisuals) are added.</summary>
        Public Property IncludeAttachments As Boolean = True

        Public Function Forward(from As MailBox) As MailBuilder
            Dim mb As New MailBuilder() With {
                .Subject = NewSubject(SubjectReplyTemplate, "Fwd: ", _original.Subject),
                .Html = If(Html, "") & _original.QuotableHtml()}
            mb.From.Add(from)
            mb.LinkedResources.AddRange(_original.Visuals.Where(Function(v) Not String.IsNullOrEmpty(v.ContentId)))
            If IncludeAttachments Then mb.AttachmentList.AddRange(_original.NonVisuals)
            Return mb
        End Function
    End Class
End Namespace
