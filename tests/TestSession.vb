' The platform's part for the tests: the settings, request and signed-in user that the host sets,
' and a known database state. Needs the services of stubs/services.sh (their settings in the
' environment).
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestSession
    Public Function Setting(Name As String) As String
        Dim value = Environment.GetEnvironmentVariable(Name)
        If String.IsNullOrEmpty(value) Then Throw New InvalidOperationException(Name & " is not set: eval ""$(bash stubs/services.sh)"" first")
        Return value
    End Function

    ''' <summary>Empties the module's tables, signs the user in and returns the token.</summary>
    Public Function SignIn(Optional UserName As String = "demo") As ConfToken
        Sql("TRUNCATE Emails, EmailAttachments, EmailLinks, MailFolders, FFLDRS, sEmailAccounts; UPDATE cMailUsers SET MailAccountId = NULL, TokenType = NULL, AccessToken = NULL, RefreshToken = NULL")
        OBRIVIA.Config.AppSettings.Add("WEBMAILPATH", "http://localhost/obrivia/")
        OBRIVIA.Config.AppSettings.Add("UseEncode", "false")
        HttpContextManager.Current = New HttpContext()
        HttpContextManager.Current.Request.Url = New Uri("http://localhost/obrivia/Default.aspx")
        MySession.Clear()
        GlobalVars.ConfToken = New ConfToken(New UserSecurity(UserName))
        Return GlobalVars.ConfToken
    End Function

    ''' <summary>A BASIC account on the IMAP and SMTP stand-ins, made the user's; its id.</summary>
    Public Function CreateAccount(Optional UserId As String = "1", Optional AuthTypeId As String = "BASIC", Optional EndpointId As String = Nothing) As String
        Dim p As New BaseCollection From {{"a", Setting("MAIL_USER")}, {"pw", Setting("MAIL_PASSWORD")}, {"h", Setting("MAIL_HOST")},
            {"ip", Setting("IMAP_PORT")}, {"sp", Setting("SMTP_PORT")}, {"t", AuthTypeId}, {"e", EndpointId}, {"u", UserId}}
        Dim id = Sql("INSERT INTO sEmailAccounts (SourceAccount, MailPassword, PopImapHost, PopImapPort, SMTPHost, SMTPPort, UserName, VisibleName, AuthTypeId, MailAccountEndpointId) " &
                     "VALUES (@a, @pw, @h, @ip, @h, @sp, @a, 'Demo User', @t, @e) RETURNING MailAccountId", p)
        p("id") = id
        Sql("UPDATE cMailUsers SET MailAccountId = @id WHERE UserId = @u", p)
        MySession.Clear()
        Return id
    End Function

    Public Function Sql(Text As String, Optional Params As BaseCollection = Nothing) As Object
        Dim dm As New DataManager()
        Try
            Return dm.GetValue(Text, Params)
        Finally
            dm.Close()
        End Try
    End Function

    Public Function NewRet() As ProcessHelper
        Return New ProcessHelper With {.ConfToken = GlobalVars.ConfToken}
    End Function

    ''' <summary>The raw text of the first message that the SMTP stand-in delivered containing Text.</summary>
    Public Function Delivered(Text As String) As String
        For attempt = 1 To 50
            For Each f In IO.Directory.GetFiles(Setting("MAILDIR"), "*", IO.SearchOption.AllDirectories).Where(Function(x) {"new", "cur"}.Contains(IO.Path.GetFileName(IO.Path.GetDirectoryName(x))))
                Dim raw = IO.File.ReadAllText(f)
                If raw.Contains(Text) Then Return raw
            Next
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function
End Module
