' Stand-in for the OBRIVIA platform's security types (the maker's framework, not to be had): the
' signed-in user (table sUsers), the user's mail account (sEmailAccounts through cMailUsers, kept in
' the session until MySession.Clear), and Windows impersonation, which here does nothing.
Imports System.Text.RegularExpressions
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Namespace OBRIVIA.Security
    Public Class EmailAccount
        Public Property MailAccountId As String
        Public Property Account As String
        Public Property UserName As String
        Public Property MailPassword As String
        Public Property VisibleName As String
        Public Property PopImapHost As String
        Public Property PopImapPort As Integer
        Public Property SMTPHost As String
        Public Property SMTPPort As Integer
        Public Property UseSSL As Boolean
        Public Property UseTLS As Boolean
        Public Property UseSTARTTLS As Boolean
        Public Property AuthTypeId As String
        Public Property MailAccountEndpointId As String

        Public Sub New()
        End Sub

        ''' <summary>Loads the sEmailAccounts row; the fields stay empty when there is none.</summary>
        Public Sub New(ByVal MailAccountId As String)
            Dim dm As New DataManager()
            Try
                Dim dt = dm.DataTable("SELECT * FROM sEmailAccounts WHERE MailAccountId = @id", New BaseCollection From {{"id", MailAccountId}})
                If dt.Rows.Count = 0 Then Return
                Dim r = dt.Rows(0)
                Dim f = Function(name As String) If(IsDBNull(r(name)), Nothing, r(name))
                Me.MailAccountId = f("MailAccountId")
                Account = f("SourceAccount")
                UserName = f("UserName")
                MailPassword = f("MailPassword")
                VisibleName = f("VisibleName")
                PopImapHost = f("PopImapHost")
                PopImapPort = f("PopImapPort")
                SMTPHost = f("SMTPHost")
                SMTPPort = f("SMTPPort")
                UseSSL = f("UseSSL")
                UseTLS = f("UseTLS")
                UseSTARTTLS = f("UseSTARTTLS")
                AuthTypeId = f("AuthTypeId")
                MailAccountEndpointId = f("MailAccountEndpointId")
            Finally
                dm.Close()
            End Try
        End Sub
    End Class

    Public Class UserSecurity
        Private ReadOnly _fields As New BaseCollection

        Public ReadOnly Property UserId As String
        Public ReadOnly Property UserName As String

        ''' <summary>Signs in a user of the platform's user table by name.</summary>
        Public Sub New(ByVal UserName As String)
            Dim dm As New DataManager()
            Try
                Dim dt = dm.DataTable("SELECT * FROM sUsers WHERE UserName = @n", New BaseCollection From {{"n", UserName}})
                If dt.Rows.Count = 0 Then Throw New ArgumentException("Unknown user " & UserName)
                For Each col As DataColumn In dt.Columns
                    _fields(col.ColumnName) = dt.Rows(0)(col)
                Next
                UserId = _fields("UserId").ToString()
                Me.UserName = _fields("UserName").ToString()
            Finally
                dm.Close()
            End Try
        End Sub

        ''' <summary>The user's mail account, or Nothing; loaded once a session.</summary>
        Public ReadOnly Property EmailAccountSettings As EmailAccount
            Get
                Dim key = "EmailAccountSettings:" & UserId
                If Not MySession.Contains(key) Then
                    Dim dm As New DataManager()
                    Try
                        Dim id = dm.GetValue("SELECT MailAccountId FROM cMailUsers WHERE UserId = @u", New BaseCollection From {{"u", UserId}})
                        Dim account = If(id Is Nothing, Nothing, New EmailAccount(id))
                        MySession.Item(key) = If(account?.MailAccountId Is Nothing, Nothing, account)
                    Finally
                        dm.Close()
                    End Try
                End If
                Return MySession.Item(key)
            End Get
        End Property

        ''' <summary>Replaces each &lt;$ActualUser.Field$&gt; with that field of the user's row.</summary>
        Public Function ParseDefaultVars(ByVal Text As String) As String
            Return Regex.Replace(Text, "<\$ActualUser\.(\w+)\$>", Function(m) If(_fields.ContainsKey(m.Groups(1).Value), _fields(m.Groups(1).Value).ToString(), m.Value))
        End Function
    End Class

    ''' <summary>Windows impersonation: a plain stand-in, the process keeps its own identity.</summary>
    Public Class Impersonate
        Public Sub startImpersonation()
        End Sub

        Public Sub undoImpersonation()
        End Sub
    End Class
End Namespace
