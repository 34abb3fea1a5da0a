' Two serializable data holders nested in Processes: AuthMail carries an authorization result flag
' and JavaScript for the browser, and MailHelper holds one mail account's provider settings as
' read from cpMailUserGet.
Partial Public Class Processes
    <Serializable()>
    Public Class AuthMail
        Public AuthSuccess As Boolean
        Public AuthJSCode As String
    End Class
    <Serializable()>
    Public Class MailHelper
        Public AuthorizationEndpoint As String
        Public TokenEndpoint As String
        Public ClientId As String
        Public TenantId As String
        Public ClientSecret As String
        Public Scopes As String
        Public AccountTypeId As String
        Public AccountType As String
        Public TokenType As String
    End Class
End Class
