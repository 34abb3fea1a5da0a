' Template mail, sending, replying, forwarding, deleting and attachments. A sent message is read
' where the SMTP stand-in delivered it; stored originals come from the INBOX through
' SyncDownloadMails or from a send in Mode create.
Imports System.Net.Mail
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Public Class SendingTests
    ''' <summary>
    ''' One file named "a" of type ".pdf" whose data is a Base64 data URL. The sent attachment is
    ''' named "a.pdf", so name and type are joined. Its decoded content is "%PDF-1".
    ''' </summary>
    Private Const Pdf As String = "[{""filename"":""a"",""filetype"":"".pdf"",""filedata"":""data:application/pdf;base64,JVBERi0x""}]"
    Private Const Report As String = "report-0613@partner.example"  ' the demo INBOX mail with report.txt

    Private Shared Function Unique(Prefix As String) As String
        ' The prefix is followed by a space and 32 hex digits, so each subject can serve as a
        ' search key in Delivered and in Emails.
        Return Prefix & " " & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>The delivered message containing Marker, parsed.</summary>
    Private Shared Function Received(Marker As String) As MimeKit.MimeMessage
        Dim raw = Delivered(Marker)
        ' Delivered returns nothing for a marker no delivered message contains, which fails the
        ' test here instead of in the parse below.
        Assert.NotNull(raw)
        Return MimeKit.MimeMessage.Load(New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(raw)))
    End Function

    Private Shared Function Addresses(List As MimeKit.InternetAddressList) As String
        ' Only the addresses are joined, with ";", so they compare directly with the semicolon
        ' lists the tests pass in.
        Return String.Join(";", List.Mailboxes.Select(Function(m) m.Address))
    End Function

    Private Shared Function ImapUids(HeaderMessageId As String) As List(Of Long)
        Using imap As New Limilabs.Client.IMAP.Imap()
            imap.Connect(Setting("MAIL_HOST"), CInt(Setting("IMAP_PORT")), False)
            imap.UseBestLogin(Setting("MAIL_USER"), Setting("MAIL_PASSWORD"))
            imap.SelectInbox()
            ' The search returns the UIDs of INBOX messages with that Message-ID header, or an
            ' empty list when there are none.
            Return imap.Search(Limilabs.Client.IMAP.Expression.Header("Message-ID", HeaderMessageId))
        End Using
    End Function

    ''' <summary>Stores the INBOX message with this Message-ID through SyncDownloadMails; its MessageId.</summary>
    Private Shared Function Synced(HeaderMessageId As String) As String
        ' First throws if the INBOX has no message with that Message-ID.
        Dim uid = ImapUids(HeaderMessageId).First()
        Reception.SyncDownloadMails(GlobalVars.ConfToken.UserSecurity.EmailAccountSettings, "INBOX", New List(Of Long) From {uid}, 50, "demo")
        Return Sql("SELECT MessageId FROM Emails WHERE ImapFolder = @f AND Uid = @u", New BaseCollection From {{"f", "INBOX"}, {"u", uid}})
    End Function

    ''' <summary>Sends a mail with a.pdf in Mode create (stored, linked to Customers C001); its stored MessageId.</summary>
    Private Shared Function SentAndStored(Subject As String) As String
        ' Mode "create" stores the sent mail and links it to Customers C001. The Pdf data becomes
        ' the stored file a.pdf.
        Assert.True(Processes.SendEmail(New EntityCollection, NewRet(), "Customers", "C001", Setting("MAIL_USER"), Subject, "create", DBNull.Value, "Stored <b>body</b>", Pdf))
        ' The stored row is found by subject, which is why callers pass a subject made unique by
        ' Unique.
        Return Sql("SELECT MessageId FROM Emails WHERE Subject = @s", New BaseCollection From {{"s", Subject}})
    End Function

    Private Shared Function Folder(MessageId As String) As String
        ' The trailing "/" lets callers append an attachment file name directly.
        Return GlobalVars.ConfToken.MapMailPath("/Mails/Customers/" & MessageId & "/")
    End Function

    <Fact>
    Public Sub SendTemplateMail_FillsTheTemplateAndSendsToEachList()
        SignIn()
        CreateAccount()
        Dim to1 = Guid.NewGuid().ToString("N") & "@acme.test"
        Dim doc = IO.Path.Combine(IO.Path.GetTempPath(), "note-" & to1 & ".txt")
        IO.File.WriteAllText(doc, "hello")
        Dim customer As New EntityObject("Customers", "Code = 'C001'", GlobalVars.ConfToken)
        ' The template's subject "Welcome to OBRIVIA" replaces the "ignored" subject. The customer
        ' entity fills in the name and code. The third and fourth lists become Reply-To and Cc.
        Assert.True(Mail.SendTemplateMail(to1 & ";x@acme.test", "ignored", "Report ready", "Welcome", New ArrayList From {doc}, customer, "r1@acme.test;r2@acme.test", "c1@acme.test;c2@acme.test"))
        ' The GUID inside the first address serves as the marker for finding the delivered
        ' message.
        Dim m = Received(to1)
        Assert.Equal("Welcome to OBRIVIA", m.Subject)
        Assert.Contains("<p>Hello Demo,</p><p>Report ready</p><p>Customer: Acme Ltd (C001)</p>", m.HtmlBody)
        Assert.Equal(to1 & ";x@acme.test", Addresses(m.To))
        Assert.Equal("c1@acme.test;c2@acme.test", Addresses(m.Cc))
        Assert.Equal("r1@acme.test;r2@acme.test", Addresses(m.ReplyTo))
        ' The attachment's MIME name is the document's file name without its folder.
        Assert.Equal(IO.Path.GetFileName(doc), m.Attachments.Single().ContentType.Name)
        ' A document that can't be read stops the send.
        Assert.Throws(Of LocalizedException)(Function() Mail.SendTemplateMail(to1, "ignored", "Again", "Welcome", New ArrayList From {doc, doc & ".missing"}, customer))
        IO.File.Delete(doc)
    End Sub

    <Fact>
    Public Sub SendTemplateMail_OtherOverloads_FromBccAndTemplateWithoutEntity()
        SignIn()
        CreateAccount()
        Dim subject = Unique("Overload")
        ' This overload takes the From address and display name, a Cc list and a Reply-To.
        Assert.True(Mail.SendTemplateMail(Setting("MAIL_USER"), subject, "<p>two</p>", "sales@obrivia.test", "c1@acme.test;c2@acme.test", "Sales", "r@acme.test"))
        Dim m = Received(subject)
        Assert.Equal(("Sales", "sales@obrivia.test"), (m.From.Mailboxes.Single().Name, m.From.Mailboxes.Single().Address))
        Assert.Equal("c1@acme.test;c2@acme.test", Addresses(m.Cc))
        Assert.Equal("r@acme.test", Addresses(m.ReplyTo))

        subject = Unique("Bcc")
        Assert.True(Mail.SendTemplateMail(Setting("MAIL_USER"), subject, "<p>three</p>", "", "", "", "", "h1@acme.test;h2@acme.test"))
        Dim raw = Delivered(subject)
        ' The Bcc addresses appear only in the envelope recipients (X-RcptTo) and not as a Bcc
        ' header.
        Assert.Contains("X-RcptTo: " & Setting("MAIL_USER") & ", h1@acme.test, h2@acme.test", raw)
        Assert.DoesNotContain("Bcc:", raw)
        ' With an empty From, the sender is the account's display name and address.
        Assert.Contains("""Demo User"" <" & Setting("MAIL_USER") & ">", raw)

        Dim marker = Guid.NewGuid().ToString("N")
        Assert.True(Mail.SendTemplateMail(marker & "@acme.test", "ignored", "<b>html</b>", "plain text", "Welcome"))
        m = Received(marker)
        Assert.Equal("Welcome to OBRIVIA", m.Subject)
        ' With no entity, the template's <$name$> and <$code$> placeholders stay as they are. The
        ' HTML body is wrapped in <p>.
        Assert.Contains("<p><b>html</b></p><p>Customer: <$name$> (<$code$>)</p>", m.HtmlBody)
        Assert.Equal("plain text", m.TextBody)
    End Sub

    <Fact>
    Public Sub SendTemplateMail_RefusesAFileOrAllFilesOverTheSizeLimits()
        SignIn()
        CreateAccount()
        OBRIVIA.Config.AppSettings.Add("MailMaxAttchSizeMb", "5")
        OBRIVIA.Config.AppSettings.Add("MailTotalMaxAttchSizeMb", "10")
        ' New Byte(n - 1) has n elements, so file("big.bin", 5.5) holds 5.5 × 1048576 = 5767168
        ' bytes.
        Dim file = Function(Name As String, Mb As Double) New Attachment(New IO.MemoryStream(New Byte(CInt(Mb * 1048576) - 1) {}), Name)
        ' 5.5 MB is over the 5 MB limit for a single file.
        Dim ex = Assert.Throws(Of LocalizedException)(Function() Mail.SendTemplateMail(Setting("MAIL_USER"), Unique("Big"), "big", "", New List(Of Attachment) From {file("big.bin", 5.5)}))
        Assert.Contains("El documento big.bin excede el tamaño máximo permitido por mail", ex.Message)
        ' Each 4 MB file passes the single-file limit, but together they make 12 MB, which is over
        ' the 10 MB total limit.
        ex = Assert.Throws(Of LocalizedException)(Function() Mail.SendTemplateMail(Setting("MAIL_USER"), Unique("Total"), "total", "", New List(Of Attachment) From {file("a.bin", 4), file("b.bin", 4), file("c.bin", 4)}))
        Assert.Contains("Los documentos adjuntos a este mail exceden los mb máximos permitidos", ex.Message)
    End Sub

    <Fact>
    Public Sub SendEmail_SendsToTheListsAndInModeCreateStoresAndLinks()
        SignIn()
        Dim ret = NewRet()
        ' Without an email account for the user, the send returns False with this message.
        Assert.False(Processes.SendEmail(New EntityCollection, ret, "Customers", "C001", "a@acme.test", "No account", "send", DBNull.Value, "x", DBNull.Value))
        Assert.Equal("No hay una cuenta de correo asociada al usuario.", ret.LastException.Message)

        CreateAccount()
        Dim subject = Unique("Send")
        Assert.True(Processes.SendEmail(New EntityCollection, NewRet(), "Customers", "C001", "a@acme.test;b@acme.test", subject, "send", "c1@acme.test;c2@acme.test", "Hello <b>there</b>", Pdf))
        Dim m = Received(subject)
        Assert.Equal("a@acme.test;b@acme.test", Addresses(m.To))
        Assert.Equal("c1@acme.test;c2@acme.test", Addresses(m.Cc))
        ' The body is wrapped in <p> and its HTML is kept.
        Assert.Equal("<p>Hello <b>there</b></p>", m.HtmlBody)
        Dim pdfPart = Assert.IsType(Of MimeKit.MimePart)(m.Attachments.Single())
        Assert.Equal("a.pdf", pdfPart.FileName)
        Assert.Equal("application/pdf", pdfPart.ContentType.MimeType)
        ' Mode "send" delivers the mail but stores nothing.
        Assert.Equal(0, CLng(Sql("SELECT COUNT(*) FROM Emails")))

        subject = Unique("Create")
        Dim id = SentAndStored(subject)
        ' In mode "create" the stored HeaderMessageId equals the Message-ID of the delivered
        ' message.
        Assert.Equal(Received(subject).MessageId, CStr(Sql("SELECT HeaderMessageId FROM Emails WHERE MessageId = @id", New BaseCollection From {{"id", id}})))
        Assert.Equal("Customers/C001", CStr(Sql("SELECT ObjectName || '/' || ObjectId FROM EmailLinks WHERE MessageId = @id", New BaseCollection From {{"id", id}})))
        ' The stored a.pdf holds the decoded Base64 data from Pdf.
        Assert.Equal("%PDF-1", IO.File.ReadAllText(Folder(id) & "a.pdf"))

        subject = Unique("No attachments")
        ' The attachments argument is optional. Without it the delivered mail has no attachments.
        Assert.True(Processes.SendEmail(New EntityCollection, NewRet(), "Customers", "C001", "a@acme.test", subject, "send", DBNull.Value, "plain"))
        Assert.Empty(Received(subject).Attachments)

        ' STARTTLS on the account's port, to a server whose certificate names only "localhost".
        Sql("UPDATE sEmailAccounts SET UseSTARTTLS = true, SMTPHost = 'localhost', SMTPPort = @p", New BaseCollection From {{"p", Setting("STARTTLS_PORT")}})
        MySession.Clear()
        subject = Unique("Starttls")
        Assert.True(Processes.SendEmail(New EntityCollection, NewRet(), "Customers", "C001", "a@acme.test", subject, "send", DBNull.Value, "tls", DBNull.Value))
        Assert.NotNull(Delivered(subject))
        ' STARTTLS is still on, but the host no longer matches the certificate's only name, so the
        ' handshake fails.
        Sql("UPDATE sEmailAccounts SET SMTPHost = @h", New BaseCollection From {{"h", Setting("MAIL_HOST")}})
        MySession.Clear()
        ret = NewRet()
        Assert.False(Processes.SendEmail(New EntityCollection, ret, "Customers", "C001", "a@acme.test", Unique("Other name"), "send", DBNull.Value, "tls", DBNull.Value))
        ' The TLS failure is returned as False with the exception left in ret, not thrown.
        Assert.IsType(Of MailKit.Security.SslHandshakeException)(ret.LastException)
    End Sub

    <Fact>
    Public Sub ReplyEmail_QuotesTheStoredMailOrTheImapOriginal()
        SignIn()
        CreateAccount()
        ' The stored original's body tag has a class attribute, and the expected reply's body tag
        ' does not.
        Sql("INSERT INTO Emails (MessageId, Subject, BodyHtml, FromAddress, MailDate) VALUES (@id, @s, @h, @f, @d)", New BaseCollection From {
            {"id", "orig"}, {"s", "Order"}, {"h", "<html><body class=""x""><p>Original</p></body></html>"}, {"f", "ana@example.test"}, {"d", #2026-01-02 10:30#}})
        Dim subject = Unique("Re: Order")
        Assert.True(Processes.ReplyEmail(Nothing, NewRet(), "Customers", "C001", "orig", "ana@example.test", subject, "create", DBNull.Value, "My reply", DBNull.Value))
        Dim m = Received(subject)
        ' The reply is laid out as the new text in a div, a rule, a header block (From, the Date
        ' as yyyy-MM-dd HH:mm, Subject), then the original body's content in a blockquote.
        Assert.Equal("<html><body><div>My reply</div><hr/><div>From: ana@example.test<br/>Date: 2026-01-02 10:30<br/>Subject: Order</div><blockquote><p>Original</p></blockquote></body></html>", m.HtmlBody)
        ' Mode "create" also stores the reply and gives it one link.
        Assert.Equal(1, CLng(Sql("SELECT COUNT(*) FROM EmailLinks l JOIN Emails e USING (MessageId) WHERE e.Subject = @s", New BaseCollection From {{"s", subject}})))

        Dim id = Synced(Report)
        subject = Unique("Re:")
        ' In "Server" mode the original is read from IMAP through the stored id of the synced
        ' report mail.
        Assert.True(Processes.ReplyEmail(Nothing, NewRet(), "Customers", "C001", id, "bob@acme.test", subject, "Server", DBNull.Value, "Thanks", DBNull.Value))
        m = Received(subject)
        ' In-Reply-To holds the original's Message-ID, which MimeKit returns without angle
        ' brackets.
        Assert.Equal("report-0613@partner.example", m.InReplyTo)
        Assert.Equal("bob@acme.test", Addresses(m.To))
        Assert.Contains("report attached.", m.HtmlBody)
    End Sub

    <Fact>
    Public Sub ReplyAllEmail_SendsToTheGivenListsOnly()
        SignIn()
        CreateAccount()
        Dim id = Synced(Report)
        Dim subject = Unique("Re all:")
        ' The reply goes only to the To and Cc lists given here.
        Assert.True(Processes.ReplyAllEmail(Nothing, NewRet(), "Customers", "C001", id, "bob@acme.test;x@acme.test", subject, "Server", "c@acme.test", "Thanks all", DBNull.Value))
        Dim m = Received(subject)
        Assert.Equal("report-0613@partner.example", m.InReplyTo)
        Assert.Equal("bob@acme.test;x@acme.test", Addresses(m.To))
        Assert.Equal("c@acme.test", Addresses(m.Cc))

        id = SentAndStored(Unique("Stored"))
        subject = Unique("Re all stored:")
        Assert.True(Processes.ReplyAllEmail(Nothing, NewRet(), "Customers", "C001", id, "a@acme.test;b@acme.test", subject, "create", DBNull.Value, "To all", DBNull.Value))
        m = Received(subject)
        Assert.Equal("a@acme.test;b@acme.test", Addresses(m.To))
        ' The stored original's HTML, "Stored <b>body</b>", is quoted inside <p> in the
        ' blockquote.
        Assert.Contains("<body><div>To all</div>", m.HtmlBody)
        Assert.Contains("<blockquote><p>Stored <b>body</b></p></blockquote></body>", m.HtmlBody)
    End Sub

    <Fact>
    Public Sub ForwardEmail_WithAndWithoutTheOriginalsAttachments()
        SignIn()
        CreateAccount()
        ' The file names of a delivered message's parts are joined with ",", giving "" when it has
        ' no attachments.
        Dim names = Function(Subject As String) String.Join(",", Received(Subject).Attachments.OfType(Of MimeKit.MimePart).Select(Function(p) p.FileName))
        Dim id = Synced(Report)
        For Each attachs In {True, False}
            Dim subject = Unique("Fwd:")
            ' With attachs True the original's report.txt is forwarded; with False nothing is
            ' attached.
            Assert.True(Processes.ForwardEmail(Nothing, NewRet(), "Customers", "C001", id, "carl@acme.test", subject, "Server", attachs, DBNull.Value, "FYI", DBNull.Value))
            Assert.Equal(If(attachs, "report.txt", ""), names(subject))
        Next

        id = SentAndStored(Unique("Stored"))
        For Each attachs In {True, False}
            Dim subject = Unique("Fwd stored:")
            Assert.True(Processes.ForwardEmail(Nothing, NewRet(), "Customers", "C001", id, "carl@acme.test", subject, "create", attachs, DBNull.Value, "FYI", DBNull.Value))
            Assert.Equal(If(attachs, "a.pdf", ""), names(subject))
        Next
    End Sub

    <Fact>
    Public Sub DeleteEmail_ModeCreate_UnlinksAndRemovesTheLastLinkedMailWithItsFiles()
        SignIn()
        CreateAccount()
        Dim id = SentAndStored(Unique("To unlink"))
        Dim p As New BaseCollection From {{"id", id}, {"o", "Customers"}, {"c", "C002"}}
        Sql("INSERT INTO EmailLinks (MessageId, ObjectName, ObjectId) VALUES (@id, @o, @c)", p)
        ' Removing the C001 link keeps the mail and its folder, because the C002 link remains.
        Assert.True(Processes.DeleteEmail(Nothing, NewRet(), "Customers", "C001", id, "create"))
        Assert.Equal("C002", CStr(Sql("SELECT string_agg(ObjectId, ',') FROM EmailLinks WHERE MessageId = @id", p)))
        Assert.True(IO.Directory.Exists(Folder(id)))

        ' Removing the last link deletes the stored mail and its attachment folder.
        Assert.True(Processes.DeleteEmail(Nothing, NewRet(), "Customers", "C002", id, "create"))
        Assert.Equal(0, CLng(Sql("SELECT COUNT(*) FROM Emails WHERE MessageId = @id", p)))
        Assert.False(IO.Directory.Exists(Folder(id)))
    End Sub

    <Fact>
    Public Sub DeleteEmail_OtherModes_RemoveTheMailFromTheDatabaseAndTheServer()
        SignIn()
        CreateAccount()
        Dim subject = Unique("To delete")
        ' The mail is sent to the account's own address so it arrives in the INBOX and can be
        ' synced by its Message-ID.
        Assert.True(Processes.SendEmail(New EntityCollection, NewRet(), "Customers", "C001", Setting("MAIL_USER"), subject, "send", DBNull.Value, "bye", DBNull.Value))
        Dim header = Received(subject).MessageId
        Dim id = Synced(header)
        ' In "Server" mode the mail is removed from Emails and from the IMAP server.
        Assert.True(Processes.DeleteEmail(Nothing, NewRet(), "Customers", "C001", id, "Server"))
        Assert.Equal(0, CLng(Sql("SELECT COUNT(*) FROM Emails")))
        Assert.Empty(ImapUids(header))
    End Sub

    <Fact>
    Public Sub DownloadAttachment_FromTheDatabaseOrFromImap()
        SignIn()
        CreateAccount()
        Dim id = SentAndStored(Unique("With pdf"))
        Dim ret = NewRet()
        Assert.True(Processes.DownloadAttachment(Nothing, ret, id, "a.pdf", "DB"))
        ' In "DB" mode the link points to the stored file, with the path escaped and no delete
        ' flag.
        Assert.Equal("downloadTempFile('/Download.aspx?file=" & Uri.EscapeDataString(Folder(id) & "a.pdf") & "')", ret.JSCode)

        id = Synced(Report)
        ret = NewRet()
        Assert.True(Processes.DownloadAttachment(Nothing, ret, id, "report.txt", "Server"))
        Dim saved = GlobalVars.ConfToken.MapPath("~/Temp/MailClient/") & "report.txt"
        ' In "Server" mode the attachment is saved under Temp/MailClient and the link adds
        ' delete=1.
        Assert.Equal("downloadTempFile('/Download.aspx?file=" & Uri.EscapeDataString(saved) & "&delete=1')", ret.JSCode)
        Assert.StartsWith("Weekly report", IO.File.ReadAllText(saved))

        ' A name the mail has no attachment of gives no link, not even to a file of that name here.
        IO.File.WriteAllText("notes.txt", "not the mail's")
        ret = NewRet()
        ' The file is written to the current directory, and the download still fails because the
        ' mail has no attachment with that name.
        Assert.False(Processes.DownloadAttachment(Nothing, ret, id, "notes.txt", "Server"))
        IO.File.Delete("notes.txt")
    End Sub
End Class
