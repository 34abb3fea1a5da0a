' A plain stand-in for an OAuth sign-in service's token endpoint (local tests and demos only).
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Web

''' <summary>
''' Answers refresh_token grants on any path ending in "/token" and, for the IMAP server's
''' oauth2 passdb, token checks on paths ending in "/introspect" or "/tokeninfo".
''' Settings: --port, --client-id, --client-secret, --refresh-token, --user, --scope
''' (or the environment variables OAUTH_PORT, OAUTH_CLIENT_ID, OAUTH_CLIENT_SECRET,
''' OAUTH_REFRESH_TOKEN, MAIL_USER, OAUTH_SCOPE). Issued tokens live in memory only.
''' </summary>
Module Program
    Private ReadOnly Args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly RefreshTokens As New HashSet(Of String)
    Private ReadOnly AccessTokens As New Dictionary(Of String, DateTime)
    Private ClientId, ClientSecret, MailUser, DefaultScope As String
    Private Const Lifetime As Integer = 3600

    Function Setting(name As String, envName As String, fallback As String) As String
        Dim value As String = Nothing
        If Args.TryGetValue(name, value) Then Return value
        value = Environment.GetEnvironmentVariable(envName)
        Return If(String.IsNullOrEmpty(value), fallback, value)
    End Function

    Function Main(commandLine As String()) As Integer
        For i = 0 To commandLine.Length - 2 Step 2
            Args(commandLine(i).TrimStart("-"c)) = commandLine(i + 1)
        Next
        Dim port = Setting("port", "OAUTH_PORT", "10080")
        ClientId = Setting("client-id", "OAUTH_CLIENT_ID", "obrivia-demo-client")
        ClientSecret = Setting("client-secret", "OAUTH_CLIENT_SECRET", "obrivia-demo-secret")
        MailUser = Setting("user", "MAIL_USER", "demo@obrivia.test")
        DefaultScope = Setting("scope", "OAUTH_SCOPE", "https://mail.example/IMAP.AccessAsUser.All offline_access")
        RefreshTokens.Add(Setting("refresh-token", "OAUTH_REFRESH_TOKEN", "obrivia-demo-refresh-token"))

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        Try
            listener.Start()
        Catch ex As Exception
            Console.Error.WriteLine($"Cannot listen on 127.0.0.1:{port}: {ex.Message}")
            Return 1
        End Try
        Console.WriteLine($"OAuth stand-in listening on http://127.0.0.1:{port}/ for client {ClientId}")
        Do
            Dim context = listener.GetContext()
            Try
                Handle(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Reply(context, 500, New With {.error = "server_error"})
            End Try
        Loop
    End Function

    Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim body As String = ""
        If request.HasEntityBody Then
            Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
        End If
        Dim form = HttpUtility.ParseQueryString(body)
        Dim path = request.Url.AbsolutePath.TrimEnd("/"c)
        If request.HttpMethod = "POST" AndAlso path.EndsWith("/token", StringComparison.OrdinalIgnoreCase) Then
            IssueTokens(context, form)
        ElseIf path.EndsWith("/introspect", StringComparison.OrdinalIgnoreCase) OrElse
               path.EndsWith("/tokeninfo", StringComparison.OrdinalIgnoreCase) Then
            Introspect(context, If(form("token"), If(request.QueryString("access_token"), Bearer(request))))
        Else
            Reply(context, 404, New With {.error = "not_found"})
        End If
    End Sub

    Sub IssueTokens(context As HttpListenerContext, form As NameValueCollection)
        Dim id = form("client_id"), secret = form("client_secret")
        Dim basic = context.Request.Headers("Authorization")
        If basic IsNot Nothing AndAlso basic.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
            Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(basic.Substring(6).Trim())).Split(":"c, 2)
            id = HttpUtility.UrlDecode(pair(0))
            secret = If(pair.Length > 1, HttpUtility.UrlDecode(pair(1)), Nothing)
        End If
        ' A wrong client gets 400 here even when it signed in through a Basic header, where the
        ' OAuth standard requires 401 with a WWW-Authenticate header.
        If id <> ClientId OrElse secret <> ClientSecret Then
            Reply(context, 400, New With {.error = "invalid_client"})
        ElseIf form("grant_type") <> "refresh_token" OrElse Not RefreshTokens.Contains(If(form("refresh_token"), "")) Then
            Reply(context, 400, New With {.error = "invalid_grant"})
        Else
            Dim access = NewToken("at-"), refresh = NewToken("rt-")
            AccessTokens(access) = DateTime.UtcNow.AddSeconds(Lifetime)
            RefreshTokens.Add(refresh)
            Dim scope = If(String.IsNullOrWhiteSpace(form("scope")), DefaultScope, form("scope"))
            Reply(context, 200, New With {.access_token = access, .refresh_token = refresh, .scope = scope,
                                          .expires_in = Lifetime, .token_type = "Bearer"})
        End If
    End Sub

    Sub Introspect(context As HttpListenerContext, token As String)
        Dim expiry As DateTime
        ' No client credentials are asked for here, though the OAuth introspection standard
        ' requires the caller to be authorized. A live token always reports the fixed MailUser and
        ' DefaultScope, not the scope it was issued with.
        If token IsNot Nothing AndAlso AccessTokens.TryGetValue(token, expiry) AndAlso expiry > DateTime.UtcNow Then
            Reply(context, 200, New With {.active = True, .username = MailUser, .email = MailUser,
                                          .scope = DefaultScope, .token_type = "Bearer"})
        Else
            Reply(context, 200, New With {.active = False})
        End If
    End Sub

    Function Bearer(request As HttpListenerRequest) As String
        Dim header = request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return header.Substring(7).Trim()
    End Function

    Function NewToken(prefix As String) As String
        Return prefix & Convert.ToBase64String(RandomNumberGenerator.GetBytes(32)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Sub Reply(context As HttpListenerContext, status As Integer, payload As Object)
        Dim bytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(payload))
        Console.WriteLine($"{DateTime.UtcNow:O} {context.Request.HttpMethod} {context.Request.Url.AbsolutePath} -> {status}")
        With context.Response
            .StatusCode = status
            .ContentType = "application/json; charset=utf-8"
            .Headers("Cache-Control") = "no-store"
            .ContentLength64 = bytes.Length
            .OutputStream.Write(bytes, 0, bytes.Length)
            .Close()
        End With
    End Sub
End Module
