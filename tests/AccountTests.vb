' Jobs 1-4 and 24-26: mail accounts, their SMTP test and OAuth tokens.

Public Class AccountTests
    <Fact>
    Public Sub MailAccountTester_SendsATestMessage()
        SignIn()
        Dim subject = "Tester " & Guid.NewGuid().ToString()
        Dim ret = NewRet()
        Assert.True(Mail.MailAccountTester(Nothing, "", Setting("MAIL_USER"), Setting("MAIL_USER"), "Demo", Setting("MAIL_HOST"), Setting("MAIL_HOST"), Setting("MAIL_PASSWORD"),
                                           CInt(Setting("SMTP_PORT")), CInt(Setting("IMAP_PORT")), False, subject, "first@example.test;second@example.test", ret))
        Assert.Equal("EMail Account Ok", ret.SuccessMessage)
        Dim raw = Delivered(subject)
        Assert.Contains("second@example.test", raw)

        ret = NewRet()
        Assert.False(Mail.MailAccountTester(Nothing, "", Setting("MAIL_USER"), Setting("MAIL_USER"), "Demo", Setting("MAIL_HOST"), Setting("MAIL_HOST"), Setting("MAIL_PASSWORD"),
                                            1, CInt(Setting("IMAP_PORT")), False, subject, "first@example.test", ret))
        Assert.NotNull(ret.LastException)
    End Sub
End Class
