' Object settings, folders, reading, storing and linking mail.
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Public Class MailboxTests
    Private Shared Sub StoreMail(Id As String, AccountId As String, Subject As String, MailDate As Date, Seen As Boolean, Optional Folder As String = "INBOX", Optional From As String = "ana@example.test", Optional Uid As Long = 0)
        ' The BodyText column is built in SQL as 'Body of ' joined to the subject, so a mail
        ' stored with subject "New offer" reads back with body "Body of New offer". Uid defaults
        ' to 0 unless a test needs to filter on it.
        Sql("INSERT INTO Emails (MessageId, MailAccountId, ImapFolder, Subject, BodyText, MailDate, Seen, FromAddress, Uid) VALUES (@id, @a, @f, @s, 'Body of ' || @s, @d, @seen, @from, @uid)",
            New BaseCollection From {{"id", Id}, {"a", AccountId}, {"f", Folder}, {"s", Subject}, {"d", MailDate}, {"seen", Seen}, {"from", From}, {"uid", Uid}})
    End Sub

    Private Shared Function Account() As OBRIVIA.Security.EmailAccount
        Return GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
    End Function

    Private Shared Function P(ParamArray NameValues As Object()) As BaseCollection
        Dim c As New BaseCollection
        For i = 0 To NameValues.Length - 1 Step 2
            ' Arguments are read as name/value pairs, two at a time: P("u", 5, "f", "INBOX") gives
            ' u=5 and f=INBOX. An odd count fails at NameValues(i + 1) because the last name has
            ' no value.
            c(NameValues(i)) = NameValues(i + 1)
        Next
        Return c
    End Function

    Private Shared Function NewTag() As String
        ' The "N" format gives 32 hex digits with no hyphens. Each tag is new, so a message
        ' appended in one test never matches a search made by another test on the same mailbox.
        Return "Test-" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>Appends an unseen message (HTML with an inline image, a file) to the IMAP user's INBOX; Tag is its subject and gives its Message-ID. Its UID.</summary>
    Private Shared Function Put(Tag As String, Optional ImageId As String = "logo@test", Optional FileName As String = "report.txt") As Long
        ' The HTML refers to the image by cid:ImageId, and the linked resource below gets the same
        ' ContentId, so the two stay paired when a test passes a different ImageId.
        Dim body As New MimeKit.BodyBuilder With {.HtmlBody = "<p>Logo: <img src=""cid:" & ImageId & """></p>"}
        ' The image bytes {1, 2, 3} are what GetEmail later returns in Base64 as "AQID".
        body.LinkedResources.Add("logo.png", {1, 2, 3}, New MimeKit.ContentType("image", "png")).ContentId = ImageId
        body.Attachments.Add(FileName, Text.Encoding.UTF8.GetBytes("Weekly report"))
        ' The Message-ID is the tag plus "@obrivia.test", which lets a test rebuild it from the
        ' tag alone.
        Dim m As New MimeKit.MimeMessage With {.Subject = Tag, .MessageId = Tag & "@obrivia.test", .Date = DateTimeOffset.Now, .Body = body.ToMessageBody()}
        m.From.Add(New MimeKit.MailboxAddress("Bob", "bob@partner.example"))
        m.To.Add(New MimeKit.MailboxAddress("Demo", Setting("MAIL_USER")))
        Using c As New MailKit.Net.Imap.ImapClient()
            ' SecureSocketOptions.None opens a plain connection without TLS.
            c.Connect(Setting("MAIL_HOST"), CInt(Setting("IMAP_PORT")), MailKit.Security.SecureSocketOptions.None)
            c.Authenticate(Setting("MAIL_USER"), Setting("MAIL_PASSWORD"))
            ' Append returns the new message's UniqueId and .Value.Id is its numeric UID. The
            ' return happens inside Using, so the client is disposed after the append.
            Return c.Inbox.Append(New MailKit.AppendRequest(m)).Value.Id
        End Using
    End Function

    ''' <summary>Puts a message into INBOX and stores it with SyncDownloadMails; its stored id.</summary>
    Private Shared Function Stored(Tag As String, Optional ImageId As String = "logo@test", Optional FileName As String = "report.txt") As String
        Dim uid = Put(Tag, ImageId, FileName)
        ' The single UID is downloaded and stored. The row is then found again by Uid and folder,
        ' because the stored MessageId is assigned during the download.
        Reception.SyncDownloadMails(Account, "INBOX", New List(Of Long) From {uid}, 50, "demo")
        Return Sql("SELECT MessageId FROM Emails WHERE Uid = @u AND ImapFolder = @f", P("u", uid, "f", "INBOX"))
    End Function

    <Fact>
    Public Sub GetConfigObj_ReadsTheObjectsMailSettings()
        SignIn()
        ' "Customers" has mail settings configured, with Email as its address field and Code as
        ' its key.
        Dim settings = Mail.GetConfigObj("Customers")
        Assert.Equal("Email", settings.EmailField)
        Assert.Equal("Code", settings.KeyProperty)
        ' An object name that has no settings, even one containing a quote, returns Nothing rather
        ' than throwing.
        Assert.Null(Mail.GetConfigObj("No'Such"))
    End Sub

    <Fact>
    Public Sub GetUnreadMails_CountsTheAccountsUnseenMails()
        SignIn()
        Dim id = CreateAccount()
        StoreMail("m1", id, "one", Date.Now, False)
        StoreMail("m2", id, "two", Date.Now, False, "Projects/Alpha")
        StoreMail("m3", id, "three", Date.Now, True)
        StoreMail("m4", "other", "four", Date.Now, False)
        ' Two mails count: m1 and m2 are both unseen and belong to this account, even though m2 is
        ' in another folder. m3 is seen and m4 belongs to another account. A Nothing account gives
        ' 0.
        Assert.Equal(2, Reception.GetUnreadMails(GlobalVars.ConfToken.UserSecurity.EmailAccountSettings))
        Assert.Equal(0, Reception.GetUnreadMails(Nothing))
    End Sub

    <Fact>
    Public Sub ListMails_GivesTheFoldersHeadersNewestFirstWithEachFilter()
        SignIn()
        Dim id = CreateAccount()
        StoreMail("old", id, "Old news", #2026-01-02#, True)
        StoreMail("new", id, "New offer", #2026-03-04#, False, , "bob@example.test", 7)
        StoreMail("newer", id, "Newer offer", #2026-03-06#, False)
        StoreMail("elsewhere", id, "Other folder", #2026-03-05#, False, "Sent")
        Dim account = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        Dim ids = Function(l As List(Of MailHeader)) String.Join(",", l.Select(Function(m) m.MessageId))
        ' With True, seen mails are included and the results are sorted by MailDate, newest first:
        ' newer (Mar 6), new (Mar 4), old (Jan 2). The Sent mail is excluded because only INBOX is
        ' listed.
        Dim all = Reception.ListMails(account, "INBOX", True)
        Assert.Equal("newer,new,old", ids(all))
        ' all(1) is "new", and its body text comes from StoreMail's SQL concatenation.
        Assert.Equal("Body of New offer", all(1).BodyText)
        ' Without the third argument only unseen mails are returned, so "old" drops out.
        Assert.Equal("newer,new", ids(Reception.ListMails(account, "INBOX")))
        Assert.Equal("new", ids(Reception.ListMails(account, "INBOX", True, "BOB@")))
        Assert.Equal("old", ids(Reception.ListMails(account, "INBOX", True, , "news")))
        Assert.Equal("newer", ids(Reception.ListMails(account, "INBOX", True, , , "newer")))
        ' The range Feb 1 to Mar 5 keeps only "new" (Mar 4). "newer" (Mar 6) and "old" (Jan 2)
        ' fall outside it.
        Assert.Equal("new", ids(Reception.ListMails(account, "INBOX", True, , , , "2026-02-01", "2026-03-05")))
        ' 7 is the Uid given to "new" when it was stored.
        Assert.Equal("new", ids(Reception.ListMails(account, "INBOX", True, , , , , , 7)))
        ' A tenth argument of 1 returns just the newest mail.
        Assert.Equal("newer", ids(Reception.ListMails(account, "INBOX", True, , , , , , , 1)))
    End Sub

    <Fact>
    Public Sub TestGetUnreadMails_LogsInAndSearchesTheInbox()
        SignIn()
        Dim ret = NewRet()
        ' CreateAccount returns the new account's id, which is the second argument here.
        Assert.True(Reception.TestGetUnreadMails(Nothing, CreateAccount(), ret))
        Assert.Equal(MailConstants.idmsg_MailConnectionSuccess, ret.SuccessMessage)

        ' The test has only one account, so this update changes its password alone.
        Sql("UPDATE sEmailAccounts SET MailPassword = 'wrong'")
        ret = NewRet()
        ' A failed login returns False and leaves the exception in ret rather than throwing.
        Assert.False(Reception.TestGetUnreadMails(Nothing, Sql("SELECT MailAccountId FROM sEmailAccounts"), ret))
        Assert.NotNull(ret.LastException)
    End Sub

    <Fact>
    Public Sub SetFolders_FillsTheMailboxDropdown()
        SignIn()
        Dim ret = NewRet()
        ' Before any account exists there are no folders to list: SetFolders returns Nothing and
        ' marks ret as failed.
        Assert.Null(Processes.SetFolders(Nothing, ret))
        Assert.False(ret.Success)
        CreateAccount()
        ret = NewRet()
        Dim action = Assert.Single(Processes.SetFolders(Nothing, ret))
        Assert.True(ret.Success)
        Assert.Equal("Buzon", action.PropertyName)
        ' The INBOX item uses "INBOX" both as its key (TablePK) and as its label (TableDS).
        Assert.Contains(action.newSqlItems, Function(i) i("TablePK") = "INBOX" AndAlso i("TableDS") = "INBOX")
        Assert.Contains(action.newSqlItems, Function(i) i("TablePK") = "Projects/Alpha")
    End Sub

    <Fact>
    Public Sub NewFolder_RegistersTheParentFirst()
        SignIn()
        Dim id = CreateAccount()
        ' Another account's "Projects" is not this account's parent.
        Sql("INSERT INTO FFLDRS (MailAccountId, TablePK) VALUES ('other', 'Projects')")
        Assert.True(Processes.NewFolder(Nothing, NewRet(), "Projects/Alpha"))
        ' Rows are aggregated in TablePK order: "Projects" with no parent, then "Alpha" under
        ' "Projects". This shows that the parent row was added for this account and that the
        ' child's label is only the part after "/".
        Assert.Equal("Projects;Alpha<Projects", CStr(Sql("SELECT string_agg(TableDS || COALESCE('<' || ParentId, ''), ';' ORDER BY TablePK) FROM FFLDRS WHERE MailAccountId = @a", P("a", id))))
        Assert.True(Processes.NewFolder(Nothing, NewRet(), "No such folder"))
        ' The count is 3: the other account's row plus this account's two. "No such folder"
        ' returns True but adds no row.
        Assert.Equal(3L, Sql("SELECT COUNT(*) FROM FFLDRS"))
    End Sub

    <Fact>
    Public Sub ListFolders_ReadsImapFirstThenTheDatabase()
        SignIn()
        Dim id = CreateAccount()
        Dim first = Reception.ListFolders(Account)
        Assert.Contains(first, Function(f) f.IsInbox AndAlso f.ImapName = "INBOX")
        Assert.Contains(first, Function(f) f.ImapName = "Sent")
        ' Listing folders from IMAP also writes them to MailFolders, and the Sent folder is
        ' flagged IsSent.
        Assert.Equal(True, Sql("SELECT IsSent FROM MailFolders WHERE MailAccountId = @a AND ImapFolder = @f", P("a", id, "f", "Sent")))
        Sql("INSERT INTO MailFolders (MailAccountId, ImapFolder, FolderId, Parent) VALUES (@a, @f, @n, @p)", P("a", id, "f", "INBOX/Later", "n", "Later", "p", "INBOX"))
        ' The second call shows the row inserted by hand under INBOX as an INBOX subfolder, even
        ' though no such IMAP folder was created.
        Dim inbox = Reception.ListFolders(Account).Single(Function(f) f.IsInbox)
        Assert.Contains(inbox.Folders, Function(f) f.Name = "Later")
    End Sub

    <Fact>
    Public Sub DownloadMails_StopsAtTheLicence_SyncDownloadMailsStoresTheUids()
        SignIn()
        Dim id = CreateAccount()
        ' Without a valid IMAP licence, DownloadMails throws before doing any work.
        ' SyncDownloadMails below still runs in the same setup.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() Reception.DownloadMails(Account, "INBOX"))
        Assert.StartsWith("Imap component is invalid, status=", ex.Message)
        ' The folder is marked Sync = true so the test can check that a successful sync clears the
        ' flag.
        Sql("INSERT INTO MailFolders (MailAccountId, ImapFolder, Sync) VALUES (@a, @f, true)", P("a", id, "f", "INBOX"))
        Dim tag = NewTag()
        Dim uid = Put(tag)
        Assert.True(Reception.SyncDownloadMails(Account, "INBOX", New List(Of Long) From {uid}, 50, "demo"))
        ' The stored row keeps the sender, the unseen state and the attachment flag of the message
        ' appended by Put.
        Assert.Equal(tag, CStr(Sql("SELECT Subject FROM Emails WHERE MailAccountId = @a AND Uid = @u AND HasAttachments AND NOT Seen AND FromAddress = @f", P("a", id, "u", uid, "f", "bob@partner.example"))))
        ' After the download, LastSync is set and both Sync and SyncError are false.
        Assert.Equal(True, Sql("SELECT LastSync IS NOT NULL AND NOT Sync AND NOT SyncError FROM MailFolders WHERE MailAccountId = @a", P("a", id)))
        ' The last event sent goes to "demo" (the last argument of SyncDownloadMails) as
        ' InboxChange for INBOX, with SyncResult = True.
        Dim push = ObriVia.SignalR.Events.EventSender.Fired.Last()
        Assert.Equal(("demo", "InboxChange", "INBOX"), (push.Key, push.Value.masterIdentity, push.Value.detailIdentity))
        Assert.Equal(True, push.Value.sender("SyncResult"))
    End Sub

    <Fact>
    Public Sub ListEmails_StopsAtTheLicenceCheck()
        SignIn()
        CreateAccount()
        Dim ex = Assert.Throws(Of ArgumentException)(Function() Reception.ListEmails(Account))
        Assert.StartsWith("Imap component is invalid, status=", ex.Message)
    End Sub

    <Fact>
    Public Sub GetEmail_ReadsFromTheServerOrTheDatabase()
        SignIn()
        CreateAccount()
        Dim tag = NewTag()
        Dim id = Stored(tag)
        ' In "Server" mode the message is read from IMAP by the stored id, and reading it marks it
        ' seen both in the result and in the Emails row.
        Dim mail = Reception.GetEmail(Account, id, "Server")
        Assert.Equal(tag, mail.Subject)
        Assert.Equal(Sql("SELECT Uid FROM Emails WHERE MessageId = @id", P("id", id)), mail.Uid)
        Assert.True(mail.Seen)
        ' The single inline image carries the bytes {1, 2, 3} from Put, which Base64-encode to
        ' "AQID".
        Assert.Equal("AQID", Assert.Single(mail.Images).B64)
        ' The single attachment keeps its file name, report.txt.
        Assert.Equal("report.txt", Assert.Single(mail.Attachments).SafeFileName)
        Assert.Equal(True, Sql("SELECT Seen FROM Emails WHERE MessageId = @id", P("id", id)))

        Dim file = IO.Path.Combine(Setting("OBRIVIA_DATA"), id & ".png")
        IO.File.WriteAllBytes(file, {4, 5, 6})
        ' The image row points to a file holding {4, 5, 6}. In "SQL" mode that file is read
        ' instead of the server part.
        Sql("INSERT INTO EmailAttachments (MessageId, AttachmentId, SafeFileName, ContentType, Path, Size, IsImage) VALUES (@id, @n, @n, @t, @p, 3, true)", P("id", id, "n", "logo", "t", "image/png", "p", file))
        mail = Reception.GetEmail(Account, id, "SQL")
        Assert.Equal(tag, mail.Subject)
        ' The bytes {4, 5, 6} Base64-encode to "BAUG", which proves the image came from the file
        ' on disk.
        Assert.Equal("BAUG", Assert.Single(mail.Images).B64)
    End Sub

    <Fact>
    Public Sub MarkMessageSeen_SetsTheStoredOrTheImapFlag()
        SignIn()
        Dim id = CreateAccount()
        StoreMail("m1", id, "one", Date.Now, False)
        ' In "SQL" mode only the stored Seen column changes, so m1 never has to exist on the
        ' server.
        Reception.MarkMessageSeen(Account, "m1", "SQL")
        Assert.Equal(True, Sql("SELECT Seen FROM Emails WHERE MessageId = @id", P("id", "m1")))

        Dim tag = NewTag()
        Dim uid = Put(tag)
        ' In "Server" mode the mail is found by its Message-ID header, tag plus "@obrivia.test" as
        ' set in Put.
        Reception.MarkMessageSeen(Account, tag & "@obrivia.test", "Server")
        Using imap As New Limilabs.Client.IMAP.Imap()
            imap.Connect(Setting("MAIL_HOST"), CInt(Setting("IMAP_PORT")), False)
            imap.UseBestLogin(Setting("MAIL_USER"), Setting("MAIL_PASSWORD"))
            imap.SelectInbox()
            ' The \Seen flag is read back with a second IMAP client, so the check does not depend
            ' on Reception's own reading.
            Assert.Contains(imap.GetFlagsByUID(uid), Function(f) f.Name = "\Seen")
        End Using
    End Sub

    <Fact>
    Public Sub LinkEmails_StoresFilesAndLinksBothMails()
        SignIn()
        CreateAccount()
        ' The second mail's image id holds a "/", its file name has no dot.
        Dim ids = {Stored(NewTag()), Stored(NewTag(), "part/logo@test", "README")}
        Dim ret = NewRet()
        ' The ids are joined with "|". The exception message is shown if the assertion fails.
        Assert.True(Processes.LinkEmails(Nothing, ret, String.Join("|", ids), "Customers", "C001", "INBOX"), ret.LastException?.Message)
        For Each id In ids
            Dim folder = IO.Path.Combine(Setting("OBRIVIA_DATA"), "Mails", "Customers", id)
            Assert.True(IO.File.Exists(IO.Path.Combine(folder, "logo@test.png")))
            Assert.True(IO.File.Exists(IO.Path.Combine(folder, If(id = ids(0), "report.txt", "README"))))
            ' Each mail has two attachment rows (the image and the file), and both paths lie under
            ' that mail's folder.
            Assert.Equal(2L, Sql("SELECT COUNT(*) FROM EmailAttachments WHERE MessageId = @id AND Path LIKE @f || '%'", P("id", id, "f", folder)))
            Assert.Equal(True, Sql("SELECT e.IsLinked FROM Emails e JOIN EmailLinks l USING (MessageId) WHERE MessageId = @id AND ObjectName = @o AND ObjectId = @k", P("id", id, "o", "Customers", "k", "C001")))
        Next

        ret = NewRet()
        ' Linking to C999 fails with a fixed message in ret.
        Assert.False(Processes.LinkEmails(Nothing, ret, ids(0), "Customers", "C999", "INBOX"))
        Assert.Equal("Imposible vincular a este objeto", ret.LastException.Message)
        ret = NewRet()
        ' An empty id list still succeeds but leaves a warning.
        Assert.True(Processes.LinkEmails(Nothing, ret, "", "Customers", "C001", "INBOX"))
        Assert.NotNull(ret.WarningMessage)

        ' A stored mail that was deleted from the server is not linked.
        Dim gone = Stored(NewTag())
        Using imap As New Limilabs.Client.IMAP.Imap()
            imap.Connect(Setting("MAIL_HOST"), CInt(Setting("IMAP_PORT")), False)
            imap.UseBestLogin(Setting("MAIL_USER"), Setting("MAIL_PASSWORD"))
            imap.SelectInbox()
            ' The stored Uid is what the server uses to delete the message.
            imap.DeleteMessageByUID(Sql("SELECT Uid FROM Emails WHERE MessageId = @id", P("id", gone)))
        End Using
        ret = NewRet()
        Assert.False(Processes.LinkEmails(Nothing, ret, gone, "Customers", "C001", "INBOX"))
        ' Linking needs the message on the server, so a deleted one fails with the not-found
        ' message.
        Assert.Equal(MailConstants.idmsg_MailNotFound, ret.LastException.Message)
    End Sub
End Class
