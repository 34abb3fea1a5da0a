' Jobs 6-17: object settings, folders, reading, storing and linking mail.
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Public Class MailboxTests
    Private Shared Sub StoreMail(Id As String, AccountId As String, Subject As String, MailDate As Date, Seen As Boolean, Optional Folder As String = "INBOX", Optional From As String = "ana@example.test", Optional Uid As Long = 0)
        Sql("INSERT INTO Emails (MessageId, MailAccountId, ImapFolder, Subject, BodyText, MailDate, Seen, FromAddress, Uid) VALUES (@id, @a, @f, @s, 'Body of ' || @s, @d, @seen, @from, @uid)",
            New BaseCollection From {{"id", Id}, {"a", AccountId}, {"f", Folder}, {"s", Subject}, {"d", MailDate}, {"seen", Seen}, {"from", From}, {"uid", Uid}})
    End Sub

    <Fact>
    Public Sub GetConfigObj_ReadsTheObjectsMailSettings()
        SignIn()
        Dim settings = Mail.GetConfigObj("Customers")
        Assert.Equal("Email", settings.EmailField)
        Assert.Equal("Code", settings.KeyProperty)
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
        Assert.Equal(2, Reception.GetUnreadMails(GlobalVars.ConfToken.UserSecurity.EmailAccountSettings))
        Assert.Equal(0, Reception.GetUnreadMails(Nothing))
    End Sub

    <Fact>
    Public Sub ListMails_GivesTheFoldersHeadersNewestFirst()
        SignIn()
        Dim id = CreateAccount()
        StoreMail("old", id, "Old news", #2026-01-02#, True)
        StoreMail("new", id, "New offer", #2026-03-04#, False, , "bob@example.test", 7)
        StoreMail("elsewhere", id, "Other folder", #2026-03-05#, False, "Sent")
        Dim account = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        Dim all = Reception.ListMails(account, "INBOX", True)
        Assert.Equal({"new", "old"}, all.Select(Function(m) m.MessageId))
        Assert.Equal("Body of New offer", all(0).BodyText)
        Assert.Equal(7, all(0).Uid)
    End Sub

    <Fact>
    Public Sub ListMails_AppliesEachFilter()
        SignIn()
        Dim id = CreateAccount()
        StoreMail("old", id, "Old news", #2026-01-02#, True)
        StoreMail("new", id, "New offer", #2026-03-04#, False, , "bob@example.test", 7)
        StoreMail("newer", id, "Newer offer", #2026-03-06#, False)
        Dim account = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        Dim ids = Function(l As List(Of MailHeader)) String.Join(",", l.Select(Function(m) m.MessageId))
        Assert.Equal("newer,new", ids(Reception.ListMails(account, "INBOX")))
        Assert.Equal("new", ids(Reception.ListMails(account, "INBOX", True, "BOB@")))
        Assert.Equal("old", ids(Reception.ListMails(account, "INBOX", True, , "news")))
        Assert.Equal("newer", ids(Reception.ListMails(account, "INBOX", True, , , "newer")))
        Assert.Equal("new", ids(Reception.ListMails(account, "INBOX", True, , , , "2026-02-01", "2026-03-05")))
        Assert.Equal("new", ids(Reception.ListMails(account, "INBOX", True, , , , , , 7)))
        Assert.Equal("newer", ids(Reception.ListMails(account, "INBOX", True, , , , , , , 1)))
    End Sub

    <Fact>
    Public Sub TestGetUnreadMails_LogsInAndSearchesTheInbox()
        SignIn()
        Dim ret = NewRet()
        Assert.True(Reception.TestGetUnreadMails(Nothing, CreateAccount(), ret))
        Assert.Equal(MailConstants.idmsg_MailConnectionSuccess, ret.SuccessMessage)

        Sql("UPDATE sEmailAccounts SET MailPassword = 'wrong'")
        ret = NewRet()
        Assert.False(Reception.TestGetUnreadMails(Nothing, Sql("SELECT MailAccountId FROM sEmailAccounts"), ret))
        Assert.NotNull(ret.LastException)
    End Sub
End Class
