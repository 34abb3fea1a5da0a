''' <summary>
''' Extends the header with an HTML body plus image and attachment lists; the second constructor
''' copies every header property from an existing header and leaves the new members unset.
''' </summary>
Public Class MailItem
	Inherits MailHeader

       Property BodyHTML As String
	''' <summary>
	''' Both constructors leave these lists as Nothing, so callers must create them before adding
	''' items.
	''' </summary>
	Property Images As List(Of MailAttach)
	Property Attachments As List(Of MailAttach)

       Public Sub New()

       End Sub

       Public Sub New(itm As MailHeader)
           Me.MessageId = itm.MessageId
           Me.Uid = itm.Uid
           Me.MailDate = itm.MailDate
           Me.Subject = itm.Subject
           Me.FromName = itm.FromName
           Me.FromAddress = itm.FromAddress
           Me.MailTo = itm.MailTo
           Me.MailToName = itm.MailToName
           Me.MailCC = itm.MailCC
           Me.MailCCName = itm.MailCCName
           Me.BodyText = itm.BodyText
           Me.HasAttachments = itm.HasAttachments
           Me.IsForward = itm.IsForward
           Me.IsReply = itm.IsReply
           Me.Seen = itm.Seen
           Me.IsLink = itm.IsLink
       End Sub
   End Class
