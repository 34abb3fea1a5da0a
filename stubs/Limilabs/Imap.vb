' Stand-in for Mail.dll backed by MailKit: IMAP client, folders, flags and search criteria.
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security

Namespace Limilabs.Client.IMAP
    ''' <summary>IMAP client over MailKit's ImapClient. Calls after Select/Examine act on that folder.</summary>
    Public Class Imap
        Implements IDisposable
        Private ReadOnly _client As New ImapClient()
        Private _folder As IMailFolder

        Public Sub Connect(host As String, port As Integer, useSsl As Boolean)
            _client.Connect(host, port, If(useSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
        End Sub

        Public Sub UseBestLogin(user As String, password As String)
            _client.Authenticate(user, password)
        End Sub

        Public Sub LoginOAUTH2(user As String, accessToken As String)
            _client.Authenticate(New SaslMechanismOAuth2(user, accessToken))
        End Sub

        ''' <summary>All folders of the personal namespace (INBOX included), as a flat list whose entries are linked into a tree.</summary>
        Public Function GetFolders() As List(Of FolderInfo)
            Dim ns = If(_client.PersonalNamespaces.Count > 0, _client.PersonalNamespaces(0), New FolderNamespace("/"c, ""))
            Dim found = _client.GetFolders(ns, False).ToList()
            If Not found.Any(Function(f) String.Equals(f.FullName, "INBOX", StringComparison.OrdinalIgnoreCase)) Then found.Insert(0, _client.Inbox)
            Dim result = found.Select(Function(f) New FolderInfo(f)).ToList()
            Dim byName = result.GroupBy(Function(f) f.Name).ToDictionary(Function(g) g.Key, Function(g) g.First())
            For i = 0 To result.Count - 1
                Dim sep = found(i).DirectorySeparator
                Dim cut = If(sep = ChrW(0), -1, result(i).Name.LastIndexOf(sep))
                Dim parent As FolderInfo = Nothing
                If cut > 0 AndAlso byName.TryGetValue(result(i).Name.Substring(0, cut), parent) Then
                    result(i)._parent = parent
                    parent.SubFolders.Add(result(i))
                End If
            Next
            Return result
        End Function

        Public Sub SelectInbox()
            _client.Inbox.Open(FolderAccess.ReadWrite)
            _folder = _client.Inbox
        End Sub

        Public Sub [Select](folder As FolderInfo)
            Open(folder, FolderAccess.ReadWrite)
        End Sub

        Public Sub Examine(folder As FolderInfo)
            Open(folder, FolderAccess.ReadOnly)
        End Sub

        Private Sub Open(folder As FolderInfo, access As FolderAccess)
            If folder Is Nothing Then Throw New ArgumentNullException(NameOf(folder))
            Dim f = If(folder.IsInbox, _client.Inbox, _client.GetFolder(folder.Name))
            f.Open(access)
            _folder = f
        End Sub

        Private Function Current() As IMailFolder
            If _folder Is Nothing OrElse Not _folder.IsOpen Then Throw New InvalidOperationException("No folder is selected.")
            Return _folder
        End Function

        ''' <summary>UIDs (ascending) of the messages in the selected folder that match the criterion.</summary>
        Public Function Search(criterion As ICriterion) As List(Of Long)
            Dim c = DirectCast(criterion, CriterionImpl)
            Dim uids = Current.Search(If(c Is Nothing, SearchQuery.All, c.Query)).Select(Function(u) CLng(u.Id))
            ' A UID range "n:*" always matches the highest message, even below n: keep only the asked range.
            If c IsNot Nothing AndAlso c.UidRange IsNot Nothing Then uids = uids.Where(AddressOf c.UidRange.Contains)
            Return uids.OrderBy(Function(u) u).ToList()
        End Function

        Public Function Search() As SearchHelper
            Return New SearchHelper(Me)
        End Function

        Public Function GetAll() As List(Of Long)
            Return Search(Nothing)
        End Function

        ''' <summary>The raw message (eml). MailKit fetches with BODY.PEEK[], so \Seen is not set.</summary>
        Public Function GetMessageByUID(uid As Long) As Byte()
            ' Mail.dll's own GetMessageByUID marks the message as seen when its folder was opened
            ' with Select, and PeekMessageByUID is its call that leaves the flags alone; here both
            ' cases leave \Seen unchanged, so code that relies on that flag must set it with
            ' MarkMessageSeenByUID.
            Using s = Current.GetStream(ToUid(uid)), ms As New IO.MemoryStream()
                s.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        Public Function GetFlagsByUID(uid As Long) As List(Of Flag)
            Dim result As New List(Of Flag)
            Dim summary = Current.Fetch(New List(Of UniqueId) From {ToUid(uid)}, New FetchRequest(MessageSummaryItems.Flags)).FirstOrDefault()
            If summary Is Nothing OrElse Not summary.Flags.HasValue Then Return result
            For Each pair In Flag.SystemFlags
                If summary.Flags.Value.HasFlag(pair.Value) Then result.Add(New Flag(pair.Key))
            Next
            If summary.Keywords IsNot Nothing Then result.AddRange(summary.Keywords.Select(Function(k) New Flag(k)))
            Return result
        End Function

        Public Sub MarkMessageSeenByUID(uid As Long)
            Current.AddFlags(ToUid(uid), MessageFlags.Seen, True)
        End Sub

        Public Sub DeleteMessageByUID(uid As Long)
            Dim f = Current
            f.AddFlags(ToUid(uid), MessageFlags.Deleted, True)
            ' Without UIDPLUS only a whole-folder EXPUNGE is possible.
            If _client.Capabilities.HasFlag(ImapCapabilities.UidPlus) Then f.Expunge(New List(Of UniqueId) From {ToUid(uid)}) Else f.Expunge()
        End Sub

        Public Sub Close()
            If _client.IsConnected Then _client.Disconnect(True)
            _folder = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Close()
            Catch ex As Exception
                ' Dispose must not throw when the connection is already broken.
            End Try
            _client.Dispose()
        End Sub

        Private Shared Function ToUid(uid As Long) As UniqueId
            Return New UniqueId(CUInt(uid))
        End Function
    End Class

    ''' <summary>Returned by Imap.Search(): Where(criterion) runs the search.</summary>
    Public Class SearchHelper
        Private ReadOnly _imap As Imap

        Friend Sub New(imap As Imap)
            _imap = imap
        End Sub

        Public Function Where(criterion As ICriterion) As List(Of Long)
            Return _imap.Search(criterion)
        End Function
    End Class

    Public Class FolderInfo
        Friend _parent As FolderInfo
        Private ReadOnly _hasChildrenAttribute As Boolean

        Friend Sub New(folder As IMailFolder)
            Name = folder.FullName
            ShortName = folder.Name
            Dim a = folder.Attributes
            _hasChildrenAttribute = a.HasFlag(FolderAttributes.HasChildren)
            CanSelect = Not a.HasFlag(FolderAttributes.NoSelect) AndAlso Not a.HasFlag(FolderAttributes.NonExistent)
            ' \All maps to All; it maps to XAllMail too when the name ends with "All Mail" (Gmail's folder).
            If a.HasFlag(FolderAttributes.All) Then
                Flags.Add(FolderFlag.All)
                If Name.EndsWith("All Mail", StringComparison.OrdinalIgnoreCase) Then Flags.Add(FolderFlag.XAllMail)
            End If
            For Each pair In {(FolderAttributes.Sent, FolderFlag.Sent), (FolderAttributes.Drafts, FolderFlag.Drafts),
                              (FolderAttributes.Trash, FolderFlag.Trash), (FolderAttributes.Junk, FolderFlag.Junk),
                              (FolderAttributes.Flagged, FolderFlag.Flagged), (FolderAttributes.Archive, FolderFlag.Archive),
                              (FolderAttributes.Important, FolderFlag.Important)}
                If a.HasFlag(pair.Item1) Then Flags.Add(pair.Item2)
            Next
        End Sub

        ''' <summary>Full name as the server gives it, e.g. "Projects/Alpha".</summary>
        Public ReadOnly Property Name As String
        Public ReadOnly Property ShortName As String
        Public ReadOnly Property Flags As New List(Of FolderFlag)
        Public ReadOnly Property CanSelect As Boolean
        Public ReadOnly Property SubFolders As New List(Of FolderInfo)

        Public ReadOnly Property Parent As FolderInfo
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property IsInbox As Boolean
            Get
                Return String.Equals(Name, "INBOX", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _hasChildrenAttribute OrElse SubFolders.Count > 0
            End Get
        End Property
    End Class

    Public Enum FolderFlag
        All
        XAllMail
        Sent
        Drafts
        Trash
        Junk
        Flagged
        Archive
        Important
    End Enum

    Public Class CommonFolders
        Private ReadOnly _folders As List(Of FolderInfo)

        Public Sub New(folders As IEnumerable(Of FolderInfo))
            _folders = folders.ToList()
        End Sub

        Public ReadOnly Property Inbox As FolderInfo
            Get
                Return _folders.FirstOrDefault(Function(f) f.IsInbox)
            End Get
        End Property
    End Class

    ''' <summary>A message flag such as "\Seen", or a keyword.</summary>
    Public Class Flag
        Friend Shared ReadOnly SystemFlags As New Dictionary(Of String, MessageFlags) From {
            {"\Seen", MessageFlags.Seen}, {"\Deleted", MessageFlags.Deleted}, {"\Flagged", MessageFlags.Flagged},
            {"\Answered", MessageFlags.Answered}, {"\Draft", MessageFlags.Draft}, {"\Recent", MessageFlags.Recent}}

        Public Shared ReadOnly Seen As New Flag("\Seen")
        Public Shared ReadOnly Deleted As New Flag("\Deleted")
        Public Shared ReadOnly Flagged As New Flag("\Flagged")
        Public Shared ReadOnly Answered As New Flag("\Answered")
        Public Shared ReadOnly Draft As New Flag("\Draft")

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    ''' <summary>A search criterion; build one with the Shared functions of Expression.</summary>
    Public Interface ICriterion
    End Interface

    Friend Class CriterionImpl
        Implements ICriterion
        Friend ReadOnly Query As SearchQuery
        Friend ReadOnly UidRange As Range

        Friend Sub New(query As SearchQuery, Optional uidRange As Range = Nothing)
            Me.Query = query
            Me.UidRange = uidRange
        End Sub
    End Class

    Public Class Expression
        Private Shared Function Q(c As ICriterion) As SearchQuery
            Return DirectCast(c, CriterionImpl).Query
        End Function

        Public Shared Function [Not](c As ICriterion) As ICriterion
            Return New CriterionImpl(SearchQuery.Not(Q(c)))
        End Function

        Public Shared Function [And](a As ICriterion, b As ICriterion) As ICriterion
            Return New CriterionImpl(SearchQuery.And(Q(a), Q(b)))
        End Function

        Public Shared Function [Or](a As ICriterion, b As ICriterion) As ICriterion
            Return New CriterionImpl(SearchQuery.Or(Q(a), Q(b)))
        End Function

        Public Shared Function HasFlag(f As Flag) As ICriterion
            Dim key = Flag.SystemFlags.Keys.FirstOrDefault(Function(k) String.Equals(k, f.Name, StringComparison.OrdinalIgnoreCase))
            If key IsNot Nothing Then Return New CriterionImpl(SearchQuery.HasFlags(Flag.SystemFlags(key)))
            Return New CriterionImpl(SearchQuery.HasKeyword(f.Name))
        End Function

        Public Shared Function Header(name As String, value As String) As ICriterion
            Return New CriterionImpl(SearchQuery.HeaderContains(name, If(value, "")))
        End Function

        Public Shared Function UID(r As Range) As ICriterion
            Return New CriterionImpl(SearchQuery.Uids(r.ToUniqueIdRange()), r)
        End Function

        Public Shared Function SentSince(d As Date) As ICriterion
            Return New CriterionImpl(SearchQuery.SentSince(d))
        End Function

        Public Shared Function SentBefore(d As Date) As ICriterion
            Return New CriterionImpl(SearchQuery.SentBefore(d))
        End Function

        Public Shared Function Subject(text As String) As ICriterion
            Return New CriterionImpl(SearchQuery.SubjectContains(text))
        End Function

        Public Shared Function Body(text As String) As ICriterion
            Return New CriterionImpl(SearchQuery.BodyContains(text))
        End Function
    End Class

    ''' <summary>A UID range: One(uid) or From(uid) (uid to *).</summary>
    Public Class Range
        Private ReadOnly _first As UInteger
        Private ReadOnly _last As UInteger

        Private Sub New(first As Long, last As Long)
            _first = CUInt(Math.Max(1L, first))
            _last = CUInt(Math.Max(1L, last))
        End Sub

        Public Shared Function One(uid As Long) As Range
            Return New Range(uid, uid)
        End Function

        Public Shared Function From(uid As Long) As Range
            Return New Range(uid, UInteger.MaxValue)
        End Function

        Friend Function Contains(uid As Long) As Boolean
            Return uid >= _first AndAlso uid <= _last
        End Function

        Friend Function ToUniqueIdRange() As UniqueIdRange
            Return New UniqueIdRange(New UniqueId(_first), If(_last = UInteger.MaxValue, UniqueId.MaxValue, New UniqueId(_last)))
        End Function
    End Class
End Namespace
