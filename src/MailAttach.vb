''' <summary>
''' Stores one attachment's bytes, written through Data, and reads them back only as Base64 text
''' through B64.
''' </summary>
Public Class MailAttach
    Friend _bytes As Byte()
    Friend WriteOnly Property Data As Byte()
        Set(value As Byte())
            _bytes = value
        End Set
    End Property
    ReadOnly Property B64 As String
        Get
            If _bytes IsNot Nothing Then
                ' Encodes the whole array, so 3 bytes give 4 characters.
                Return Convert.ToBase64String(_bytes, 0, _bytes.Length)
            Else
                Return String.Empty
            End If
        End Get
End Property

    Public Property Size As Long
    Public Property AttachmentId As String
    Property ContentType As String
    Property SafeFileName As String
End Class
