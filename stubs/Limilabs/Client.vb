' Stand-in for Mail.dll backed by MailKit: certificate event arguments and the SMTP client.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports MailKit.Security
Imports Limilabs.Client

Namespace Limilabs.Client
    ''' <summary>Raised when a server presents its TLS certificate; the handler sets IsValid.</summary>
    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs
        Public Sub New(certificate As X509Certificate, sslPolicyErrors As SslPolicyErrors)
            Me.Certificate = certificate
            Me.SslPolicyErrors = sslPolicyErrors
            IsValid = (sslPolicyErrors = SslPolicyErrors.None)
        End Sub

        Public ReadOnly Property Certificate As X509Certificate
        Public ReadOnly Property SslPolicyErrors As SslPolicyErrors
        Public Property IsValid As Boolean
    End Class
End Namespace

Namespace Limilabs.Client.SMTP
    ' MailKit chooses STARTTLS when it connects, so Connect(host) only remembers host and port 25:
    ' StartTLS() then connects with STARTTLS, and any other call made first connects in plain text.
    Public Class Smtp
        Implements IDisposable
        Private ReadOnly _client As New MailKit.Net.Smtp.SmtpClient()
        Private _host As String
        Private _port As Integer
        Private _pending As Boolean

        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Public Sub New()
            _client.ServerCertificateValidationCallback = AddressOf OnServerCertificate
            ' As SslStream by default: no revocation check (the local test CA publishes no CRL).
            _client.CheckCertificateRevocation = False
        End Sub

        Private Function OnServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            Dim e As New ServerCertificateValidateEventArgs(certificate, errors)
            RaiseEvent ServerCertificateValidate(Me, e)
            Return e.IsValid
        End Function

        Public Sub Connect(host As String)
            _host = host
            _port = 25
            _pending = True
        End Sub

        Public Sub Connect(host As String, port As Integer, useSsl As Boolean)
            _host = host
            _port = port
            _pending = False
            _client.Connect(host, port, If(useSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
        End Sub

        ''' <summary>Secures the connection with STARTTLS (reconnecting when a plain connection is already open).</summary>
        Public Sub StartTLS()
            If _client.IsConnected Then
                If _client.IsSecure Then Return
                _client.Disconnect(True)
            ElseIf _host Is Nothing Then
                Throw New InvalidOperationException("Connect must be called before StartTLS.")
            End If
            _pending = False
            _client.Connect(_host, _port, SecureSocketOptions.StartTls)
        End Sub

        Private Sub EnsureConnected()
            If Not _pending Then Return
            _pending = False
            _client.Connect(_host, _port, SecureSocketOptions.None)
        End Sub

        ''' <summary>Logs in with user/password when the server offers AUTH; a server without AUTH needs no login.</summary>
        Public Sub UseBestLogin(user As String, password As String)
            EnsureConnected()
            If _client.AuthenticationMechanisms.Count > 0 Then _client.Authenticate(user, password)
        End Sub

        Public Sub LoginOAUTH2(user As String, accessToken As String)
            EnsureConnected()
            _client.Authenticate(New SaslMechanismOAuth2(user, accessToken))
        End Sub

        ''' <summary>Sends the message; a refusal by the server throws MailKit's exception.</summary>
        Public Function SendMessage(mail As Limilabs.Mail.IMail) As SendMessageResult
            EnsureConnected()
            _client.Send(Limilabs.Mail.MimeMail.Unwrap(mail))
            Return New SendMessageResult(SendMessageStatus.Success)
        End Function

        Public Sub Close()
            _pending = False
            If _client.IsConnected Then _client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Close()
            Catch ex As Exception
                ' Dispose must not throw when the connection is already broken.
            End Try
            _client.Dispose()
        End Sub
    End Class

    Public Enum SendMessageStatus
        Success
        Failure
    End Enum

    Public Class SendMessageResult
        Public Sub New(status As SendMessageStatus)
            Me.Status = status
        End Sub

        Public ReadOnly Property Status As SendMessageStatus
    End Class
End Namespace
