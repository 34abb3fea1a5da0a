''' <summary>
''' Flat record of one stored message that adds account and folder ids, threading fields, HTML, text
''' and RTF bodies, and partial, encrypted, signed and linked flags to the header fields.
''' </summary>
Public Class Mails
    Property MessageId As String
    Property HeaderMessageId As String
    Property Uid As Long
    Property MailDate As Date
    Property Subject As String
    Property BodyHtml As String
    Property BodyText As String
    Property BodyRtf As String
    Property InReplyTo As String
    Property PartialId As String
    Property Importance As String
    Property MimeVersion As String
    Property RcptTo As String
    Property ReturnPath As String
    Property MailAccountId As String
    Property FolderId As String
    Property IsForward As Boolean
    Property IsReply As Boolean
    Property IsPartial As Boolean
    Property IsEncrypted As Boolean
    Property IsSigned As Boolean
    Property IsLinked As Boolean
    Property HasAttachments As Boolean
    Property FromAddress As String
    Property FromName As String
    ''' <summary>
    ''' Unlike MailHeader, there are no display-name fields for recipients, only these single
    ''' strings.
    ''' </summary>
    Property MailTo As String
    Property MailCC As String
    Property Seen As Boolean
End Class
