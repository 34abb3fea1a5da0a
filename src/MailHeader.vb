''' <summary>
''' Carries the summary fields of one message: ids, date, subject, sender, recipients, plain-text
''' body and flags, all as auto-implemented properties.
''' </summary>
Public Class MailHeader
       ''' <summary>
       ''' Leaves every property at its default: Nothing for strings, 0 for Uid, False for flags.
       ''' </summary>
       Public Sub New()

       End Sub

#Region "Properties"

       Property MessageId As String
       Property Uid As Long
       Property MailDate As Date
       Property Subject As String
       Property FromName As String
       Property FromAddress As String
       Property MailTo As String
       Property MailToName As String
       Property MailCC As String
       Property MailCCName As String
       Property BodyText As String
       Property HasAttachments As Boolean
       Property IsForward As Boolean
       Property IsReply As Boolean
       Property Seen As Boolean
       Property IsLink As Boolean

#End Region

End Class
