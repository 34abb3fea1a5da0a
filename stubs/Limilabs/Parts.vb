' Stand-in for Mail.dll backed by MailKit (MimeKit): addresses, MIME data and licensing.
Imports System.IO
Imports System.Text

Namespace Limilabs.Mail.Headers
    Public MustInherit Class MailAddress
        Public Property Name As String
    End Class

    ''' <summary>A single mailbox (groups are flattened into mailboxes).</summary>
    Public Class MailBox
        Inherits MailAddress
        Public Sub New(address As String)
            Me.New(address, Nothing)
        End Sub

        Public Sub New(address As String, name As String)
            Me.Address = address?.Trim()
            Me.Name = name
        End Sub

        Public Property Address As String
    End Class
End Namespace

Namespace Limilabs.Mail.MIME
    ''' <summary>An attachment or inline part: decoded content plus its type, id and file name.</summary>
    Public Class MimeData
        Private ReadOnly _contentType As String

        Friend Sub New(data As Byte(), contentType As String, contentId As String, fileName As String)
            Me.Data = If(data, Array.Empty(Of Byte)())
            _contentType = contentType
            Me.ContentId = contentId
            Me.FileName = fileName
        End Sub

        ''' <summary>The MIME type, e.g. "image/png" (guessed from FileName when the part did not give one).</summary>
        Public ReadOnly Property ContentType As String
            Get
                Return If(_contentType, MimeKit.MimeTypes.GetMimeType(If(FileName, "")))
            End Get
        End Property

        Public ReadOnly Property ContentId As String
        Public ReadOnly Property Data As Byte()
        Public Property FileName As String

        Public ReadOnly Property Size As Long
            Get
                Return Data.LongLength
            End Get
        End Property

        ''' <summary>FileName without characters invalid in a file name; built from ContentId or "attachment" when there is none.</summary>
        Public ReadOnly Property SafeFileName As String
            Get
                Dim name = FileName
                If String.IsNullOrWhiteSpace(name) Then
                    Dim ext As String = Nothing
                    If Not MimeKit.MimeTypes.TryGetExtension(ContentType, ext) Then ext = ""
                    name = If(String.IsNullOrEmpty(ContentId), "attachment", ContentId) & ext
                End If
                Dim invalid As New HashSet(Of Char)(Path.GetInvalidFileNameChars().Concat("\/:*?""<>|"))
                Dim sb As New StringBuilder()
                For Each c In name
                    If Not invalid.Contains(c) AndAlso Not Char.IsControl(c) Then sb.Append(c)
                Next
                Dim result = sb.ToString().Trim()
                Return If(result.Length = 0, "attachment", result)
            End Get
        End Property

        Public Sub Save(path As String)
            File.WriteAllBytes(path, Data)
        End Sub
    End Class
End Namespace

Namespace Limilabs.Mail.Licensing
    Public Enum LicenseStatus
        Valid
        NoLicenseFile
        Invalid
    End Enum

    Public Class LicenseHelper
        ''' <summary>
        ''' This stand-in carries no licence: it ALWAYS returns NoLicenseFile, never Valid. No key,
        ''' setting or date changes that.
        ''' </summary>
        Public Shared Function GetLicenseStatus() As LicenseStatus
            Return LicenseStatus.NoLicenseFile
        End Function
    End Class
End Namespace
