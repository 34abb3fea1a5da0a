''' <summary>
''' Describes one node of a folder tree; children sit in Folders, while Parent refers to its parent
''' only as a string.
''' </summary>
Public Class MailFolder
	Property Name As String
	Property ImapName As String
	Property Folders As List(Of MailFolder)
	Property IsSent As Boolean
	Property IsOutbox As Boolean
	Property IsInbox As Boolean
	Property CanSelect As Boolean
	Property Parent As String
	Property Sync As Boolean
	Property SyncError As Boolean
End Class
