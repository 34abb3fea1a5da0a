' Stand-in for the OBRIVIA platform's web host (the maker's framework, not to be had): the request
' context, session, cache and settings that the host sets, and the signed-in user's token.
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Security

Namespace OBRIVIA
    Public Class Config
        Public Shared ReadOnly Property AppSettings As New AppSettingsCollection
    End Class

    Public Class AppSetting
        Public Property Key As String
        Public Property Value As String
    End Class

    Public Class AppSettingsCollection
        Private ReadOnly _items As New Dictionary(Of String, AppSetting)(StringComparer.OrdinalIgnoreCase)

        Public Function Contains(ByVal Key As String) As Boolean
            Return _items.ContainsKey(Key)
        End Function

        ''' <summary>The setting, or Nothing when it is missing.</summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As AppSetting
            Get
                Return If(_items.ContainsKey(Key), _items(Key), Nothing)
            End Get
        End Property

        Public Sub Add(ByVal Key As String, ByVal Value As String)
            _items(Key) = New AppSetting With {.Key = Key, .Value = Value}
        End Sub
    End Class
End Namespace

Namespace OBRIVIA.Caching
    Public Class MyCache
        Public Shared ReadOnly Property Items As New Dictionary(Of String, Object)

        Public Shared Sub Clear()
            Items.Clear()
        End Sub
    End Class
End Namespace

Namespace OBRIVIA.Web
    Public Class GlobalVars
        Public Shared Property ConfToken As ConfToken

        Public Shared ReadOnly Property IsLoggedIn As Boolean
            Get
                Return ConfToken IsNot Nothing
            End Get
        End Property
    End Class

    Public Class HttpRequest
        Public Property Url As Uri
        Public Property ApplicationPath As String = "/"
    End Class

    Public Class HttpContext
        Public Property Request As New HttpRequest
    End Class

    Public Class HttpContextManager
        Public Shared Property Current As HttpContext
    End Class

    Public Class MySession
        Private Shared ReadOnly _items As New Dictionary(Of String, Object)

        Public Shared Function Contains(ByVal Key As String) As Boolean
            Return _items.ContainsKey(Key)
        End Function

        Public Shared Property Item(ByVal Key As String) As Object
            Get
                Return If(_items.ContainsKey(Key), _items(Key), Nothing)
            End Get
            Set(value As Object)
                _items(Key) = value
            End Set
        End Property

        Public Shared Sub Clear()
            _items.Clear()
        End Sub
    End Class
End Namespace

Namespace OBRIVIA.Configuration.Tokens
    Public Class ConfToken
        Public Property UserSecurity As UserSecurity

        Public Sub New(ByVal UserSecurity As UserSecurity)
            Me.UserSecurity = UserSecurity
        End Sub

        ''' <summary>
        ''' Maps a virtual ("~/a/b/") or UNC-style ("\\server\share\a\") path onto the data folder
        ''' given by the setting OBRIVIA_DATA; a trailing separator is kept.
        ''' </summary>
        Public Function MapPath(ByVal VirtualPath As String) As String
            Dim root = Environment.GetEnvironmentVariable("OBRIVIA_DATA")
            If String.IsNullOrEmpty(root) Then root = IO.Path.Combine(IO.Path.GetTempPath(), "obrivia-data")
            Return IO.Path.Combine(root, VirtualPath.TrimStart("~"c).Replace("\", "/").TrimStart("/"c))
        End Function

        Public Function MapMailPath(ByVal Path As String) As String
            Return MapPath(Path)
        End Function

        ''' <summary>"~/x" becomes a URL under the request's application path.</summary>
        Public Function ResolveUrl(ByVal Url As String) As String
            If Not Url.StartsWith("~/") Then Return Url
            Dim appPath = If(Web.HttpContextManager.Current?.Request.ApplicationPath, "/")
            Return appPath.TrimEnd("/"c) & Url.Substring(1)
        End Function
    End Class
End Namespace
