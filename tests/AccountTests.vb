' Mail accounts, their SMTP test and OAuth tokens.
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

''' <summary>
''' Tests of the mail account processes: each test signs in, prepares rows of sEmailAccounts and
''' cMailUsers through the helpers and SQL, runs a process, and checks both the ProcessHelper it
''' fills and the rows left in the database.
''' </summary>
Public Class AccountTests
    Private Shared Function SetAccount(Password As String, VisibleName As String, Optional AuthId As String = "BASIC", Optional Endpoint As Object = "") As ProcessHelper
        Dim ret = NewRet()
        ' The entity is a new, empty row, because the two-argument EntityObject constructor loads
        ' with the filter "false". The host, ports and user come from the settings and the three
        ' flags are fixed, so calls differ only in password, visible name, auth type and endpoint.
        Processes.SetUserMailAccount(New EntityObject("sEmailAccounts", ret.ConfToken), ret, Setting("MAIL_USER"), Password, Setting("MAIL_HOST"), CInt(Setting("IMAP_PORT")),
                                     Setting("MAIL_HOST"), CInt(Setting("SMTP_PORT")), Setting("MAIL_USER"), False, False, False, VisibleName, AuthId, Endpoint)
        Return ret
    End Function

    ''' <summary>An OAuth account of the endpoint, made user 1's, with the given stored tokens.</summary>
    Private Shared Function OAuthAccount(Endpoint As String, Optional TokenType As String = Nothing, Optional Access As String = Nothing, Optional Refresh As String = Nothing) As String
        ' The UPDATE overwrites user 1's token fields and clears Scopes and ExpiryDate, so a later
        ' read sees only what the process under test writes there.
        Dim id = CreateAccount("1", "OAUTH2", Endpoint)
        Sql("UPDATE cMailUsers SET TokenType = @t, AccessToken = @a, RefreshToken = @r, Scopes = NULL, ExpiryDate = NULL WHERE UserId = '1'",
            New BaseCollection From {{"t", TokenType}, {"a", Access}, {"r", Refresh}})
        Return id
    End Function

    Private Shared Function Token(Field As String) As String
        ' Field is spliced into the statement rather than passed as a parameter, since SQL cannot
        ' take a column name as a parameter.
        Return Sql("SELECT " & Field & " FROM cMailUsers WHERE UserId = '1'")?.ToString()
    End Function

    <Fact>
    Public Sub SetUserMailAccount_WritesTheAccountAndTestsIt()
        SignIn()
        ' EmailAccountSettings caches its result in the session even when it is Nothing. This
        ' first read therefore stores Nothing, and the check after the set-up passes only because
        ' that cache is cleared.
        Assert.Null(GlobalVars.ConfToken.UserSecurity.EmailAccountSettings)
        Dim ret = SetAccount(Setting("MAIL_PASSWORD"), "Demo")
        Assert.True(ret.Success, ret.LastException?.Message)
        Assert.Equal("doAjaxPostBack('AccountUp',''); MailPooling();", ret.JSCode)
        Dim id = CStr(Sql("SELECT MailAccountId FROM cMailUsers WHERE UserId = '1'"))
        ' The session was cleared, so the user's account is read anew.
        Assert.Equal(id, GlobalVars.ConfToken.UserSecurity.EmailAccountSettings.MailAccountId)

        ' A wrong password makes the call fail, yet the asserts that follow expect the account to
        ' be written anyway: there is still a single row, and it carries the new visible name.
        ret = SetAccount("wrong-password", "Demo again")
        Assert.False(ret.Success)
        Assert.Contains("Authentication", ret.LastException.Message)
        Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM sEmailAccounts")))
        Assert.Equal("Demo again", CStr(Sql("SELECT VisibleName FROM sEmailAccounts WHERE MailAccountId = @id", New BaseCollection From {{"id", id}})))

        ' Switching the same user to OAUTH2 on endpoint O365 is expected to succeed and return a
        ' ReAuth sign-in call instead of the postback. The existing row is reused rather than a
        ' second one added.
        ret = SetAccount("unused", "Demo", "OAUTH2", "O365")
        Assert.True(ret.Success)
        Assert.StartsWith("ReAuth('" & Setting("OAUTH_URL") & "/demo-tenant/oauth2/", ret.JSCode)
        Assert.Equal(id, CStr(Sql("SELECT MailAccountId FROM sEmailAccounts WHERE MailAccountEndpointId = 'O365'")))
    End Sub

    <Fact>
    Public Sub MailAccountRecords_AreInsertedUpdatedDeletedOnlyWithTheRight()
        Dim token = SignIn()
        Dim entity As New EntityObject("sEmailAccounts", token)
        entity("SourceAccount") = "other@example.test"
        Assert.True(Processes.InsertMailAccount(entity, NewRet()))
        ' Insert reads the row back with its generated key, so the id is available right after the
        ' insert.
        Dim id = entity("MailAccountId")
        ' The id is quoted into the filter because the constructor's filter is raw SQL.
        entity = New EntityObject("sEmailAccounts", "MailAccountId = '" & id & "'", token)
        entity("VisibleName") = "Other"
        Assert.True(Processes.UpdateMailAccount(entity, NewRet()))
        Assert.Equal("Other", CStr(Sql("SELECT VisibleName FROM sEmailAccounts")))

        ' A user without the right is refused each change, and the row stays as it was.
        Dim guest As New EntityObject("sEmailAccounts", "MailAccountId = '" & id & "'", New ConfToken(New UserSecurity("guest")))
        ' The guest's entity is loaded from the stored row, so it is not new. A field is changed
        ' because an Update with no changed fields returns True at once.
        guest("VisibleName") = "Guest"
        ' Each change is wrapped as a function of a fresh ProcessHelper, so the loop can check
        ' every refusal in its own LastException.
        Dim changes As New List(Of Func(Of ProcessHelper, Boolean)) From {
            Function(r) Processes.InsertMailAccount(guest, r), Function(r) Processes.UpdateMailAccount(guest, r), Function(r) Processes.DeleteMailAccount(guest, r)}
        For Each change In changes
            Dim ret = NewRet()
            Assert.False(change(ret))
            Assert.StartsWith("No está permitido", ret.LastException.Message)
        Next
        ' None of the three changes went through, the delete included: the row still holds the
        ' name the signed-in user wrote.
        Assert.Equal("Other", CStr(Sql("SELECT VisibleName FROM sEmailAccounts")))

        ' The first entity is still stored, so its delete is expected to remove the only row.
        Assert.True(Processes.DeleteMailAccount(entity, NewRet()))
        Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM sEmailAccounts")))
    End Sub

    <Fact>
    Public Sub MailAccountChangePassword_StoresTheOwnAccountsPassword()
        Dim token = SignIn()
        Dim id = CreateAccount()
        ' This is a function rather than a value, so each call loads the row afresh and sees the
        ' password stored by the call before.
        Dim entity = Function() New EntityObject("sEmailAccounts", "MailAccountId = '" & id & "'", token)
        Dim ret = NewRet()
        Assert.True(Mail.MailAccountChangePassword(entity(), id, "new-secret", ret))
        Assert.Equal("new-secret", CStr(Sql("SELECT MailPassword FROM sEmailAccounts")))
        ' The user's cached mail account must show the new password as well, not only the table.
        Assert.Equal("new-secret", token.UserSecurity.EmailAccountSettings.MailPassword)

        ret = NewRet()
        ' Setting the same password again still returns True, but it gives a warning and no
        ' success message.
        Assert.True(Mail.MailAccountChangePassword(entity(), id, "new-secret", ret))
        Assert.Equal("You are not changing the password.", ret.WarningMessage)
        Assert.Null(ret.SuccessMessage)

        ret = NewRet()
        ' An id that is not the entity's account is refused without a warning, and the stored
        ' password stays as it was.
        Assert.False(Mail.MailAccountChangePassword(entity(), "other", "x", ret))
        Assert.Null(ret.WarningMessage)
        Assert.Equal("new-secret", CStr(Sql("SELECT MailPassword FROM sEmailAccounts")))
    End Sub

    <Fact>
    Public Sub MailAccountTester_SendsATestMessage()
        SignIn()
        ' A fresh GUID in the subject lets Delivered pick out this test's message.
        Dim subject = "Tester " & Guid.NewGuid().ToString()
        Dim ret = NewRet()
        Assert.True(Mail.MailAccountTester(Nothing, "", Setting("MAIL_USER"), Setting("MAIL_USER"), "Demo", Setting("MAIL_HOST"), Setting("MAIL_HOST"), Setting("MAIL_PASSWORD"),
                                           CInt(Setting("SMTP_PORT")), CInt(Setting("IMAP_PORT")), False, subject, "first@example.test;second@example.test", ret))
        Assert.Equal("EMail Account Ok", ret.SuccessMessage)
        Dim raw = Delivered(subject)
        Assert.Contains("second@example.test", raw)

        ret = NewRet()
        ' The same call with SMTP port 1 is expected to fail and report the failure in
        ' LastException.
        Assert.False(Mail.MailAccountTester(Nothing, "", Setting("MAIL_USER"), Setting("MAIL_USER"), "Demo", Setting("MAIL_HOST"), Setting("MAIL_HOST"), Setting("MAIL_PASSWORD"),
                                            1, CInt(Setting("IMAP_PORT")), False, subject, "first@example.test", ret))
        Assert.NotNull(ret.LastException)
    End Sub

    <Fact>
    Public Sub GetAuthMail_GivesTheSignInLinkOrRefreshes()
        SignIn()
        ' The account has no stored tokens, so getAuthMail is expected to return the O365 sign-in
        ' link with the account id as its state.
        Dim id = OAuthAccount("O365")
        Dim url = Setting("OAUTH_URL")
        Assert.Equal($"ReAuth('{url}/demo-tenant/oauth2/v2.0/authorize?client_id={Setting("OAUTH_CLIENT_ID")}&response_type=code&redirect_uri=http://localhost/obrivia/AuthCallback.aspx" &
                     $"&scope=offline_access%20IMAP.AccessAsUser.All&state={id}');", Processes.getAuthMail(id, "1").AuthJSCode)
        Sql("UPDATE sEmailAccounts SET MailAccountEndpointId = 'GMAIL'")
        Dim gmail = Processes.checkMailToken(New EmailAccount(id), "1")
        ' For the GMAIL endpoint, the state is a 36-character GUID, a colon and the account id.
        ' That is why this check uses a pattern rather than an exact comparison.
        Assert.Matches($"^ReAuth\('{url}/o/oauth2/auth\?client_id={Setting("OAUTH_CLIENT_ID")}&redirect_uri=http://localhost/obrivia/AuthCallback\.aspx&response_type=code" &
                       $"&scope=https://mail\.google\.com/&access_type=offline&state=[0-9a-f-]{{36}}:{id}'\);$", gmail.AuthJSCode)

        ' Without WEBMAILPATH the callback lies under the request's application.
        OBRIVIA.Config.AppSettings.Add("WEBMAILPATH", "")
        ' With WEBMAILPATH empty, the path is built from the request and its application path. The
        ' slash appears exactly once whether the application path is "/obrivia" or "/".
        HttpContextManager.Current.Request.ApplicationPath = "/obrivia"
        Assert.Equal("http://localhost/obrivia/", Processes.GetWebmailPath())
        HttpContextManager.Current.Request.ApplicationPath = "/"
        Assert.Equal("http://localhost/", Processes.GetWebmailPath())
        ' Add overwrites the empty value, which restores the path that the callback URLs above
        ' expect.
        OBRIVIA.Config.AppSettings.Add("WEBMAILPATH", "http://localhost/obrivia/")

        ' A stored GMAIL token with a valid refresh token makes getAuthMail refresh instead of
        ' returning a link. It then reports AuthSuccess, returns no JS, and stores a new access
        ' token starting "at-".
        Sql("UPDATE cMailUsers SET TokenType = 'GMAIL', AccessToken = 'old', RefreshToken = @r WHERE UserId = '1'", New BaseCollection From {{"r", Setting("OAUTH_REFRESH_TOKEN")}})
        Dim refreshed = Processes.getAuthMail(id, "1")
        Assert.True(refreshed.AuthSuccess)
        Assert.Null(refreshed.AuthJSCode)
        Assert.StartsWith("at-", Token("AccessToken"))

        Sql("UPDATE sEmailAccounts SET AuthTypeId = 'BASIC'")
        ' Once the account is BASIC, checkMailToken must not report an auth success.
        Assert.False(Processes.checkMailToken(New EmailAccount(id), "1").AuthSuccess)
    End Sub

    <Fact>
    Public Sub RefreshMailToken_StoresTheProvidersNewTokens()
        SignIn()
        ' A refresh of stored O365 tokens is expected to replace both tokens, store the granted
        ' scopes, and set ExpiryDate about an hour ahead, between 59 and 61 minutes from now.
        Dim id = OAuthAccount("O365", "O365", "old", Setting("OAUTH_REFRESH_TOKEN"))
        Assert.True(Processes.refreshMailToken(id, "1"))
        Assert.StartsWith("at-", Token("AccessToken"))
        Assert.StartsWith("rt-", Token("RefreshToken"))
        Assert.Equal("offline_access IMAP.AccessAsUser.All SMTP.Send", Token("Scopes"))
        Assert.InRange(CDate(Sql("SELECT ExpiryDate FROM cMailUsers WHERE UserId = '1'")), Date.Now.AddMinutes(59), Date.Now.AddMinutes(61))

        ' Gmail keeps its refresh token; the provider's scopes are stored.
        id = OAuthAccount("GMAIL", "GMAIL", "old", Setting("OAUTH_REFRESH_TOKEN"))
        ' Here the second argument is a ProcessHelper rather than the user id "1" used elsewhere.
        Assert.True(Processes.refreshMailToken(id, NewRet()))
        Assert.StartsWith("at-", Token("AccessToken"))
        Assert.Equal(Setting("OAUTH_REFRESH_TOKEN"), Token("RefreshToken"))
        Assert.NotNull(Token("Scopes"))

        ' A refused grant leaves the stored tokens as they were.
        id = OAuthAccount("GMAIL", "GMAIL", "old", "refused-token")
        Assert.False(Processes.refreshMailToken(id, "1"))
        Assert.Equal("old", Token("AccessToken"))
        Assert.Equal("refused-token", Token("RefreshToken"))
        ' An account with no OAuth tokens at all is expected to count as refreshed.
        Assert.True(Processes.refreshMailToken(CreateAccount(), "1"))
    End Sub

    <Fact>
    Public Sub GetMailTokenAndUserInfo_ReadTheStoredValues()
        SignIn()
        Dim id = OAuthAccount("GMAIL", "GMAIL", "gmail-token")
        Assert.Equal("gmail-token", Processes.getMailToken(id))
        ' The lookup by account id and the lookup without an argument must agree on the endpoint,
        ' secret, scopes, account type and token type.
        For Each info In {Processes.getMailUserInfo(id), Processes.getMailUserInfo()}
            Assert.Equal(Setting("OAUTH_URL") & "/token", info.TokenEndpoint)
            Assert.Equal(Setting("OAUTH_CLIENT_SECRET"), info.ClientSecret)
            Assert.Equal("https://mail.google.com/", info.Scopes)
            Assert.Equal("GMAIL", info.AccountTypeId)
            Assert.Equal("GMAIL", info.TokenType)
        Next
        ' A token of another provider's type is not the account's.
        Sql("UPDATE cMailUsers SET TokenType = 'O365' WHERE UserId = '1'")
        Assert.Null(Processes.getMailToken(id))
    End Sub

    <Fact>
    Public Sub TokenLookups_CloseTheirConnections()
        SignIn()
        Dim id = OAuthAccount("GMAIL", "GMAIL", "old", Setting("OAUTH_REFRESH_TOKEN"))
        ' Two connections at most: a lookup that left its own open would soon find none.
        Dim db = Setting("OBRIVIA_DB")
        ' The pool is limited to two connections with a one-second timeout. Each of the three
        ' rounds runs five lookups, fifteen in all, so any lookup that kept its connection would
        ' make a later one time out.
        Environment.SetEnvironmentVariable("OBRIVIA_DB", db & ";Maximum Pool Size=2;Timeout=1")
        Try
            For i = 1 To 3
                Assert.NotNull(Processes.getMailToken(id))
                Assert.Equal("GMAIL", Processes.getMailUserInfo(id).TokenType)
                Assert.Equal("GMAIL", Processes.getMailUserInfo().TokenType)
                Assert.True(Processes.refreshMailToken(id, "1"))
                Assert.True(Processes.getAuthMail(id, "1").AuthSuccess)
            Next
        Finally
            ' This is restored in Finally so that a failed assertion does not leave the small pool
            ' in place for other tests.
            Environment.SetEnvironmentVariable("OBRIVIA_DB", db)
        End Try
    End Sub
End Class
